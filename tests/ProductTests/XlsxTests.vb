Imports System.Drawing
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel

''' <summary>
''' The workbook jobs of synoTec (007), each started with its command line under a test home folder
''' (Documents = home, so the Daldarix folder is home\Daldarix), and the rules they rest on.
''' </summary>
Public Class XlsxTests

    Private Shared ReadOnly Exe As String = ProgramPath("007_synoTec", "synoTec")

    Private Shared Function Dal(home As String, ParamArray parts() As String) As String
        Return Path.Combine({home, "Daldarix"}.Concat(parts).ToArray())
    End Function

    ''' <summary>Writes text lines to a file, making its folder.</summary>
    Private Shared Sub WriteLines(sFile As String, ParamArray lines() As String)
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        File.WriteAllLines(sFile, lines)
    End Sub

    ''' <summary>Writes a workbook (.xls or .xlsx by extension): each sheet is a name, then rows of tab-separated
    ''' cells; numbers become numeric cells, "=..." formulas.</summary>
    Private Shared Function WriteBook(sFile As String, ParamArray sheets()() As String) As IWorkbook
        ' The format follows the extension. EndsWith is case-sensitive here, so a name ending .XLS
        ' would get an xlsx workbook.
        Dim wb As IWorkbook = If(sFile.EndsWith(".xls"), CType(New HSSFWorkbook(), IWorkbook), New XSSFWorkbook())
        For Each sh In sheets
            ' sh(0) is the sheet's name, and each later entry r becomes zero-based row r-1.
            Dim ws As ISheet = wb.CreateSheet(sh(0))
            For r As Integer = 1 To sh.Length - 1
                Dim cells() As String = sh(r).Split(vbTab(0))
                Dim row As IRow = ws.CreateRow(r - 1)
                For c As Integer = 0 To cells.Length - 1
                    Dim d As Double
                    ' Empty strings create no cell, so Cell returns "" and Link returns Nothing
                    ' for them. Two tabs in a row leave a gap, like column F of the FullDump
                    ' template.
                    If cells(c) = "" Then Continue For
                    If cells(c).StartsWith("=") Then
                        row.CreateCell(c).SetCellFormula(cells(c).Substring(1))
                    ElseIf Double.TryParse(cells(c), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then
                        row.CreateCell(c).SetCellValue(d)
                    Else
                        row.CreateCell(c).SetCellValue(cells(c))
                    End If
                Next
            Next
        Next
        ' The workbook is also returned, so a caller can restyle it and Save it again over the
        ' same file.
        Save(wb, sFile)
        Return wb
    End Function

    Private Shared Sub Save(wb As IWorkbook, sFile As String)
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        ' File.Create truncates any earlier file, so a second Save replaces the workbook rather
        ' than appending to it.
        Using fs As FileStream = File.Create(sFile)
            wb.Write(fs)
        End Using
    End Sub

    Private Shared Function ReadBook(sFile As String) As IWorkbook
        ' The bytes are read into a MemoryStream, so no handle on the file stays open after the
        ' call.
        Return WorkbookFactory.Create(New MemoryStream(File.ReadAllBytes(sFile)))
    End Function

    ''' <summary>The cell as shown (formulas as their stored result); "" when empty.</summary>
    Private Shared Function Cell(ws As ISheet, sRef As String) As String
        Dim a As New NPOI.SS.Util.CellReference(sRef)
        ' A missing row or cell gives "" through the null-conditional chain.
        Dim c As ICell = ws.GetRow(a.Row)?.GetCell(a.Col)
        If c Is Nothing Then Return ""
        ' A formula shows its cached result, as the program left it, without being evaluated here.
        ' A numeric result uses Double.ToString in the current culture.
        If c.CellType = CellType.Formula Then Return If(c.CachedFormulaResultType = CellType.Numeric, c.NumericCellValue.ToString(), c.StringCellValue)
        ' The invariant DataFormatter keeps "." as the decimal sign in every other cell.
        Return New DataFormatter(Globalization.CultureInfo.InvariantCulture).FormatCellValue(c)
    End Function

    Private Shared Function Link(ws As ISheet, sRef As String) As String
        Dim a As New NPOI.SS.Util.CellReference(sRef)
        ' Nothing when the row, the cell or its hyperlink is absent.
        Return ws.GetRow(a.Row)?.GetCell(a.Col)?.Hyperlink?.Address
    End Function

    ' ------------------------------------------------------------------ jobs, started as their users start them

    <Fact>
    Public Sub FullDump_WithTemplate_FillsClassSheetAndCsvCopy()
        Dim home As String = NewFolder("fulldump")
        WriteLines(Dal(home, "settings.txt"), "PHOTOONLINEURL=http://127.0.0.1/lib/")
        ' The template header has an empty column F between multiphotos_2 and Z.
        WriteBook(Dal(home, "Forms", "templates", "Poles.xlsx"), {"Pole", "_FOID" & vbTab & "X" & vbTab & "Y" & vbTab & "Photo" & vbTab & "multiphotos_2" & vbTab & vbTab & "Z"})
        WriteLines(Dal(home, "Temp", "FullDump.JFL"),
                   "{Name:""Job 7"",Project:""Lines""},",
                   "{_FOID:""P1"",_CLASS:""Pole"",_GEOM:""POINT(100.5 200.25 3)"",Photo:""IMG_1.JPG"",multiphotos:""a.jpg,b.jpg""},",
                   "{_FOID:""S1"",_CLASS:""Stay"",_GEOM:""POINT(1 2 0)""},")

        ' The part after FULLDUMP- names the template, here Forms\templates\Poles.xlsx.
        Assert.Equal(0, RunProgram(Exe, "FULLDUMP-Poles", home))

        Dim ws As ISheet = ReadBook(Dal(home, "Temp", "Poles.XLSX")).GetSheet("Pole")
        ' multiphotos_2 takes the second name of the comma list (b.jpg). X, Y and Z come out with
        ' three decimals.
        Assert.Equal({"P1", "100.500", "200.250", "IMG_1.JPG", "b.jpg", "", "3.000"}, {"A2", "B2", "C2", "D2", "E2", "F2", "G2"}.Select(Function(r) Cell(ws, r)))
        Assert.Equal("http://127.0.0.1/lib/IMG_1.JPG", Link(ws, "D2"))
        ' LastRowNum is zero-based, so 1 means the header plus P1 alone.
        Assert.Equal(1, ws.LastRowNum)                                    ' the Stay has no sheet
        ' The CSV copy keeps every template column, including the header-less F, as an empty
        ' field.
        Assert.Equal({"P1,100.500,200.250,IMG_1.JPG,b.jpg,,3.000"}, File.ReadAllLines(Dal(home, "Temp", "Poles.TMP")))   ' column F has no header
    End Sub

    <Fact>
    Public Sub XlsSheets_OneWorkbookPerAssetWithPhotoLinkAndMap()
        Dim home As String = NewFolder("xlssheets")
        Using server As New LocalServer()
            ' XLSFILENAMEFIELD puts Tag before the FOID in file names, and the filter skips poles
            ' whose Status is Removed.
            WriteLines(Dal(home, "settings.txt"), "PHOTOONLINEURL=" & server.Url & "/photos", "XLSMAPSERVER=" & server.Url,
                       "XLSFILENAMEFIELD=Tag+", "XLSFILTER-Pole=SKIP?Status=Removed")
            Directory.CreateDirectory(Dal(home, "DesktopData", "ImageLibrary"))
            Dim tpl As IWorkbook = WriteBook(Dal(home, "Forms", "Templates", "Pole.XLSX"),
                {"Sheet1", "{_FOID}" & vbTab & "Ref: {Tag}" & vbTab & "{Height}x{Width}" & vbTab & "{Result}",
                           "{IMAGE:Photo:200x150}" & vbTab & "{LINK:Photo}" & vbTab & "{JOBCARD!Name}",
                           "{MAP:320x240:250}" & vbTab & vbTab & "{XY}"})
            ' A template cell filled pure green takes the traffic-light colour of its value.
            Dim green As ICellStyle = tpl.CreateCellStyle()
            ' The fill must be exactly 0,255,0. The colour is set through XSSFCellStyle because
            ' ICellStyle takes only indexed colours.
            CType(green, XSSFCellStyle).SetFillForegroundColor(New XSSFColor(New Byte() {0, 255, 0}))
            green.FillPattern = FillPattern.SolidForeground
            tpl.GetSheetAt(0).GetRow(0).GetCell(3).CellStyle = green
            Save(tpl, Dal(home, "Forms", "Templates", "Pole.XLSX"))
            WriteLines(Path.Combine(home, "jobs", "job.JFL"),
                       "{Name:""Job 7"",Project:""Lines""},",
                       "{_FOID:""P1"",_CLASS:""Pole"",_GEOM:""POINT(1000 2000 5)"",Tag:""S12"",Height:""9"",Width:""0.3"",Result:""FAIL"",Photo:""IMG_1.JPG""},",
                       "{_FOID:""P2"",_CLASS:""Pole"",_GEOM:""POINT(1010 2000 5)"",Tag:""S13"",Status:""Removed""},",
                       "{_FOID:""C1"",_CLASS:""Cable"",_GEOM:""LINESTRING(0 0,1 1)""},")

            Assert.Equal(0, RunProgram(Exe, "XLSSHEETS|" & Path.Combine(home, "jobs", "job.JFL") & "|" & Path.Combine(home, "out"), home))

            ' A single workbook, S12-P1: P2 is skipped by the filter, and the Cable C1 has no
            ' template.
            Assert.Equal({"S12-P1.xlsx"}, Directory.GetFiles(Path.Combine(home, "out")).Select(Function(f) Path.GetFileName(f)))
            Dim wb As IWorkbook = ReadBook(Path.Combine(home, "out", "S12-P1.xlsx"))
            Dim ws As ISheet = wb.GetSheetAt(0)
            ' The expected values show how each placeholder renders. {Height}x{Width} gains
            ' spaces, FAIL is shown as Fail, and the IMAGE and MAP cells stay empty. LINK shows
            ' the photo name without its extension, and {XY} gives "1000 , 2000".
            Assert.Equal({"P1", "Ref: S12", "9 x 0.3", "Fail", "", "IMG_1", "Job 7", "", "1000 , 2000"},
                         {"A1", "B1", "C1", "D1", "A2", "B2", "C2", "A3", "C3"}.Select(Function(r) Cell(ws, r)))
            ' FAIL turns the green cell red.
            Assert.Equal(New Byte() {255, 0, 0}, CType(ws.GetRow(0).GetCell(3).CellStyle, XSSFCellStyle).FillForegroundXSSFColor.RGB)
            Assert.Equal(server.Url & "/photos/IMG_1.JPG", Link(ws, "B2"))
            Assert.Equal(2, wb.GetAllPictures().Count)                      ' the photo and the map
            Dim wms As String = server.Requests.Single(Function(r) r.Contains("GetMap"))
            Assert.Contains("layers=mmtopo_bd", wms)
            ' The map's box is 250 wide around the point and keeps the 320x240 aspect. That gives
            ' x 1000±125 = 875..1125 and a height of 250×240/320 = 187.5, so y 2000±93.75 =
            ' 1906.25..2093.75.
            Assert.Contains("bbox=875.000,1906.250,1125.000,2093.750&width=320&height=240", wms)
            ' The map image is kept in the ImageLibrary under the asset's FOID and the 250 of its
            ' placeholder.
            Assert.True(File.Exists(Dal(home, "DesktopData", "ImageLibrary", "MAP-P1-250.jpg")))
        End Using
    End Sub

    <Fact>
    Public Sub Xls2Csv_WritesOneTabSeparatedFilePerSheet()
        Dim home As String = NewFolder("xls2csv")
        Dim sBook As String = Path.Combine(home, "in", "Survey.xlsx")
        ' The Notes cell holds a line feed inside it.
        WriteBook(sBook, {"Poles", "ID" & vbTab & "Notes" & vbTab & "Height", "P1" & vbTab & "leaning" & vbLf & "cracked" & vbTab & "7.5"},
                  {"Stays", "ID", "S1"})

        Assert.Equal(0, RunProgram(Exe, "XLS2CSV|" & sBook, home))

        ' The line feed is written as a literal \n, so each row stays one line. Each sheet goes to
        ' the CSVs folder beside the workbook as SheetName.TXT.
        Assert.Equal({"ID" & vbTab & "Notes" & vbTab & "Height", "P1" & vbTab & "leaning\ncracked" & vbTab & "7.5"},
                     File.ReadAllLines(Path.Combine(home, "in", "CSVs", "Poles.TXT")))
        Assert.Equal({"ID", "S1"}, File.ReadAllLines(Path.Combine(home, "in", "CSVs", "Stays.TXT")))
    End Sub

    <Fact>
    Public Sub ManualXlsQA_WritesAQAWorkbookPerFormWithLinksAndLists()
        Dim home As String = NewFolder("xlsqa")
        Dim sJFL As String = Path.Combine(home, "jobs", "job.JFL")
        WriteLines(Path.Combine(home, "jobs", "Network.JFL"), "{TID:""T1"",_GEOM:""LINESTRING(-1.6 53.1,-1.4 53.3)""},")
        ' FormsToExport lists only Manhole, so the Pipe record gets no workbook.
        WriteLines(Path.Combine(home, "qa", "FormsToExport", "Manhole.jsn"), "")
        ' The Manhole form has a numeric field, a text field and a list field whose entries feed
        ' the validation checked below.
        WriteLines(Dal(home, "Forms", "Manhole.JSN"), "{FeatureType:""Point""},", "[",
                   "{FieldName:""Depth"",FieldType:""Numeric""},", "{FieldName:""Photo"",FieldType:""Text""},",
                   "{FieldName:""Cover"",FieldType:""List"",ListEntries:""Iron,Concrete""},", "]")
        WriteLines(sJFL, "{NAME:""Job 1""},", "{_FOID:""M1"",_CLASS:""Manhole"",_GEOM:""POINT(-1.5 53.2)"",Depth:""1.1""},",
                   "{_FOID:""M2"",_CLASS:""Manhole"",_GEOM:""POINT(-1.5 53.2)"",Depth:""1.2"",Cover:""Iron""},",
                   "{_FOID:""P1"",_CLASS:""Pipe"",_GEOM:""LINESTRING(0 0,1 1)""},")

        Assert.Equal(0, RunProgram(Exe, "ManualXLSQA|" & sJFL & "|" & Path.Combine(home, "qa"), home))

        Dim wb As IWorkbook = ReadBook(Path.Combine(home, "qa", "Manhole.xlsx"))
        Dim ws As ISheet = wb.GetSheet("Manhole")
        ' Four fixed columns come first, then form fields. Row 3 shows M2 with its class and the
        ' MapView link text. The list's entries sit in column BD, read by the validation below.
        Assert.Equal({"_FOID", "_CLASS", "Map", "MX", "Depth", "Cover", "M1", "1.1", "M2", "Manhole", "MapView", "1.2", "Iron", "Iron", "Concrete"},
                     {"A1", "B1", "C1", "D1", "E1", "F1", "A2", "E2", "A3", "B3", "C3", "E3", "F3", "BD1", "BD2"}.Select(Function(r) Cell(ws, r)))
        ' The Google Maps link is built as latitude,longitude with seven decimals, so POINT(-1.5
        ' 53.2) gives 53.2000000,-1.5000000.
        Assert.Equal("https://www.google.com/maps/place/53.2000000,-1.5000000", Link(ws, "C2"))
        Assert.StartsWith("https://portal.example/Dev/MXviewer.html?", Link(ws, "D2"))
        ' A single validation covers the Cover column F down to row 10000 and takes its choices
        ' from BD1:BD3.
        Dim dv As IDataValidation = ws.GetDataValidations().Single()
        Assert.Equal("$BD$1:$BD$3", dv.ValidationConstraint.Formula1)
        Assert.Equal("F1:F10000", dv.Regions.CellRangeAddresses.Single().FormatAsString())
        ' LastRowNum 2 means the header plus M1 and M2, even though M1 has no Cover.
        Assert.Equal(2, ws.LastRowNum)                                    ' every record has its row
        Assert.False(File.Exists(Path.Combine(home, "qa", "Pipe.xlsx")))
    End Sub

    <Fact>
    Public Sub XlsToForms_WritesAFormFilePerDictionaryAsset()
        Dim home As String = NewFolder("xlstoforms")
        Dim sDict As String = Path.Combine(home, "dict", "dictionary.xls")
        ' The form's name is taken from the title's last part, with spaces made underscores, which
        ' gives Safety_Fence.JSN. A row with an empty first cell adds a further bullet entry to
        ' the list above it.
        WriteBook(sDict, {"Dictionary",
            "ASSET DICTIONARY – 12 – Safety Fence / Barrier",
            "Field Name" & vbTab & "Type" & vbTab & vbTab & "Length" & vbTab & "List" & vbTab & "Default",
            "Spatial Geometry" & vbTab & "List" & vbTab & vbTab & vbTab & vbTab & "Continuous",
            "Material" & vbTab & "Text" & vbTab & vbTab & "20" & vbTab & "• Steel",
            vbTab & vbTab & vbTab & vbTab & "• Timber",
            "Route Number" & vbTab & "Text" & vbTab & vbTab & "10",
            "Height" & vbTab & "Integer" & vbTab & vbTab & "5"})
        Directory.CreateDirectory(Path.Combine(home, "forms"))

        Assert.Equal(0, RunProgram(Exe, "XLSTOFORMS|" & sDict & "|" & Path.Combine(home, "forms"), home))

        ' The Spatial Geometry default of Continuous becomes FeatureType Linear, and bullets
        ' become ListEntries without the bullet. Route Number becomes a List whose entries the
        ' test fixes, and Integer becomes Numeric.
        Assert.Equal({"{FeatureType:""Linear"",FeatureStyling:""Black,0""},", "[",
                      "{FieldName:""Spatial_Geometry"",FieldType:""List"",Default:""Continuous"",ListEntries:""Point,Continuous,Area""},",
                      "{FieldName:""Material"",FieldType:""List"",ListEntries:""Steel,Timber""},",
                      "{FieldName:""Route_Number"",FieldType:""List"",FieldLength:""10"",ListEntries:""N4,M4,N6,M6,M7,N18,M18,N19,M20,N21,N85""},",
                      "{FieldName:""Height"",FieldType:""Numeric"",FieldLength:""5""},", "]"},
                     File.ReadAllLines(Path.Combine(home, "forms", "Safety_Fence.JSN")))
    End Sub

    <Fact>
    Public Sub ManualXlsToSql_WritesTheRecordsOfEachQAWorkbook()
        Dim home As String = NewFolder("xlstosql")
        ' The QA sheet's second data row has no _FOID, and M3 has no _CLASS.
        WriteBook(Path.Combine(home, "qa", "Manhole.xlsx"),
                  {"Manhole", "_FOID" & vbTab & "_CLASS" & vbTab & "Map" & vbTab & "MX" & vbTab & "Checked" & vbTab & vbTab & "Cover",
                              "M2" & vbTab & "Man hole" & vbTab & "MapView" & vbTab & "MXimage" & vbTab & "12:30" & vbTab & vbTab & "Iron",
                              vbTab & "Man hole" & vbTab & vbTab & vbTab & "lost",
                              "M3" & vbTab & vbTab & vbTab & vbTab & "13:00" & vbTab & vbTab & "Stone"})

        Assert.Equal(0, RunProgram(Exe, "ManualXLSToSQL|" & Path.Combine(home, "qa"), home))

        ' The row without _FOID is dropped. The class loses its space ("Man hole" to "Manhole"),
        ' and the JSON holds only the form fields, with ":" made "-" (12:30 to 12-30). Map and MX
        ' do not appear, and the empty class of M3 is kept as an empty field.
        Assert.Equal({"M2" & vbTab & "Manhole" & vbTab & "{Checked:""12-30"",Cover:""Iron""}", "M3" & vbTab & vbTab & "{Checked:""13-00"",Cover:""Stone""}"},
                     File.ReadAllLines(Path.Combine(home, "qa", "Manhole.CSV")))
    End Sub

    <Fact>
    Public Sub TemplateReport_FillsPlaceholdersDownwardAndBySheetFilter()
        Dim home As String = NewFolder("paged")
        ' E1 counts the filled tree rows. The second sheet's name, Status=Dead, is a filter on
        ' which records fill it.
        WriteBook(Dal(home, "Forms", "templates", "Survey.xlsx"),
                  {"Trees", "Tree report" & vbTab & vbTab & vbTab & vbTab & "=COUNTA(A3:A10)",
                            "{JobCard!Name}",
                            "{Tree!_FOID}" & vbTab & "{Tree!Height!NUM}" & vbTab & "{Tree!Notes}" & vbTab & "{Tree!X}"},
                  {"Status=Dead", "{Tree!_FOID}"})
        Dim sJFL As String = Path.Combine(home, "jobs", "Site 4.JFL")
        WriteLines(sJFL, "{Name:""Site 4"",Project:""Parks""},",
                   "{_FOID:""T1"",_CLASS:""Tree"",_GEOM:""POINT(10 20 0)"",Height:""12.5"",Notes:""split(CR) lean"",Status:""Alive""},",
                   "{_FOID:""T2"",_CLASS:""Tree"",_GEOM:""POINT(11 21 0)"",Height:""8"",Notes:""ok"",Status:""Dead""},")

        ' The first part of the argument, Survey, names the template, and the last part names the
        ' folder the job is copied to.
        Assert.Equal(0, RunProgram(Exe, "Survey|" & sJFL & "|" & Path.Combine(home, "copy"), home))

        Dim wb As IWorkbook = ReadBook(Path.Combine(home, "copy", "Site 4.XLSX"))
        Dim ws As ISheet = wb.GetSheet("Trees")
        ' Each tree fills a row further down: T1 row 3, T2 row 4. (CR) becomes a line feed, and X
        ' gets three decimals. E1's cached result is 2, so the program recalculates the formula
        ' after filling.
        Assert.Equal({"Site 4", "T1", "12.5", "split" & vbLf & "lean", "10.000", "T2", "8", "ok", "2"},
                     {"A2", "A3", "B3", "C3", "D3", "A4", "B4", "C4", "E1"}.Select(Function(r) Cell(ws, r)))
        ' The NUM suffix stores 12.5 as a number, not as text.
        Assert.Equal(CellType.Numeric, ws.GetRow(2).GetCell(1).CellType)   ' NUM stores a number
        ' The filtered sheet takes T2 alone, so its second row stays empty.
        Assert.Equal({"T2", ""}, {"A1", "A2"}.Select(Function(r) Cell(wb.GetSheet("Status=Dead"), r)))
        Assert.True(File.Exists(Path.Combine(home, "copy", "Site 4.JFL")))
    End Sub

    <Fact>
    Public Sub CombineRelations_Mode4_AttachesPipesToManholesAndDrawsTheSketch()
        Dim home As String = NewFolder("stc")
        WriteLines(Dal(home, "settings.txt"), "DOCXCOMBINERELATIONS=4")
        Directory.CreateDirectory(Dal(home, "DesktopData", "ImageLibrary"))
        WriteBook(Dal(home, "Forms", "Templates", "Manhole.XLSX"), {"Sheet1", "{_FOID}" & vbTab & "{Size.Pipe-X}" & vbTab & "{Size.Pipe-A}"})
        Dim sJFL As String = Path.Combine(home, "jobs", "drains.JFL")
        ' P1 starts at the manhole and runs north. P2 ends 0.5 east of it, and P3 has no geometry.
        WriteLines(sJFL, "{Name:""Drains""},",
                   "{_FOID:""M1"",_CLASS:""Manhole"",_GEOM:""POINT(100 100 0)"",RPSSRID:""MH1""},",
                   "{_FOID:""P1"",_CLASS:""Pipe"",_GEOM:""LINESTRING(100 100 0,100 150 0)"",UpRef:""MH1"",DnRef:""MH2"",Size:""150"",Primary:""Y""},",
                   "{_FOID:""P2"",_CLASS:""Pipe"",_GEOM:""LINESTRING(150 100 0,100.5 100 0)"",UpRef:""MH3"",DnRef:""MH1"",Size:""225""},",
                   "{_FOID:""P3"",_CLASS:""Pipe"",UpRef:""MH1"",DnRef:""MH5"",Size:""300""},")

        Assert.Equal(0, RunProgram(Exe, "XLSSHEETS|" & sJFL & "|" & Path.Combine(home, "out"), home))

        Dim ws As ISheet = ReadBook(Path.Combine(home, "out", "M1.xlsx")).GetSheetAt(0)
        ' Pipe-X takes P1's Size (150) and Pipe-A takes P2's (225).
        Assert.Equal({"M1", "150", "225"}, {"A1", "B1", "C1"}.Select(Function(r) Cell(ws, r)))
        Dim merged() As String = File.ReadAllLines(Dal(home, "Temp", "TMP-drains.JFL"))
        ' Four lines: the manhole and the three pipes, without the class-less header.
        Assert.Equal(4, merged.Length)                                     ' the class-less header is dropped
        Assert.DoesNotContain("300", merged(0))                            ' P3 has no geometry to meet the manhole
        Using sketch As New Bitmap(Dal(home, "DesktopData", "ImageLibrary", "M1-AutoSketch.PNG"))
            Assert.Equal(640, sketch.Width)
            ' The 640-pixel sketch has the manhole at its centre. (320,200) is 120 pixels above
            ' it, on pipe P1 going north, since image y grows downward.
            Assert.Equal(Color.LightGray.ToArgb(), sketch.GetPixel(320, 320).ToArgb())   ' the manhole
            Assert.Equal(Color.Black.ToArgb(), sketch.GetPixel(320, 200).ToArgb())       ' pipe X, going north
        End Using
    End Sub

    ' ------------------------------------------------------------------ rules the jobs rest on

    <Fact>
    Public Sub TemplateReport_TakesTheJobNamedTemplateElseWritesOneSheetPerClass()
        Dim home As String = NewFolder("lookup")
        WriteBook(Dal(home, "Forms", "templates", "Site 4 Template.xlsx"), {"Sheet1", "{Tree!_FOID}"})
        Dim sNamed As String = Path.Combine(home, "a", "Site 4.JFL")
        Dim sOther As String = Path.Combine(home, "b", "Other.JFL")
        For Each sJFL In {sNamed, sOther}
            WriteLines(sJFL, "{_FOID:""T1"",_CLASS:""Tree"",_GEOM:""POINT(10 20 1)"",Height:""12""},")
            ' The bare JFL path is given with no verb, so the template is chosen from the job's
            ' own name.
            Assert.Equal(0, RunProgram(Exe, sJFL, home))
        Next

        ' "Site 4" finds "Site 4 Template.xlsx". Other has no template, so it gets a sheet per
        ' class.
        Assert.Equal("T1", Cell(ReadBook(Path.ChangeExtension(sNamed, ".XLSX")).GetSheetAt(0), "A1"))
        Dim ws As ISheet = ReadBook(Path.ChangeExtension(sOther, ".XLSX")).GetSheet("Tree")
        ' The sheet per class begins with _FOID, X, Y and Z (three decimals), followed by the
        ' record's own fields.
        Assert.Equal({"_FOID", "X", "Y", "Z", "Height", "T1", "10.000", "20.000", "1.000", "12"},
                     {"A1", "B1", "C1", "D1", "E1", "A2", "B2", "C2", "D2", "E2"}.Select(Function(r) Cell(ws, r)))
    End Sub

    <Fact>
    Public Sub CombineRelations_Mode3_MergesChildrenIntoParentsAndParentsIntoChildren()
        Dim home As String = NewFolder("stc3")
        WriteLines(Dal(home, "settings.txt"), "DOCXCOMBINERELATIONS=3")
        ' Manhole names Cover as its child, and the Cover form's MHID defaults to "Manhole.TXT".
        WriteLines(Dal(home, "Forms", "Manhole.JSN"), "{FeatureType:""Point"",ChildFeatures:""Cover""},")
        WriteLines(Dal(home, "Forms", "Cover.JSN"), "{FeatureType:""Point""},", "[", "{FieldName:""MHID"",FieldType:""Text"",default:""Manhole.TXT""},", "]")
        ' The placeholders name a field then a related class: Material of the first Cover, the job
        ' card's Name, and, on Cover, the parent Manhole's Depth.
        WriteBook(Dal(home, "Forms", "Templates", "Manhole.XLSX"), {"Sheet1", "{_FOID}" & vbTab & "{Material.Cover-1}" & vbTab & "{Name.JobCard}"})
        WriteBook(Dal(home, "Forms", "Templates", "Cover.XLSX"), {"Sheet1", "{_FOID}" & vbTab & "{Depth.Manhole}"})
        Dim sJFL As String = Path.Combine(home, "jobs", "covers.JFL")
        WriteLines(sJFL, "{Name:""Covers""},",
                   "{_FOID:""M1"",_CLASS:""Manhole"",_GEOM:""POINT(1 1 0)"",Depth:""2.5""},",
                   "{_FOID:""C1"",_CLASS:""Cover"",_GEOM:""POINT(1 1 0)"",MHID:""M1"",Material:""Iron""},")

        Assert.Equal(0, RunProgram(Exe, "XLSSHEETS|" & sJFL & "|" & Path.Combine(home, "out"), home))

        ' M1 takes Iron from its Cover child and Covers from the job card.
        Assert.Equal({"M1", "Iron", "Covers"}, {"A1", "B1", "C1"}.Select(Function(r) Cell(ReadBook(Path.Combine(home, "out", "M1.xlsx")).GetSheetAt(0), r)))
        ' C1 takes the 2.5 Depth of its parent M1.
        Assert.Equal({"C1", "2.5"}, {"A1", "B1"}.Select(Function(r) Cell(ReadBook(Path.Combine(home, "out", "C1.xlsx")).GetSheetAt(0), r)))
    End Sub

End Class
