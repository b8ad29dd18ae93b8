Imports System.Drawing
Imports NPOI.XWPF.UserModel

''' <summary>
''' Jobs of 003 JFLtoDOCXtestContainer, each started with its command line: DOCSHEETS (Word reports from a JFL),
''' COMPILEDOCX, CREATEDOC and PDFTOPNG; then the rules DOCSHEETS rests on. HOME is the test's folder, so the
''' Daldarix folder is &lt;home&gt;/Daldarix.
''' </summary>
Public Class DocxTests

    ''' <summary>
    ''' Resolves the job program's path once; every test here starts that program with a
    ''' pipe-separated command line.
    ''' </summary>
    Private Shared ReadOnly Exe As String = ProgramPath("003_JFLtoDOCXtestContainer", "JFLtoDOCXtestContainer")

    ''' <summary>A .docx of paragraphs, then a table of one cell per entry of sCells.</summary>
    Private Shared Sub WriteDocx(sFile As String, sParas As String(), Optional sCells As String() = Nothing, Optional sPictureJPG As String = "")
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        Dim doc As New XWPFDocument()
        For Each s In sParas
            doc.CreateParagraph().CreateRun().SetText(s)
        Next
        ' A Nothing cell list is treated as empty, so no table is added.
        For Each s In If(sCells, {})
            doc.CreateTable(1, 1).GetRow(0).GetCell(0).SetText(s)
        Next
        If sPictureJPG <> "" Then
            Using fs As FileStream = File.OpenRead(sPictureJPG)
                doc.CreateParagraph().CreateRun().AddPicture(fs, PictureType.JPEG, "p.jpg", 400000, 200000)
            End Using
        End If
        Using fs As FileStream = File.Create(sFile)
            doc.Write(fs)
        End Using
    End Sub

    Private Shared Function ReadDocx(sFile As String) As XWPFDocument
        Using fs As FileStream = File.OpenRead(sFile)
            Return New XWPFDocument(fs)
        End Using
    End Function

    Private Shared Function DocText(sFile As String) As String
        Return New NPOI.XWPF.Extractor.XWPFWordExtractor(ReadDocx(sFile)).Text
    End Function

    ''' <summary>
    ''' Writes a plain 40 x 20 JPEG; only the file's existence and readability matter to the tests.
    ''' </summary>
    Private Shared Sub WriteJPG(sFile As String)
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        Using bmp As New Bitmap(40, 20)
            bmp.Save(sFile, Imaging.ImageFormat.Jpeg)
        End Using
    End Sub

    <Fact>
    Public Sub DocSheets_FillsEachRecordsTemplate_ZipsThemAndCompilesTheMaster()
        Dim home As String = NewFolder("docsheets")
        Dim tpl As String = Path.Combine(home, "Daldarix", "Forms", "Templates")
        ' For A1, coordinates are expected at 3 decimals ("P1 at 1.000 2.000 3.000"), and
        ' SUB(Top,Base) gives 5.5 - 1.25 = 4.250. The condition expects a checked box (U+2611)
        ' before "Yes" when Lit is Yes, and a crossed box (U+2612) when it is not, as for A2.
        WriteDocx(Path.Combine(tpl, "Pole.docx"), {"{Name} at {X} {Y} {Z}", "Drop {SUB(Top,Base)}", "{Lit=Yes|T|B}", "{IMAGE:Photo:5:}"}, {"{IMAGE:CartoMapV2:4:}"})
        WriteDocx(Path.Combine(tpl, "MasterTemplate.docx"), {"Master page"})
        Dim sLibrary As String = Path.Combine(home, "Daldarix", "DesktopData", "ImageLibrary")
        WriteJPG(Path.Combine(sLibrary, "p1.JPG"))
        Dim jfl As String = Path.Combine(home, "job.JFL")
        ' A2's Name is "P2|Pole two", yet the report is expected to read "P2 at ...", so only the
        ' text before the bar appears. A2 has no Top or Base.
        File.WriteAllLines(jfl, {"{NAME:""Job 1"",PROJECT:""""}",
            "{_FOID:""A1"",_CLASS:""Pole"",_GEOM:""POINT(1 2 3)"",Name:""P1"",Top:""5.5"",Base:""1.25"",Lit:""Yes"",Photo:""p1.JPG""}",
            "{_FOID:""A2"",_CLASS:""Pole"",_GEOM:""POINT(10 20 30)"",Name:""P2|Pole two"",Lit:""No"",Photo:""p2.JPG""}"})

        ' p2.JPG is not in the image library: it comes from the online one, resampled to 800 wide
        Using server As New LocalServer()
            ' Points online photo lookups at the local server, so any request for a photo missing
            ' from the library can be seen.
            File.WriteAllLines(Path.Combine(home, "Daldarix", "settings.txt"), {"PHOTOONLINEURL=" & server.Url & "/photos"})
            Assert.Equal(0, RunProgram(Exe, "DOCSHEETS|" & jfl & "|" & Path.Combine(home, "out", "job.ZIP"), home))
            ' Exactly one request must be made, for p2. The library already holds p1, so fetching
            ' it would be an extra request.
            Assert.Equal({"/photos/p2.JPG"}, server.Requests)
        End Using

        Using zip As New Ionic.Zip.ZipFile(Path.Combine(home, "out", "job.ZIP"))
            ' The zip holds one report per record, each named after its FOID.
            Assert.Equal({"A1.docx", "A2.docx"}, zip.EntryFileNames.OrderBy(Function(s) s).ToArray())
        End Using
        Dim sFiles As String = Path.Combine(home, "out", "job_Files")
        ' After zipping, only the compiled Complete.docx is left in the <jfl name>_Files folder;
        ' the master template's page opens it.
        Assert.Equal({"Complete.docx"}, Directory.GetFiles(sFiles).Select(Function(f) Path.GetFileName(f)).ToArray())
        Dim sText As String = DocText(Path.Combine(sFiles, "Complete.docx"))
        For Each sExpected In {"Master page", "P1 at 1.000 2.000 3.000", "Drop 4.250", ChrW(9745) & "Yes", "P2 at 10.000 20.000 30.000", ChrW(9746) & "Yes"}
            Assert.Contains(sExpected, sText)
        Next
        ' No placeholder may survive unexpanded in the compiled document.
        Assert.DoesNotContain("{", sText)
        ' A1 and A2: the photo and its map
        Assert.Equal(4, ReadDocx(Path.Combine(sFiles, "Complete.docx")).AllPictures.Count)
        ' The downloaded photo is stored in the library under a "small-" prefix.
        Using bmp As New Bitmap(Path.Combine(sLibrary, "small-p2.JPG"))
            Assert.Equal(800, bmp.Width)
        End Using
        ' The map image drawn for a record is kept in the library as <FOID>-CartoMap.JPG.
        Assert.True(File.Exists(Path.Combine(sLibrary, "A2-CartoMap.JPG")))
    End Sub

    <Fact>
    Public Sub DocSheets_TemplateLookupOrder_AndOutputFolderFromTheJFLName()
        Dim home As String = NewFolder("docxlookup")
        Dim tpl As String = Path.Combine(home, "Daldarix", "Forms", "Templates")
        ' A template under the job's project folder, whose name merely contains the class name, is
        ' expected to win for Alpha over the plain Alpha.docx.
        WriteDocx(Path.Combine(tpl, "Proj", "xAlphax.docx"), {"project {_FOID}"})
        WriteDocx(Path.Combine(tpl, "Alpha.docx"), {"plain {_FOID}"})
        ' Beta has both an exact template and a wildcard one (OldBeta); the exact one is expected
        ' to win. Gamma has only the wildcard MyGamma, and Delta has none, so no report is written
        ' for D.
        WriteDocx(Path.Combine(tpl, "Beta.docx"), {"plain {_FOID}"})
        WriteDocx(Path.Combine(tpl, "OldBeta.docx"), {"wildcard {_FOID}"})
        WriteDocx(Path.Combine(tpl, "MyGamma.docx"), {"wildcard {_FOID}"})
        Dim jfl As String = Path.Combine(home, "lookup.JFL")
        File.WriteAllLines(jfl, {"{NAME:""J"",PROJECT:""Proj""}", "{_FOID:""A"",_CLASS:""Alpha""}", "{_FOID:""B"",_CLASS:""Beta""}",
            "{_FOID:""G"",_CLASS:""Gamma""}", "{_FOID:""D"",_CLASS:""Delta""}"})

        Assert.Equal(0, RunProgram(Exe, "DOCSHEETS|" & jfl & "|" & Path.Combine(home, "out"), home))

        ' an output with no dot is a folder: the reports go to <folder>\<jfl name>_Files
        Dim sFiles As String = Path.Combine(home, "out", "lookup_Files")
        Assert.Equal("project A", DocText(Path.Combine(sFiles, "A.docx")).Trim())
        Assert.Equal("plain B", DocText(Path.Combine(sFiles, "B.docx")).Trim())
        Assert.Equal("wildcard G", DocText(Path.Combine(sFiles, "G.docx")).Trim())
        Assert.False(File.Exists(Path.Combine(sFiles, "D.docx")))
    End Sub

    <Fact>
    Public Sub DocSheets_IisgenWritesIntoTheFolder_RefusesEscapingNames_DropsBlankTables()
        Dim home As String = NewFolder("docxiisgen")
        ' Both tables carry <DeleteTableIfBlank>. {Missing} expands to nothing, so its table is
        ' expected to be removed, while the {Name} table stays with N1.
        WriteDocx(Path.Combine(home, "Daldarix", "Forms", "Templates", "Pit.docx"), {"Pit {Name}"}, {"{Missing}<DeleteTableIfBlank>", "{Name}<DeleteTableIfBlank>"})
        Dim jfl As String = Path.Combine(home, "IISGEN.JFL")
        ' The FOID "../C2" would place a report outside the output folder if used as a file name,
        ' and the test expects no such file.
        File.WriteAllLines(jfl, {"{_FOID:""C1"",_CLASS:""Pit"",Name:""N1""}", "{_FOID:""../C2"",_CLASS:""Pit"",Name:""N2""}"})

        ' For a JFL named IISGEN, reports are expected directly in the given folder rather than in
        ' an <name>_Files subfolder.
        Assert.Equal(0, RunProgram(Exe, "DOCSHEETS|" & jfl & "|" & Path.Combine(home, "exports"), home))

        Dim doc As XWPFDocument = ReadDocx(Path.Combine(home, "exports", "C1.docx"))
        Assert.Equal(1, doc.Tables.Count)
        Assert.Equal("N1", doc.Tables(0).GetRow(0).GetCell(0).GetText())
        Assert.False(File.Exists(Path.Combine(home, "C2.docx")))
        ' The output folder must hold only C1.docx, which shows the C2 report was not written
        ' inside it either.
        Assert.Equal(1, Directory.GetFiles(Path.Combine(home, "exports")).Length)
    End Sub

    <Fact>
    Public Sub CompileDocx_MergesTheExportsOfTheJFLsRecords()
        Dim home As String = NewFolder("compiledocx")
        ' Reports are looked up in the TransferQueue exports folder as <FOID>-report.docx.
        Dim sExports As String = Path.Combine(home, "Daldarix", "TransferQueue", "exports")
        Dim sJPG As String = Path.Combine(home, "p.JPG")
        WriteJPG(sJPG)
        WriteDocx(Path.Combine(sExports, "A1-report.docx"), {"report A1"}, Nothing, sJPG)
        WriteDocx(Path.Combine(sExports, "B2-report.docx"), {"report B2"}, {"cell B2"})
        WriteDocx(Path.Combine(sExports, "C3-report.docx"), {"report C3"})
        Dim jfl As String = Path.Combine(home, "compile.JFL")
        ' Only A1 and B2 are records in the JFL, so C3's report must be left out of the merge.
        File.WriteAllLines(jfl, {"{NAME:""Job 1""}", "{_FOID:""A1"",_CLASS:""Pole""}", "{_FOID:""B2"",_CLASS:""Pole""}"})

        Assert.Equal(0, RunProgram(Exe, "COMPILEDOCX|" & jfl & "|" & Path.Combine(home, "merged.docx"), home))

        Dim sText As String = DocText(Path.Combine(home, "merged.docx"))
        Assert.Contains("report A1", sText)
        Assert.Contains("cell B2", sText)
        Assert.DoesNotContain("report C3", sText)
        ' Only A1's report contains a picture, and merging must carry it across exactly once.
        Assert.Equal(1, ReadDocx(Path.Combine(home, "merged.docx")).AllPictures.Count)
    End Sub

    <Fact>
    Public Sub CreateDoc_BuildsABlankFormTemplateFromTheFormsJSN()
        Dim home As String = NewFolder("createdoc")
        Dim sForms As String = Path.Combine(home, "Daldarix", "Forms")
        Directory.CreateDirectory(sForms)
        ' Pole has a Text field with a FieldDesc and a Photo field without one.
        File.WriteAllLines(Path.Combine(sForms, "Pole.jsn"), {"{FieldName:""Name"",FieldDesc:""Pole name"",FieldType:""Text""}", "{FieldName:""Pic"",FieldType:""Photo""}"})
        ' the product's blank template, installed in the user's Daldarix\Resources
        Directory.CreateDirectory(Path.Combine(home, "Daldarix", "Resources"))
        ' The blank template is copied from the Resources folder beside the job program into this
        ' test's Daldarix\Resources.
        File.Copy(Path.Combine(Path.GetDirectoryName(Exe), "Resources", "Empty.docx"), Path.Combine(home, "Daldarix", "Resources", "Empty.docx"))
        Dim sDocx As String = Path.Combine(sForms, "Templates", "Pole.docx")

        Assert.Equal(0, RunProgram(Exe, "CREATEDOC|" & sDocx, home))

        Dim doc As XWPFDocument = ReadDocx(sDocx)
        ' The first paragraph is the class name, taken from the JSN file name.
        Assert.Equal("Pole", doc.Paragraphs(0).Text)
        Dim rows = doc.Tables(0).Rows.Select(Function(r) r.GetCell(0).GetText() & "=" & r.GetCell(1).GetText()).ToArray()
        ' Each row pairs a label with a placeholder. The label is FieldDesc when one is present
        ' and FieldName otherwise. A Photo field becomes an IMAGE placeholder, and a Location row
        ' is added last.
        Assert.Equal({"Pole name={Name}", "Pic={IMAGE:Pic:200:}", "Location={IMAGE:CartoMap:150:40:}"}, rows)
    End Sub

    <Fact>
    Public Sub PdfToPng_WritesThePageAsAPicture()
        Dim home As String = NewFolder("pdftopng")
        ' one 144 x 72 pt page, its left half filled black
        Dim objs As String() = {"<< /Type /Catalog /Pages 2 0 R >>", "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 144 72] /Contents 4 0 R >>",
            "<< /Length 14 >>" & vbLf & "stream" & vbLf & "0 0 72 72 re f" & vbLf & "endstream"}
        ' Each object's offset is recorded before the object is appended. The xref then lists them
        ' as 10-digit offsets with generation 00000, after the first entry for free object 0. The
        ' stream "0 0 72 72 re f" is 14 characters, matching /Length 14.
        Dim sb As New System.Text.StringBuilder("%PDF-1.4" & vbLf)
        Dim offsets As New List(Of Integer)
        For i As Integer = 0 To objs.Length - 1
            offsets.Add(sb.Length)
            sb.Append((i + 1) & " 0 obj" & vbLf & objs(i) & vbLf & "endobj" & vbLf)
        Next
        Dim iXref As Integer = sb.Length
        ' The size is one more than the object count, because the xref also covers free object 0.
        sb.Append("xref" & vbLf & "0 " & (objs.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
        offsets.ForEach(Sub(o) sb.Append(o.ToString("0000000000") & " 00000 n " & vbLf))
        sb.Append("trailer" & vbLf & "<< /Size " & (objs.Length + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & iXref & vbLf & "%%EOF")
        Dim sPdf As String = Path.Combine(home, "plan.PDF")
        ' ASCII gives one byte per character, so the character offsets recorded above are also the
        ' byte offsets the xref needs.
        File.WriteAllText(sPdf, sb.ToString(), System.Text.Encoding.ASCII)

        Assert.Equal(0, RunProgram(Exe, "PDFTOPNG|" & sPdf & "|" & Path.Combine(home, "plan.PNG"), home))

        Using png As New Bitmap(Path.Combine(home, "plan.PNG"))
            ' At 96 pixels per inch and 72 points per inch, 144 x 72 pt renders as 192 x 96 px.
            ' The black left half ends at x = 96, so pixel 40 is black and pixel 150 is white.
            Assert.Equal(New Size(192, 96), png.Size)
            Assert.Equal(Color.Black.ToArgb(), png.GetPixel(40, 50).ToArgb())
            Assert.Equal(Color.White.ToArgb(), png.GetPixel(150, 50).ToArgb())
        End Using
    End Sub

End Class
