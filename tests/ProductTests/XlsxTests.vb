Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel

''' <summary>
''' The workbook jobs of synoTec (007), each started with its command line, and the rules they rest on.
''' </summary>
Public Class XlsxTests

    Private Shared ReadOnly Exe As String = ProgramPath("007_synoTec", "synoTec")

    ''' <summary>Writes a workbook: each sheet is a name followed by rows, each row a tab-separated line.</summary>
    Private Shared Sub WriteBook(sFile As String, ParamArray sheets()() As String)
        Dim wb As IWorkbook = New XSSFWorkbook()
        For Each sh In sheets
            Dim ws As ISheet = wb.CreateSheet(sh(0))
            For r As Integer = 1 To sh.Length - 1
                Dim cells() As String = sh(r).Split(vbTab(0))
                Dim row As IRow = ws.CreateRow(r - 1)
                For c As Integer = 0 To cells.Length - 1
                    Dim d As Double
                    If cells(c) = "" Then Continue For
                    If Double.TryParse(cells(c), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then
                        row.CreateCell(c).SetCellValue(d)
                    Else
                        row.CreateCell(c).SetCellValue(cells(c))
                    End If
                Next
            Next
        Next
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        Using fs As FileStream = File.Create(sFile)
            wb.Write(fs)
        End Using
    End Sub

    Private Shared Function ReadBook(sFile As String) As IWorkbook
        Return WorkbookFactory.Create(New MemoryStream(File.ReadAllBytes(sFile)))
    End Function

    Private Shared Function CellText(ws As ISheet, iRow As Integer, iCol As Integer) As String
        Dim c As ICell = ws.GetRow(iRow - 1)?.GetCell(iCol - 1)
        If c Is Nothing Then Return ""
        Return New DataFormatter(Globalization.CultureInfo.InvariantCulture).FormatCellValue(c)
    End Function

    <Fact>
    Public Sub Xls2Csv_WritesOneTabSeparatedFilePerSheet()
        Dim home As String = NewFolder("xls2csv")
        Dim sBook As String = Path.Combine(home, "in", "Survey.xlsx")
        WriteBook(sBook, {"Poles", "ID" & vbTab & "Notes" & vbTab & "Height", "P1" & vbTab & "leaning" & vbLf & "cracked" & vbTab & "7.5"},
                  {"Stays", "ID", "S1"})

        Assert.Equal(0, RunProgram(Exe, "XLS2CSV|" & sBook, home))

        Assert.Equal({"ID" & vbTab & "Notes" & vbTab & "Height", "P1" & vbTab & "leaning\ncracked" & vbTab & "7.5"},
                     File.ReadAllLines(Path.Combine(home, "in", "CSVs", "Poles.TXT")))
        Assert.Equal({"ID", "S1"}, File.ReadAllLines(Path.Combine(home, "in", "CSVs", "Stays.TXT")))
    End Sub

End Class
