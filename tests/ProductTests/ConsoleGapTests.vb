Imports System.Drawing
Imports NPOI.XWPF.UserModel

''' <summary>
''' Console jobs that stopped short, each from its start: the action lines Pause and ProcessAllNewFiles (a Word export
''' with a location map from the WMS stand-in on 127.0.0.1:8090) through the built console, and frmExtras' links
''' "Create Potree Batch" and "BMP to JPG" with their InputBoxes answered.
''' </summary>
Public Class ConsoleGapTests

    <Fact>
    Public Sub Pause_WaitsTheSecondsGiven()
        Dim sLogs As String = NewFolder("pause_log")
        ' SERVERLOGFOLDER sends the console's log into a test folder, under MasterConsoleLogs.
        RunConsole(NewHome("gap", "SERVERLOGFOLDER=" & sLogs), "K-TEST | Pause | 2")

        ' the console's log: "HH:mm:ss *<line>" when the line starts, "HH:mm:ss Done Pause" when it ends
        Dim sLog() As String = File.ReadAllLines(Directory.GetFiles(Path.Combine(sLogs, "MasterConsoleLogs")).Single)
        ' The first eight characters, HH:mm:ss, are parsed as a TimeSpan.
        Dim tStart As TimeSpan = TimeSpan.Parse(sLog.Single(Function(s) s.EndsWith("*K-TEST | Pause | 2")).Substring(0, 8))
        Dim tDone As TimeSpan = TimeSpan.Parse(sLog.Single(Function(s) s.EndsWith(" Done Pause")).Substring(0, 8))
        ' The lower bound is the 2 seconds requested; the upper bound allows for a slow console
        ' start.
        Assert.InRange((tDone - tStart).TotalSeconds, 2, 30)
    End Sub

    <Fact>
    Public Sub WordExport_HoldsTheLocationMapFromTheMapServer()
        Dim sRoot As String = NewFolder("word_root")
        Directory.CreateDirectory(Path.Combine(sRoot, "TransferQueue", "Inbox"))
        ' The header's JobExportFormat asks for Word, and its COMPANY value names the company
        ' folder in which the templates and the export live.
        File.WriteAllLines(Path.Combine(sRoot, "TransferQueue", "Inbox", "Site7.JFL"), {"{NAME:""Site7"",USER:""bob"",COMPANY:""Acme"",JobExportFormat:""Word""},",
            "{_FOID:""M1"",_CLASS:""Manhole"",_GEOM:""POINT(400000 300000 0)"",Name:""North"",_EDITTED:""2024-01-02 10:00:00""},",
            "{_FOID:""M2"",_CLASS:""Manhole"",_GEOM:""POINT(400500 300500 0)"",Name:""South"",_EDITTED:""2024-01-02 10:05:00""},"})
        ' the company's Manhole template: its name, then its location map
        Dim sTemplates As String = Path.Combine(sRoot, "Acme DaldaRix", "Forms", "Templates")
        Directory.CreateDirectory(sTemplates)
        Dim doc As New XWPFDocument()
        ' The template has the {Name} placeholder in its first paragraph and the image placeholder
        ' in its second.
        doc.CreateParagraph().CreateRun().SetText("Manhole {Name}")
        doc.CreateParagraph().CreateRun().SetText("{IMAGE:LocationMapJPG#1:4:}")
        ' The template's file name matches the records' class, Manhole.
        Using fs As FileStream = File.Create(Path.Combine(sTemplates, "Manhole.docx"))
            doc.Write(fs)
        End Using

        ' WMSSERVER in the settings points the map requests at the local WMS server; the account
        ' field is empty.
        RunConsole(NewHome("gap", "WMSSERVER=http://127.0.0.1:8090"), " | ProcessAllNewFiles | " & sRoot)

        ' One report per FOID, in Site7_Files.
        Dim sFiles As String = Path.Combine(sRoot, "Acme DaldaRix", "DesktopData", "Export", "Site7", "Site7_Files")
        For Each sFOID As String In {"M1", "M2"}
            Using fs As FileStream = File.OpenRead(Path.Combine(sFiles, sFOID & ".docx"))
                Dim report As New XWPFDocument(fs)
                ' {Name} is filled from each record's own Name field.
                Assert.Contains("Manhole " & If(sFOID = "M1", "North", "South"), report.Paragraphs(0).Text)
                ' the stand-in's 1000 x 1000 picture of gray map squares, with an aqua cross at its centre
                Using ms As New MemoryStream(report.AllPictures.Single.Data), bmp As New Bitmap(ms)
                    Assert.Equal({1000, 1000}, {bmp.Width, bmp.Height})
                    ' The pixel at (100,100) lies off both centre lines, so it is map gray, with
                    ' red between 140 and 200.
                    Assert.InRange(CInt(bmp.GetPixel(100, 100).R), 140, 200)
                    ' (500,100) lies on the vertical centre line and (100,500) on the horizontal
                    ' one; there, blue exceeds red by at least 60.
                    Assert.InRange(CInt(bmp.GetPixel(500, 100).B) - bmp.GetPixel(500, 100).R, 60, 255)
                    Assert.InRange(CInt(bmp.GetPixel(100, 500).B) - bmp.GetPixel(100, 500).R, 60, 255)
                End Using
            End Using
        Next
    End Sub

    <Fact>
    Public Sub PotreeLink_WritesABatchPerLasAndGoAllIntoTheFolderGiven()
        Dim sRoot As String = NewFolder("potree")
        Dim sWards As String = Path.Combine(sRoot, "Wards")
        Directory.CreateDirectory(Path.Combine(sWards, "North", "High St"))
        Directory.CreateDirectory(Path.Combine(sWards, "South", "Mill Rd"))
        File.WriteAllText(Path.Combine(sWards, "North", "High St", "hs1.las"), "LAS")
        File.WriteAllText(Path.Combine(sWards, "North", "High St", "hs2.las"), "LAS")
        File.WriteAllText(Path.Combine(sWards, "South", "Mill Rd", "mr1.las"), "LAS")
        Dim sWWW As String = Path.Combine(sRoot, "www"), sApp As String = Path.Combine(sRoot, "PotreeConverter")
        ' The application folder must exist, because the batch files are written into it.
        Directory.CreateDirectory(sApp)

        ' The InputBox answers in order: the wards folder, a name, the www folder and the
        ' application folder.
        ClickExtras("LinkLabel1", sWards, "acme", sWWW, sApp)

        ' One batch file per LAS, named after it, plus GoAll.bat.
        Assert.Equal({"GoAll.bat", "hs1.bat", "hs2.bat", "mr1.bat"}, Directory.GetFiles(sApp).Select(AddressOf Path.GetFileName).OrderBy(Function(s) s, StringComparer.Ordinal))
        ' GoAll.bat calls each batch file once.
        Assert.Equal({"call hs1.bat", "call hs2.bat", "call mr1.bat"}, File.ReadAllLines(Path.Combine(sApp, "GoAll.bat")).OrderBy(Function(s) s, StringComparer.Ordinal))
        Dim sBat As String = File.ReadAllText(Path.Combine(sApp, "mr1.bat"))
        Assert.StartsWith("PotreeConverter.exe """ & sWards, sBat)
        ' The output path is www, then the name answered, then the LAS file's ward and road
        ' folders: www\acme\South\Mill Rd.
        Assert.Contains("mr1.las"" -o """ & sWWW & "\acme\South\Mill Rd"" -p index", sBat)
        ' The output folders are created ahead of the conversion.
        Assert.True(Directory.Exists(Path.Combine(sWWW, "acme", "North", "High St")))

        ' an hs1.las on another road gets a batch file of its own
        File.WriteAllText(Path.Combine(sWards, "South", "Mill Rd", "hs1.las"), "LAS")
        ClickExtras("LinkLabel1", sWards, "acme", sWWW, sApp)
        Dim sCalls As String() = File.ReadAllLines(Path.Combine(sApp, "GoAll.bat"))
        ' Substring(5) strips "call " to get each batch file's name. Two of them must name
        ' hs1.las, so neither overwrote the other.
        Assert.Equal(2, sCalls.Select(Function(s) File.ReadAllText(Path.Combine(sApp, s.Substring(5)))).Count(Function(s) s.Contains("hs1.las")))
    End Sub

    <Fact>
    Public Sub BmpToJpgLink_WritesTheResizedPicturesIntoTheTargetFolder()
        Dim sRoot As String = NewFolder("bmp")
        Dim sSource As String = Path.Combine(sRoot, "bmp"), sTarget As String = Path.Combine(sRoot, "jpg")
        Directory.CreateDirectory(sSource)
        Using a As New Bitmap(40, 20), b As New Bitmap(60, 90)
            a.Save(Path.Combine(sSource, "FA.BMP"), Imaging.ImageFormat.Bmp)
            b.Save(Path.Combine(sSource, "FB.BMP"), Imaging.ImageFormat.Bmp)
        End Using

        ' The answers are the source, the target, the scale 0.5 and YES.
        ClickExtras("LinkLabel7", sSource, sTarget, "0.5", "YES")

        Assert.Equal({"FA.JPG", "FB.JPG"}, Directory.GetFiles(sTarget).Select(AddressOf Path.GetFileName).OrderBy(Function(s) s, StringComparer.Ordinal))
        Dim sSizes As New List(Of String)
        For Each sFile As String In {"FA.JPG", "FB.JPG"}
            Using bmp As New Bitmap(Path.Combine(sTarget, sFile))
                ' Comparing the format GUID shows the file was encoded as JPEG, not just renamed.
                Assert.Equal(Imaging.ImageFormat.Jpeg.Guid, bmp.RawFormat.Guid)
                sSizes.Add(bmp.Width & "x" & bmp.Height)
            End Using
        Next
        ' A scale of 0.5 halves each side: 40x20 becomes 20x10 and 60x90 becomes 30x45.
        Assert.Equal({"20x10", "30x45"}, sSizes)
        ' The source BMPs are gone afterwards.
        Assert.Empty(Directory.GetFiles(sSource))
    End Sub

End Class
