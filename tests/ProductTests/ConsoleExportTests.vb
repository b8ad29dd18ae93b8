Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports NPOI.XWPF.UserModel

''' <summary>
''' The console's exports and imports that go through the programs laid out beside it (synoTec.exe, xlsApp\synoTec.exe,
''' docApp\JFLtoDOCXtestContainer.exe): the built console run with one action line, HOME a test folder holding the
''' desktop settings (Daldarix\settings.txt).
''' </summary>
Public Class ConsoleExportTests

    ''' <summary>Runs the built console with one action line, HOME sHome, whose Daldarix\settings.txt holds the settings.</summary>
    Private Shared Sub RunWithSettings(sHome As String, sLine As String, ParamArray sSettings() As String)
        ' The folder must exist before the write; with no settings passed, the file is created
        ' empty.
        Directory.CreateDirectory(Path.Combine(sHome, "Daldarix"))
        File.WriteAllLines(Path.Combine(sHome, "Daldarix", "settings.txt"), sSettings)
        RunConsole(sHome, sLine)
    End Sub

    Private Shared Function ReadSheet(sFile As String) As ISheet
        ' ReadAllBytes closes the file before parsing, so a read workbook never holds its file
        ' open; only the first sheet is returned.
        Return WorkbookFactory.Create(New MemoryStream(File.ReadAllBytes(sFile))).GetSheetAt(0)
    End Function

    ''' <summary>The texts of the cells of a sheet's row.</summary>
    Private Shared Function RowText(ws As ISheet, iRow As Integer) As String()
        ' Row.Cells lists only the cells present in the row, so a missing cell shortens the array
        ' rather than giving an empty string.
        Return ws.GetRow(iRow).Cells.Select(Function(c) c.ToString).ToArray
    End Function

    <Fact>
    Public Sub ProcessAllNewFiles_ExcelJobBecomesAWorkbookMailedAsItsAttachment()
        Dim sHome As String = NewFolder("xlsjob")
        Dim sRoot As String = NewFolder("xlsjob_root")
        Directory.CreateDirectory(Path.Combine(sRoot, "TransferQueue", "Inbox"))
        ' The header asks for an Excel export and names the mail recipient; the two Manhole
        ' records become the sheet's rows.
        File.WriteAllLines(Path.Combine(sRoot, "TransferQueue", "Inbox", "Site7.JFL"), {"{NAME:""Site7"",USER:""bob"",COMPANY:""Acme"",JobExportFormat:""Excel"",emailto:""bob@example.com""},",
            "{_FOID:""M1"",_CLASS:""Manhole"",_GEOM:""POINT(400000 300000 0)"",Depth:""1.5"",Note:""cracked"",_EDITTED:""2024-01-02 10:00:00""},",
            "{_FOID:""M2"",_CLASS:""Manhole"",_GEOM:""POINT(400010 300020 0)"",Depth:""2.25"",Note:""sound"",_EDITTED:""2024-01-02 11:00:00""},"})

        ' The action line begins with an empty first field, with no K- company prefix as in the
        ' other runs.
        RunWithSettings(sHome, " | ProcessAllNewFiles | " & sRoot)

        ' the queued e-mail: recipient, subject, body, attachment
        Dim sMail() As String = File.ReadAllLines(Directory.GetFiles(Path.Combine(sRoot, "TransferQueue", "emails"), "*.email").Single)
        Assert.Equal("bob@example.com", sMail(0))
        ' Backslashes become '/' before the comparison with the path built by Path.Combine.
        Dim sAttachment As String = sMail(3).Replace("\", "/")
        ' The workbook lands under the header's company folder, in
        ' DesktopData\Export\<job>\<job>.XLSX.
        Assert.Equal(Path.Combine(sRoot, "Acme DaldaRix", "DesktopData", "Export", "Site7", "Site7.XLSX"), sAttachment)
        Dim ws As ISheet = ReadSheet(sAttachment)
        Assert.Equal("Manhole", ws.SheetName)
        ' _CLASS and _GEOM are not columns; the point becomes X, Y and Z after _FOID, followed by
        ' the attributes in record order.
        Assert.Equal({"_FOID", "X", "Y", "Z", "Depth", "Note", "_EDITTED"}, RowText(ws, 0))
        ' Coordinates are expected with three decimals, and attribute values as their original
        ' text.
        Assert.Equal({"M1", "400000.000", "300000.000", "0.000", "1.5", "cracked", "2024-01-02 10:00:00"}, RowText(ws, 1))
        Assert.Equal({"M2", "400010.000", "300020.000", "0.000", "2.25", "sound", "2024-01-02 11:00:00"}, RowText(ws, 2))
    End Sub

    <Fact>
    Public Sub AutoGenerateExports_XlsSheetsAndDocSheets_OneReportPerRecord()
        ' the company's folder lies in the Daldarix folder, where synoTec finds its templates
        Dim sHome As String = NewFolder("autoexp")
        Dim sRoot As String = Path.Combine(sHome, "Daldarix", "Acme DaldaRix")
        ' the Word templates come from the desktop forms folder, here the company's
        Dim sForms As String = "DESKTOPFORMSFOLDER=" & Path.Combine(sRoot, "Forms")
        ' Jobs are read from TransferQueue\pushed, and their reports are written to
        ' TransferQueue\exports.
        Directory.CreateDirectory(Path.Combine(sRoot, "TransferQueue", "pushed"))
        Dim sTemplates As String = Path.Combine(sRoot, "Forms", "Templates")
        Directory.CreateDirectory(sTemplates)
        Dim wb As New XSSFWorkbook()
        Dim row As IRow = wb.CreateSheet("Sheet1").CreateRow(0)
        ' {JOBCARD!Name} names a field of the job's header record, so each report is expected to
        ' show "Job1".
        row.CreateCell(0).SetCellValue("{_FOID}") : row.CreateCell(1).SetCellValue("Depth {Depth}") : row.CreateCell(2).SetCellValue("{JOBCARD!Name}")
        ' The template is named after the records' class, Manhole.
        Using fs As FileStream = File.Create(Path.Combine(sTemplates, "Manhole.XLSX"))
            wb.Write(fs)
        End Using
        Dim doc As New XWPFDocument()
        ' Each placeholder sits inside one run, so each paragraph's text holds it whole.
        doc.CreateParagraph().CreateRun().SetText("Manhole {_FOID} depth {Depth}")
        doc.CreateParagraph().CreateRun().SetText("Note {Note}")
        Using fs As FileStream = File.Create(Path.Combine(sTemplates, "Manhole.docx"))
            doc.Write(fs)
        End Using
        Dim sJFL As String = Path.Combine(sRoot, "TransferQueue", "pushed", "Job1.JFL")
        File.WriteAllLines(sJFL, {"{Name:""Job1"",USER:""bob"",COMPANY:""Acme""},",
            "{_FOID:""M1"",_CLASS:""Manhole"",_GEOM:""POINT(400000 300000 0)"",Depth:""1.5"",Note:""cracked""},",
            "{_FOID:""M2"",_CLASS:""Manhole"",_GEOM:""POINT(400010 300020 0)"",Depth:""2.25"",Note:""sound""},"})
        Dim sExports As String = Path.Combine(sRoot, "TransferQueue", "exports")

        ' XLSSHEETS gives one workbook per record, named after its _FOID, for example M1.xlsx.
        RunWithSettings(sHome, "K-Acme | AutoGenerateExports | " & sRoot & " | XLSSHEETS", sForms)
        Assert.Equal({"M1.xlsx", "M2.xlsx"}, Directory.GetFiles(sExports).Select(AddressOf Path.GetFileName).OrderBy(Function(s) s))
        Assert.Equal({"M1", "Depth 1.5", "Job1"}, RowText(ReadSheet(Path.Combine(sExports, "M1.xlsx")), 0))
        Assert.Equal({"M2", "Depth 2.25", "Job1"}, RowText(ReadSheet(Path.Combine(sExports, "M2.xlsx")), 0))

        ' the job pushed again is exported again, now as Word reports
        File.SetLastWriteTime(sJFL, Date.Now.AddMinutes(1))
        ' DOCSHEETS writes into a subfolder named after the job, Job1_Files, rather than into
        ' exports itself.
        RunWithSettings(sHome, "K-Acme | AutoGenerateExports | " & sRoot & " | DOCSHEETS", sForms)
        Dim sFiles As String = Path.Combine(sExports, "Job1_Files")
        Assert.Equal({"M1.docx", "M2.docx"}, Directory.GetFiles(sFiles).Select(AddressOf Path.GetFileName).OrderBy(Function(s) s))
        ' Each entry packs a record's FOID, Depth and Note, separated by '|'.
        For Each sRec In {"M1|1.5|cracked", "M2|2.25|sound"}
            Dim s() As String = sRec.Split("|"c)
            Using fs As FileStream = File.OpenRead(Path.Combine(sFiles, s(0) & ".docx"))
                Assert.Equal({"Manhole " & s(0) & " depth " & s(1), "Note " & s(2)}, New XWPFDocument(fs).Paragraphs.Select(Function(p) p.Text))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub PortalTask_UploadedWorkbookBecomesOneJobOfBothSheetsRows()
        Dim sHome As String = NewFolder("xlsupload")
        Dim sRoot As String = NewFolder("xlsupload_root")
        Directory.CreateDirectory(Path.Combine(sRoot, "Cache"))
        ' the portal's task: job name, project, no filter, the surveyor, a comment, the uploaded file (in <home>\dragdrop)
        File.WriteAllText(Path.Combine(sRoot, "Cache", "t1.TSK"), "ASSIGNMENTBYQUERY,Survey1,Proj,,bob,poles and stays,,,Book.XLSX,,")
        Dim wb As New XSSFWorkbook()
        ' Each entry is the sheet name, then the header row, then the data rows, separated by '|';
        ' cells are separated by commas.
        For Each sSheet In {"Poles|_FOID,X,Y,Height|P1,400000,300000,9|P2,400010,300020,10.5", "Stays|_FOID,X,Y,Anchor|S1,400030,300040,rod"}
            Dim sRows() As String = sSheet.Split("|"c)
            Dim ws As ISheet = wb.CreateSheet(sRows(0))
            For iRow As Integer = 1 To sRows.Length - 1
                ' Row iRow-1 puts the header at row 0.
                Dim row As IRow = ws.CreateRow(iRow - 1)
                Dim sCells() As String = sRows(iRow).Split(","c)
                For iCol As Integer = 0 To sCells.Length - 1
                    ' Every cell, numbers included, is written as text, hence the expected Height
                    ' values "9" and "10.5".
                    row.CreateCell(iCol).SetCellValue(sCells(iCol))
                Next
            Next
        Next
        Directory.CreateDirectory(Path.Combine(sHome, "dragdrop"))
        Using fs As FileStream = File.Create(Path.Combine(sHome, "dragdrop", "Book.XLSX"))
            wb.Write(fs)
        End Using

        ' The action name is spelled as the console expects it.
        RunWithSettings(sHome, "K-Acme | PeformWebRequestTasks | " & sRoot & " | " & Path.Combine(sRoot, "TransferQueue", "HTTPoutbox") & " | PortalUser=ann")

        ' The job is written to a folder named after the task's surveyor, under the outbox given
        ' in the action line.
        Dim sJob() As String = File.ReadAllLines(Path.Combine(sRoot, "TransferQueue", "HTTPoutbox", "bob", "Survey1.JFL"))
        Assert.Equal({"Survey1", "bob", "Acme", "poles and stays"}, {"Name", "User", "Company", "JobDesc"}.Select(Function(s) F(s, sJob(0))))
        ' Rows of both sheets follow sheet order; the class comes from the sheet name and the
        ' point from X, Y with Z 0; Height and Anchor are joined because each record has only one
        ' of them.
        Assert.Equal({"P1|Poles|POINT(400000 300000 0)|9", "P2|Poles|POINT(400010 300020 0)|10.5", "S1|Stays|POINT(400030 300040 0)|rod"},
                     sJob.Skip(1).Select(Function(s) String.Join("|", F("_FOID", s), F("_CLASS", s), F("_GEOM", s), F("Height", s) & F("Anchor", s))))
        ' Only the task file's presence under Cache\Completed is checked.
        Assert.True(File.Exists(Path.Combine(sRoot, "Cache", "Completed", "t1.TSK")))
    End Sub

End Class
