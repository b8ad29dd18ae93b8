Imports Spire.Xls
Imports System.Drawing
Imports System.Math
Imports pelrito.pelritoMaths
Imports System.Net
Imports System
Imports System.IO
Imports System.Diagnostics.Debug

''' <summary>
''' The instance holds the block lookup cache and the export flags, so several conversions run on
''' one instance share them; every public converter otherwise works from its own arguments and
''' configuration settings.
''' </summary>
Public Class clsJFLtoIceXLSX
    Public Event eRequestMap(sGEOM As String, iScale As Integer, sJPG As String)

    ''' <summary>
    ''' Supplies the per-class summary that CreateSimpleXLStemplateFromJFL turns into one worksheet
    ''' per class.
    ''' </summary>
    Private _myExportHelper As New pelrito.ExportHelper
    ''' <summary>
    ''' Initialised True; while set, ConvertSingleLineJSONtoSingleCell applies the QR code and
    ''' crossing fallbacks and splits crossing lists into valid and other parts.
    ''' </summary>
    Private _bISESB As Boolean = True
    ''' <summary>
    ''' When True, a point geometry yields a Z column as well as X and Y in the derived header list.
    ''' </summary>
    Private _b3DEXport As Boolean = True
    ''' <summary>
    ''' Maps "&lt;code&gt; &lt;parish&gt;" keys to the lookup result, filled on the first
    ''' LookupPatrolMO call that finds it empty; the first row read for a key wins.
    ''' </summary>
    Private _dicBlockList As New Dictionary(Of String, String)
    ''' <summary>
    ''' Derives the column list one JSON line needs. Example: fields _CLASS, _GEOM, Name,
    ''' multiphotos, with a POINT geometry and multiphotos "a.jpg,b.jpg,c.jpg," give X, Y, Z, Name,
    ''' multiphotos_1, multiphotos_2, multiphotos_3. The result is untyped, and the caller treats it
    ''' as List(Of String).
    ''' </summary>
    Private Function OutputCSVheaderFromJSON(sJSON As String, sFirstGEOM As String)
        Dim alJSONheaders As List(Of String) = pelritoUtils.ExtractJSONFieldNames(sJSON)
        Dim alCSVheaders As New List(Of String)

        For Each sFld In alJSONheaders
            ' The class and style fields carry rendering data, not attributes, so the empty branch
            ' drops them from the columns.
            If (sFld = "_CLASS") Or (sFld = "_STYLE") Or (sFld = "_OLDSTYLE") Then
            ElseIf (sFld = "_GEOM") Then
                ' The geometry passed in decides the layout: a POINT value is split into
                ' coordinate columns, and any other geometry keeps a single raw _GEOM column.
                If sFirstGEOM.StartsWith("POINT") Then
                    alCSVheaders.Add("X")
                    alCSVheaders.Add("Y")
                    If _b3DEXport Then alCSVheaders.Add("Z")
                Else
                    alCSVheaders.Add(sFld)
                End If
            ElseIf (sFld = "multiphotos") Then
                ' Outer commas are trimmed first so the comma count equals the number of entries
                ' less one: "a.jpg,b.jpg," becomes "a.jpg,b.jpg", one comma, hence two columns. A
                ' value with no commas still yields multiphotos_1.
                Dim sPhotos As String = pelritoUtils.ExtractJSONfield(sFld, sJSON).Trim(",")
                Dim iCharCount As Integer = pelritoUtils.getCharCount(sPhotos, ",")
                For iPhoto As Integer = 0 To iCharCount
                    alCSVheaders.Add(sFld & "_" & (iPhoto + 1).ToString)
                Next
            Else
                alCSVheaders.Add(sFld)
            End If
        Next
        Return alCSVheaders

    End Function

    ''' <summary>
    ''' Resolves a block ID such as "&lt;code&gt; &lt;parish&gt;" to the result column of the lookup
    ''' CSV, returning "" when the key is absent. The CSV fields are read by index: 0 and 3 form the
    ''' key and 4 is the value.
    ''' </summary>
    Private Function LookupPatrolMO(sBlockID As String)

        ' The file is read only while the cache is empty, so a file with no usable rows is read
        ' again on every call.
        If _dicBlockList.Count = 0 Then
            Dim sLookupFile As String = "C:\daldarix\Docs\WebData\BRIRERA\OCR Korec template.csv"
            ' A missing lookup file makes File.ReadAllLines throw, and nothing here catches it.
            Dim lookupLines As String() = File.ReadAllLines(sLookupFile)
            For Each sline As String In lookupLines
                Dim sORCKode As String = pelritoUtils.getCSVField(0, sline, ",")
                Dim sParish As String = pelritoUtils.getCSVField(3, sline, ",")
                ' Rows lacking the code or the parish cannot form a key and are skipped.
                If (sORCKode = "") Or (sParish = "") Then Continue For
                Dim sPatrolMO As String = sORCKode & " " & sParish
                Dim sResult As String = pelritoUtils.getCSVField(4, sline, ",")
                ' Dictionary.Add throws on a duplicate key; the empty catch keeps the first row
                ' seen for that key.
                Try
                    _dicBlockList.Add(sPatrolMO, sResult)
                Catch
                End Try
            Next
        End If

        Dim sresult2 As String = ""
        If _dicBlockList.TryGetValue(sBlockID, sresult2) Then Return sresult2
        Return ""

    End Function
    ''' <summary>
    ''' Splits a "+"-joined selection into the entries found in the fixed list and the rest,
    ''' returning one part as a "+"-joined string or "NA" when that part is empty. Example:
    ''' "Field+Pylon+Road" returns "Field+Road" for bValid True and "Pylon" for False. An empty
    ''' input splits into one empty entry, so both parts come back "NA".
    ''' </summary>
    Private Function GetValidCrossingOptions(sSelectedList As String, bValid As Boolean) As String
        ' Entries must match exactly, including the double space inside the forestry entry; the
        ' leading and trailing commas let each entry be matched whole.
        Dim sValidParts As String = ",Field,Garden,Footpath,Road,Through/Over  Forestry,Building,River,Canal,Waterway,Rail,Mountainous Terrain,"
        Dim lvalidity As String() = sSelectedList.Split("+")
        Dim sValidOnly As String = ""
        Dim sInvalidOnly As String = ""
        For Each sOption As String In lvalidity
            ' Wrapping the option in commas stops a partial hit, so "Road" matches but "Roa" or
            ' "Roadway" does not.
            If sValidParts.Contains("," & sOption & ",") Then
                sValidOnly = sValidOnly & sOption & "+"
            Else
                sInvalidOnly = sInvalidOnly & sOption & "+"
            End If
        Next
        ' Each kept entry was added with a trailing "+", and this trim removes the final one.
        sValidOnly = sValidOnly.Trim("+")
        sInvalidOnly = sInvalidOnly.Trim("+")
        If sValidOnly = "" Then sValidOnly = "NA"
        If sInvalidOnly = "" Then sInvalidOnly = "NA"
        If bValid Then Return sValidOnly
        Return sInvalidOnly
    End Function
    ''' <summary>
    ''' Produces the text of one cell for one header of one JSON line. Coordinate headers are
    ''' computed from _GEOM, "Patrol Mo" comes from the block lookup, and every other header is read
    ''' straight from the line, with extra fallbacks while _bISESB is set.
    ''' </summary>
    Private Function ConvertSingleLineJSONtoSingleCell(sJSONLine, sField) As String
        Dim sValue As String = ""
        ' X, Y and Z are formatted to three decimals from the dPT3d parsed out of _GEOM, so
        ' "POINT(1.23456 7.8 9)" gives X "1.235".
        If (sField = "X") Or (sField = "Y") Or (sField = "Z") Then
            sValue = pelritoUtils.ExtractJSONfield("_GEOM", sJSONLine)
            Dim dPT As New dPT3d(sValue)
            If sField = "X" Then sValue = dPT.X.ToString("0.000")
            If sField = "Y" Then sValue = dPT.Y.ToString("0.000")
            If sField = "Z" Then
                sValue = dPT.Z.ToString("0.000")
                ' A non-empty Z field on the line wins over the geometry's Z and is normalised to
                ' three decimals, so Z "12.5" becomes "12.500".
                If pelritoUtils.ExtractJSONfield("Z", sJSONLine) <> "" Then sValue = pelritoUtils.ToDouble(pelritoUtils.ExtractJSONfield("Z", sJSONLine)).ToString("0.000")
            End If
        ElseIf sField = "Patrol Mo" Then
            ' The key is the line's BlockID as stored, so it must already have the "<code>
            ' <parish>" form used when the cache is built.
            Dim sBlockID = pelritoUtils.ExtractJSONfield("BlockID", sJSONLine)
            sValue = LookupPatrolMO(sBlockID)
        Else
            sValue = pelritoUtils.ExtractJSONfield(sField, sJSONLine)
            If _bISESB Then
                If sField = "UniqueQRCode" Then sField = sField
                ' An empty UniqueQRCode falls back to UniqueQRCodeNumber on the same line.
                If (sField = "UniqueQRCode") And (sValue = "") Then sValue = pelritoUtils.ExtractJSONfield("UniqueQRCodeNumber", sJSONLine)
                ' An empty CrossingTerrain falls back to Crossing, and the result keeps only
                ' entries from the fixed list, so "Field+Pylon" becomes "Field" and a value with
                ' none becomes "NA".
                If (sField = "CrossingTerrain") And (sValue = "") Then sValue = pelritoUtils.ExtractJSONfield("Crossing", sJSONLine)
                If sField = "CrossingTerrain" Then sValue = GetValidCrossingOptions(sValue, True)
                ' OtherCrossing is rebuilt only when it is empty or "NA": it then holds the
                ' entries of CrossingTerrain, or Crossing, that are not in the fixed list, so
                ' "Field+Pylon" gives "Pylon". Any other stored value is kept unchanged.
                If sField = "OtherCrossing" Then
                    If (sValue = "") Or (sValue = "NA") Then
                        sValue = pelritoUtils.ExtractJSONfield("CrossingTerrain", sJSONLine)
                        If (sValue = "") Then sValue = pelritoUtils.ExtractJSONfield("Crossing", sJSONLine)
                        sValue = GetValidCrossingOptions(sValue, False)
                    End If
                End If

            End If
        End If
        Return sValue
    End Function
    ''' <summary>
    ''' Maps a header list to cell texts one to one, so the result has the same count and order as
    ''' the headers.
    ''' </summary>
    Private Function ConvertSingleLineJSONtoCells(sJSONLine As String, sCSVHeaders As List(Of String)) As List(Of String)
        Dim alValues As New List(Of String)
        For Each sField In sCSVHeaders
            Dim sValue As String = ConvertSingleLineJSONtoSingleCell(sJSONLine, sField)
            alValues.Add(sValue)
        Next
        Return alValues
    End Function
    ''' <summary>
    ''' Looks for "&lt;class&gt;.CSV" under Templates in the forms folder. The first line becomes
    ''' the header and the second the field definition, and a one-line file uses its header for
    ''' both. It returns False when the file is missing. An empty file still returns True and leaves
    ''' both ByRef strings as passed in.
    ''' </summary>
    Private Function CheckForWellDefinedTemplate(sClass As String, ByRef sCSVHeaderLine As String, ByRef sCSVDefined As String) As Boolean
        Dim sTemplateCSVUSERpath As String = pelritoUtils.GetMyDaldarixFormsFolder() & "\Templates\" & sClass & ".CSV"
        If Not IO.File.Exists(sTemplateCSVUSERpath) Then Return False
        Dim alLines = pelritoUtils.ReadAllLines(sTemplateCSVUSERpath)
        If alLines.Count > 0 Then sCSVHeaderLine = alLines(0)
        If alLines.Count > 1 Then
            sCSVDefined = alLines(1)
        Else
            sCSVDefined = sCSVHeaderLine
        End If
        Return True
    End Function

    ''' <summary>
    ''' Builds a header-only workbook: one worksheet per class from the export helper, with row 1
    ''' holding the union of the columns that every line of that class needs. The JFL is rescanned
    ''' from the start for each class, so the file is read once per class. An existing target is
    ''' deleted before saving in 2013 format, and the return value is 0.
    ''' </summary>
    Private Function CreateSimpleXLStemplateFromJFL(sJFL As String, sXLS As String) As Integer
        Dim workbook As New Spire.Xls.Workbook
        Console.WriteLine("Starting Template creation")
        Dim myClassSummary As List(Of ExportHelper.ClassSummaryType) = _myExportHelper.ExtractClassList(sJFL)
        ' A new Workbook comes with default sheets; clearing them leaves only the class sheets
        ' added below.
        workbook.Worksheets.Clear()
        Dim myReader As New StreamReader(sJFL)
        For Each [myClass] As ExportHelper.ClassSummaryType In myClassSummary
            Dim mySheet As Worksheet = workbook.Worksheets.Add([myClass].sClass)
            Dim iRow As Integer = 2
            Dim bheaderdone As Boolean = False
            ' Rewinds the stream so each class pass sees every line of the file.
            myReader.BaseStream.Seek(0, SeekOrigin.Begin)
            Dim iCol As Integer = 1
            Dim sFullCSVheaderLine As New List(Of String)
            While True
                Dim JSONline As String = myReader.ReadLine
                If JSONline Is Nothing Then Exit While
                Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", JSONline)
                Dim sGEOM As String = pelritoUtils.ExtractJSONfield("_GEOM", JSONline)
                ' Lines of other classes are skipped before any header work.
                If sClass <> [myClass].sClass Then Continue While
                Dim CSVheader As List(Of String) = Nothing
                CSVheader = OutputCSVheaderFromJSON(JSONline, sGEOM)
                For Each sfield As String In CSVheader
                    ' The Contains test keeps each header once, in order of first appearance:
                    ' lines giving X,Y,Z,Name then X,Y,Z,Height produce X,Y,Z,Name,Height.
                    If Not sFullCSVheaderLine.Contains(sfield) Then sFullCSVheaderLine.Add(sfield)
                Next
            End While
            Dim iNumOfHeaders As Integer = sFullCSVheaderLine.Count
            ' The loop runs only when there are at least 256 headers, once for every header past
            ' 255: 300 headers insert 45 columns at the left.
            For xx As Integer = 256 To iNumOfHeaders
                mySheet.InsertColumn(1)
            Next
            For Each sfield In sFullCSVheaderLine
                ' Header text is written only into columns 1 to 256; further headers are not
                ' written.
                If iCol > 256 Then Continue For
                mySheet.Range(1, iCol).Text = sfield
                mySheet.Range(1, iCol).Style.Font.IsBold = True
                mySheet.AutoFitColumn(iCol)
                iCol = iCol + 1
            Next
        Next
        Console.WriteLine(workbook.Worksheets.Count & " Worksheets created")
        myReader.Close()
        pelritoUtils.DeleteFile(sXLS)
        workbook.SaveToFile(sXLS, ExcelVersion.Version2013)

        Return 0
    End Function
    ''' <summary>
    ''' Per-class cursor used while streaming records: the worksheet index, or -1 when no sheet
    ''' bears the class name, and the next row to write.
    ''' </summary>
    Public Class clsSheetProgress
        Public sClass As String
        Public iSheetNum As Integer
        Public iCurrentRow As Integer
        Public Sub New(sNewClass As String, iNewSheetNum As Integer, iNextBlankRow As Integer)
            sClass = sNewClass
            iSheetNum = iNewSheetNum
            iCurrentRow = iNextBlankRow
        End Sub
    End Class
    ''' <summary>
    ''' Returns the cursor for a class, creating it on first use. A new cursor looks up a sheet
    ''' whose name equals the class exactly and starts at the row after that sheet's LastRow, so
    ''' data follows any template rows. Classes without a sheet get a cursor of -1, which keeps the
    ''' search from being repeated and lets the caller skip their lines.
    ''' </summary>
    Private Function FindClassSheet(clsSheets As List(Of clsSheetProgress), sClass As String, workbook As Workbook) As clsSheetProgress
        For Each clsSheet In clsSheets
            If clsSheet.sClass = sClass Then Return clsSheet
        Next
        Dim iSheetNum As Integer = -1
        For ii As Integer = 0 To workbook.Worksheets.Count - 1
            Dim mysheet As Worksheet = workbook.Worksheets(ii)
            If mysheet.Name = sClass Then iSheetNum = ii : Exit For
        Next
        Dim iCurRow As Integer = 2
        ' Row 2 is the start when no sheet matched, because row 1 holds headers.
        If iSheetNum > -1 Then iCurRow = workbook.Worksheets(iSheetNum).LastRow + 1
        Dim newSheetProgress As New clsSheetProgress(sClass, iSheetNum, iCurRow)
        clsSheets.Add(newSheetProgress)
        Return clsSheets(clsSheets.Count - 1)
    End Function
    '
    Private Function FindCUrequirements(sACode As String, sCULookup As String) As List(Of String)
        ' The lookup file is tab-separated and reread on every call; every row whose first field
        ' equals the code is returned, so one code can map to several rows.
        Dim sLines As String() = IO.File.ReadAllLines(sCULookup)
        Dim newList As New List(Of String)
        For Each sline As String In sLines
            Dim sThisACode As String = pelritoUtils.getCSVField(0, sline, vbTab)
            If sThisACode = sACode Then newList.Add(sline)
        Next
        Return newList
    End Function
    ''' <summary>
    ''' Returns the row of a code in column 1, searching from row 2. If the first empty row comes
    ''' before one matches, the code, its description and a count of "0" are written there and that
    ''' row is returned. The scan stops at row 1000, so a sheet filled to that point gets the new
    ''' code at row 1000. The result is always at least 2.
    ''' </summary>
    Private Function FindCURow(sheet As Worksheet, sCUcode As String, sCUdesc As String) As Integer
        Dim iRow As Integer = 2
        While iRow < 1000
            Dim sCUcodeThisRow As String = sheet.Range(iRow, 1).Text
            If sCUcodeThisRow Is Nothing Then Exit While
            If sCUcodeThisRow = "" Then Exit While
            If sCUcodeThisRow = sCUcode Then Return iRow
            iRow = iRow + 1
        End While
        sheet.Range(iRow, 1).Text = sCUcode
        sheet.Range(iRow, 2).Text = sCUdesc
        sheet.Range(iRow, 3).Text = "0"
        Return iRow
    End Function
    ''' <summary>
    ''' Tallies, for every JFL line with an "Acode Value", each lookup row for that code into the
    ''' count column of its code's row. Example: two lines with code A1, which maps to codes C5 and
    ''' C7, leave C5 and C7 each at 2. A null sheet ends the call before anything is read.
    ''' </summary>
    Private Sub AddBRIRERASummaryCUTable(sJFL As String, sheet As Worksheet, sCULookup As String)

        If sheet Is Nothing Then Return

        Dim sLines As String() = IO.File.ReadAllLines(sJFL)

        For Each sline As String In sLines
            Dim sACodeVal As String = pelritoUtils.ExtractJSONfield("Acode Value", sline)
            If sACodeVal = "" Then Continue For
            Dim newCUlist As List(Of String) = FindCUrequirements(sACodeVal, sCULookup)
            For Each sCUentry As String In newCUlist
                Dim sCUcode As String = pelritoUtils.getCSVField(3, sCUentry, vbTab)
                Dim sCUdesc As String = pelritoUtils.getCSVField(5, sCUentry, vbTab)
                Dim sCUperCur As String = pelritoUtils.getCSVField(2, sCUentry, vbTab)
                Dim sCUapplicable As String = pelritoUtils.getCSVField(4, sCUentry, vbTab)
                Dim iRow As Integer = FindCURow(sheet, sCUcode, sCUdesc)
                If iRow > -1 Then
                    ' The count is stored as cell text, so it is read back through ToInt and
                    ' written again as text.
                    Dim iQty As Integer = pelritoUtils.ToInt(sheet.Range(iRow, 3).Text)
                    Dim iNewQty As Integer = iQty + 1
                    sheet.Range(iRow, 3).Text = iNewQty.ToString
                End If
            Next
        Next

    End Sub
    ''' <summary>
    ''' Joins the values with commas and appends them as one line to the file; values are written as
    ''' they are, without quoting. At least one value is expected, since an empty list makes
    ''' Substring receive length -1.
    ''' </summary>
    Private Sub AppendCSVVersion(sCSVFile As String, sValues As List(Of String))
        Dim sLine As String = ""
        For Each sValue As String In sValues
            sLine = sLine & sValue & ","
        Next
        sLine = sLine.Substring(0, sLine.Length - 1) & Environment.NewLine
        IO.File.AppendAllText(sCSVFile, sLine)

    End Sub
    ''' <summary>
    ''' Adds a URL hyperlink whose address is the prefix plus the value, so "abc/" and "p1.jpg" give
    ''' "abc/p1.jpg". A value that already starts with "http", in any case, is used as the address
    ''' on its own.
    ''' </summary>
    Private Sub AddHyperLink(sheet As Worksheet, iRow As Integer, iCol As Integer, sHyperlinkPath As String, sValue As String)
        Dim lHyperLink As HyperLink = sheet.HyperLinks.Add(sheet.Range(iRow, iCol))
        lHyperLink.TextToDisplay = sValue
        lHyperLink.Type = HyperLinkType.Url
        lHyperLink.Address = sHyperlinkPath & sValue
        If sValue.ToUpper.StartsWith("HTTP") Then lHyperLink.Address = sValue
    End Sub
    ''' <summary>
    ''' Fills a workbook with one row per JFL line on the sheet named after the line's class. The
    ''' start file is the named template, or else the master template, as .xlsx. An .xls template of
    ''' the same name comes next, and failing both, a header workbook is generated from the JFL.
    ''' Each row written is also appended to a comma-separated copy with a .TMP extension. The
    ''' return value is 0.
    ''' </summary>
    Public Function ConvertJFLtoSimpleXLS(sJFL As String, sXLS As String, Optional sOptionalTemplateName As String = "") As Integer
        Dim sMasterTemplate As String = Path.ChangeExtension(pelritoUtils.GetFormFilePath("\templates\master"), ".xlsx")
        ' A named template replaces the master file name but stays in the master's folder.
        If Not sOptionalTemplateName = "" Then
            sMasterTemplate = Path.GetDirectoryName(sMasterTemplate) & "\" & sOptionalTemplateName & ".xlsx"
        End If
        If File.Exists(sMasterTemplate) Then
            pelritoUtils.CopyFile(sMasterTemplate, sXLS)
        Else
            If File.Exists(Path.ChangeExtension(sMasterTemplate, ".xls")) Then
                ' The output becomes .xls so the copied .xls template keeps a matching extension;
                ' it is loaded from that path and later saved under .XLSX.
                sXLS = Path.ChangeExtension(sXLS, ".xls")
                pelritoUtils.CopyFile(Path.ChangeExtension(sMasterTemplate, ".xls"), sXLS)
            Else
                CreateSimpleXLStemplateFromJFL(sJFL, sXLS)
            End If
        End If
        ' A file named like the output with "BASE" before the extension, such as "ReportBASE.xlsx"
        ' beside "Report.xlsx", overrides the template copy and supplies the starting data.
        Dim sBaseData As String = Path.GetDirectoryName(sXLS) & "\" & Path.GetFileNameWithoutExtension(sXLS) & "BASE" & Path.GetExtension(sXLS)
        If File.Exists(sBaseData) Then pelritoUtils.CopyFile(sBaseData, sXLS)
        Dim workbook As New Spire.Xls.Workbook
        workbook.LoadFromFile(sXLS)
        ' From here the output path has the .XLSX extension whatever the template was, and the
        ' .TMP copy is named after that path.
        sXLS = Path.ChangeExtension(sXLS, ".XLSX")
        ' The .TMP copy is only ever appended to, so any previous one is deleted first.
        pelritoUtils.DeleteFile(Path.ChangeExtension(sXLS, ".TMP"))
        Dim iNextPtLine As Integer = 0
        Dim myReader As New StreamReader(sJFL)
        Dim alclassSheetProgress As New List(Of clsSheetProgress)
        Dim iWakeup As Integer = 0
        Dim iProcessing As Integer = 0
        ' XLSHYPERLINKPATH is used as given; otherwise PHOTOONLINEURL is used with its outer
        ' slashes trimmed and one "/" added, so "photos//" becomes "photos/". An empty result
        ' turns photo hyperlinks off.
        Dim sHyperLinkPath As String = pelritoUtils.GetConfigSetting("XLSHYPERLINKPATH")
        If sHyperLinkPath = "" Then
            sHyperLinkPath = pelritoUtils.GetConfigSetting("PHOTOONLINEURL")
            If Not sHyperLinkPath = "" Then sHyperLinkPath = sHyperLinkPath.Trim("/") & "/"
        End If
        Dim sLLcentreLinkPattern As String = "https://www.google.com/maps/place/<LAT>,<LNG>"
        While True
            Dim JSONline As String = myReader.ReadLine
            If JSONline Is Nothing Then Exit While
            Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", JSONline)
            Dim sGEOM As String = pelritoUtils.ExtractJSONfield("_GEOM", JSONline)
            ' The cursor is looked up for every line, including lines without a class, which then
            ' look for a sheet named "".
            Dim mysheetPortion As clsSheetProgress = FindClassSheet(alclassSheetProgress, sClass, workbook)
            Dim newCSVline As New List(Of String)
            ' Lines whose class has no worksheet are left out of both the workbook and the .TMP
            ' copy.
            If mysheetPortion.iSheetNum > -1 Then
                Dim iCol As Integer = 1
                Dim wpsheet As Worksheet = workbook.Worksheets(mysheetPortion.iSheetNum)
                ' The column collection is used only to count iterations; each header is read from
                ' row 1 at the running column number.
                Dim sheetColumns As Spire.Xls.CellRange() = wpsheet.Columns
                For Each sheetColumn In sheetColumns
                    Dim sHeader As String = wpsheet.Range(1, iCol).Text
                    If sHeader Is Nothing Then sHeader = ""
                    ' Every column goes through the same conversion, so X, Y, Z and "Patrol Mo"
                    ' headers are computed rather than read from the line.
                    Dim sIncomingValue As String = ConvertSingleLineJSONtoSingleCell(JSONline, sHeader)
                    ' A header "multiphotos_N" takes the Nth comma-separated photo: for
                    ' "multiphotos_2" and "a.jpg,b.jpg" the cell gets "b.jpg".
                    If sHeader.StartsWith("multiphotos") Then
                        sIncomingValue = ConvertSingleLineJSONtoSingleCell(JSONline, "multiphotos")
                        Dim iPhotoNo As Integer = pelritoUtils.getCSVFieldI(1, sHeader, "_")
                        sIncomingValue = pelritoUtils.getCSVField(iPhotoNo - 1, sIncomingValue, ",")
                    End If
                    wpsheet.Range(mysheetPortion.iCurrentRow, iCol).Text = sIncomingValue
                    newCSVline.Add(sIncomingValue)

                    ' The ".jpg" suffix is removed only for the link test, after the cell text was
                    ' written. A lowercase ".jpg" in these two columns therefore gets no link,
                    ' while ".JPG" survives the case-sensitive Replace and still gets one.
                    If sHeader = "orig_img" Then sIncomingValue = sIncomingValue.Replace(".jpg", "")
                    If sHeader = "label_img" Then sIncomingValue = sIncomingValue.Replace(".jpg", "")
                    ' A photo link needs a configured prefix and a value ending in .jpg in any
                    ' case.
                    If (Not sHyperLinkPath = "") AndAlso (sIncomingValue.ToUpper.EndsWith(".JPG")) Then
                        AddHyperLink(wpsheet, mysheetPortion.iCurrentRow, iCol, sHyperLinkPath, sIncomingValue)
                    End If
                    ' An llcentre value in POINT form becomes a Google Maps link with the point's
                    ' Y as latitude and its X as longitude.
                    If (sHeader = "llcentre") And (Not sLLcentreLinkPattern = "") And (sIncomingValue.StartsWith("POINT")) Then
                        Dim bExcludeLink As Boolean = False
                        Dim dPT As New dPT3d(sIncomingValue)
                        ' A point whose Y, at six decimals, starts with "-8.33" and whose X starts
                        ' with "51.83" gets no link.
                        If (dPT.Y.ToString("0.000000").StartsWith("-8.33") And (dPT.X.ToString("0.000000").StartsWith("51.83"))) Then bExcludeLink = True
                        If (Not bExcludeLink) Then
                            Dim lHyperLink As HyperLink = wpsheet.HyperLinks.Add(wpsheet.Range(mysheetPortion.iCurrentRow, iCol))
                            lHyperLink.TextToDisplay = sIncomingValue
                            lHyperLink.Type = HyperLinkType.Url
                            Dim slink = sLLcentreLinkPattern
                            slink = slink.Replace("<LAT>", dPT.Y)
                            slink = slink.Replace("<LNG>", dPT.X)
                            lHyperLink.Address = slink
                        End If
                    End If
                    iCol = iCol + 1
                Next
                ' The row advances once per record, after all columns are written, so each record
                ' takes exactly one row.
                mysheetPortion.iCurrentRow += 1
                AppendCSVVersion(Path.ChangeExtension(sXLS, ".TMP"), newCSVline)
            End If
            ' Prints the running line count to the debug output about every thousand lines.
            If iWakeup > 1000 Then
                Debug.Print(iProcessing)
                iWakeup = 0
            End If
            iWakeup = iWakeup + 1
            iProcessing = iProcessing + 1
            Dim jj As Boolean = True
        End While
        myReader.Close()
        ' Column widths are fitted once, after all rows are in, so the widest value in each column
        ' sets the width.
        For Each wsheet As Worksheet In workbook.Worksheets
            Dim iCol As Integer = 1
            For Each column In wsheet.Columns
                wsheet.AutoFitColumn(iCol)
                iCol = iCol + 1
            Next
        Next

        ' Only an output path containing "LVU Summary" gets the CU tally, written to the second
        ' worksheet from "CU Lookup.txt" in the template folder.
        If sXLS.Contains("LVU Summary") Then
            Dim sCULookup As String = Path.GetDirectoryName(sMasterTemplate) & "\" & "CU Lookup.txt"
            AddBRIRERASummaryCUTable(sJFL, workbook.Worksheets(1), sCULookup)
        End If
        workbook.SaveToFile(sXLS, ExcelVersion.Version2013)

        Return 0
    End Function
    ''' <summary>
    ''' One template placeholder cell. Text such as "{Tree!Height!NUM}" loses its braces and splits
    ''' on "!" into class Tree, field Height and filter NUM. The row starts at the placeholder and
    ''' advances each time a record fills it, so one placeholder becomes a column that runs down the
    ''' sheet.
    ''' </summary>
    Public Class clsSpecialCell
        Public sClass As String
        Public sField As String
        Public sFilter As String
        Public iSheet As Integer
        Public iRow As Integer
        Public iCol As Integer
        Public Sub New(sNewClassField As String, iNewSheet As Integer, iNewRow As Integer, iNewCol As Integer)
            sNewClassField = sNewClassField.Replace("{", "").Replace("}", "")
            sClass = pelritoUtils.getCSVField(0, sNewClassField, "!")
            sField = pelritoUtils.getCSVField(1, sNewClassField, "!")
            sFilter = pelritoUtils.getCSVField(2, sNewClassField, "!")
            iSheet = iNewSheet
            iRow = iNewRow
            iCol = iNewCol
        End Sub
    End Class
    ''' <summary>
    ''' Records every cell whose text starts with "{" and ends with "}", scanning rows then columns.
    ''' The row test comes after each row is scanned, so rows 1 to 251 at most are searched. Each
    ''' placeholder keeps the sheet's Index, which InsertDataIntoSheet later uses to address the
    ''' sheet.
    ''' </summary>
    Private Sub FindSpecialCells(mySheet As Worksheet, specialCells As List(Of clsSpecialCell))
        Dim iRowCount As Integer = mySheet.Rows.Count
        For irow As Integer = 1 To iRowCount
            Debug.Print("Row:" & irow)
            Dim iColCount As Integer = mySheet.Columns.Count
            For iCol As Integer = 1 To iColCount
                Dim sCellValue As String = mySheet.Range(irow, iCol).Text
                If sCellValue Is Nothing Then Continue For
                If (sCellValue.StartsWith("{") And sCellValue.EndsWith("}")) Then
                    Debug.Print(sCellValue)
                    specialCells.Add(New clsSpecialCell(sCellValue, mySheet.Index, irow, iCol))
                End If
            Next
            If irow > 250 Then Exit For
        Next

    End Sub
    ''' <summary>
    ''' True for the three coordinate names only; the test is case-sensitive.
    ''' </summary>
    Private Function isGeomField(sField As String) As Boolean
        If sField = "X" Then Return True
        If sField = "Y" Then Return True
        If sField = "Z" Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Formats one coordinate of the parsed geometry to three decimals, returning the geometry text
    ''' unchanged for any other field name.
    ''' </summary>
    Private Function DescriptiveGeometryValue(sField As String, sGEOM As String) As String
        Dim dPT As New pelritoMaths.dPT3d(sGEOM)
        If sField = "X" Then Return dPT.X.ToString("0.000")
        If sField = "Y" Then Return dPT.Y.ToString("0.000")
        If sField = "Z" Then Return dPT.Z.ToString("0.000")
        Return sGEOM
    End Function
    ''' <summary>
    ''' Finds the first line of a fixed report file whose UserName matches, ignoring case, and
    ''' returns its GPXnum. A missing file or no match returns "".
    ''' </summary>
    Private Function getGPXUserName(sFindUSer As String) As String
        Dim sSourceFile As String = "C:\daldarixLOCAL\reportapp\Reports\GPX user report.JFL"
        sFindUSer = sFindUSer.ToLower
        If Not File.Exists(sSourceFile) Then Return ""
        Dim alLines As String() = System.IO.File.ReadAllLines(sSourceFile)
        For Each sline As String In alLines
            Dim sUSerName As String = pelritoUtils.ExtractJSONfield("UserName", sline).ToLower
            If sUSerName = sFindUSer Then
                Return pelritoUtils.ExtractJSONfield("GPXnum", sline)
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Places a resized copy of a JPEG at a cell and clears the cell's text. Size is "WxH", or a
    ''' width alone, with the height taken from the aspect ratio; the default is 362x333. Offset is
    ''' "HxV", defaulting to 50 across and 5 down. A missing path or file returns False; a picture
    ''' that cannot be loaded shows an error and processing continues.
    ''' </summary>
    Private Function InsertImageIntoCell(mySheet As Worksheet, iRow As Integer, iCol As Integer, sJPG As String, sImageSize As String, sImageOffset As String) As Boolean
        Dim bReduceItemImageSizeForXLS As Boolean = True ' Dependent on solution used to read back

        If sImageSize = "" Then sImageSize = "362x333"
        If sJPG = "" Then Return False
        If Not File.Exists(sJPG) Then Return False
        mySheet.Range(iRow, iCol).Text = ""
        Try
            Dim myBitmap As New Bitmap(Path.GetFullPath(sJPG))
            If sImageSize.Contains("x") = False Then
                ' Example: a 1000x500 image with size "400" has aspect 2, so the size becomes
                ' "400x200".
                Dim dAspect = myBitmap.Width / myBitmap.Height
                Dim dNewY = pelritoUtils.ToDouble(sImageSize) / dAspect
                sImageSize = sImageSize & "x" & dNewY.ToString("0")
            End If
            Dim ixSize As Integer = pelritoUtils.getCSVFieldI(0, sImageSize, "x")
            Dim iySize As Integer = pelritoUtils.getCSVFieldI(1, sImageSize, "x")
            Dim horizoffset As Integer = 50
            Dim vertoffset As Integer = 5
            Dim resizedImage = New Bitmap(myBitmap, New System.Drawing.Size(ixSize, iySize))
            Dim myPicture As Spire.Xls.ExcelPicture = mySheet.Pictures.Add(iRow, iCol, resizedImage)
            If Not sImageOffset = "" Then
                horizoffset = pelritoUtils.getCSVFieldI(0, sImageOffset, "x")
                vertoffset = pelritoUtils.getCSVFieldI(1, sImageOffset, "x")
            End If
            myPicture.LeftColumnOffset = horizoffset
            myPicture.TopRowOffset = vertoffset

        Catch ex As Exception
            pelritoUtils.ShowError("Invalid JPG - but continuing" & sJPG)
        End Try
    End Function
    ''' <summary>
    ''' Writes one JSON record into every placeholder of its class, comparing classes
    ''' case-insensitively, and moves each filled placeholder down a row. A record with no class but
    ''' a Name is treated as JobCard. It returns True when at least one placeholder took the record,
    ''' which the callers count as an inserted row.
    ''' </summary>
    Private Function InsertDataIntoSheet(ByVal myBook As Workbook, ByVal specialCells As List(Of clsSpecialCell), sJsonLine As String, sHyperlinkPath As String, sRemoteImageLibrary As String) As Boolean
        Dim bFound As Boolean = False
        Dim sLLcentreLinkPattern As String = "https://www.google.com/maps/place/<LAT>,<LNG>"
        Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sJsonLine)
        If sClass = "" And pelritoUtils.ExtractJSONfield("Name", sJsonLine) <> "" Then sClass = "JobCard"
        Dim sLocalImageLibrary As String = pelritoUtils.GetMyDaldarixDesktopImageLibraryFolder()
        For Each spCell In specialCells
            Dim sSpecialFiltering As String = ""
            Dim sExcelSheetName As String = myBook.Worksheets(spCell.iSheet).Name
            If spCell.sClass.ToLower <> sClass.ToLower Then Continue For
            Dim sDerivedValue As String = ""
            Dim bIsImage As Boolean = False
            Dim sField As String = spCell.sField
            ' A field spec "IMAGE:name:size:offset" reads the JSON field "name"; the size and
            ' offset parts are read later from the full spec.
            If sField.Contains("IMAGE:") Then
                sField = pelritoUtils.getCSVField(1, sField, ":")
                bIsImage = True
            End If
            ' A "+GPXUSER" suffix reads the field without it and later appends that user's GPX
            ' number, so "Bob" becomes "Bob 12" when the report lists 12 for bob.
            If sField.Contains("+GPXUSER") Then
                sField = sField.Replace("+GPXUSER", "")
                sSpecialFiltering = "GPXUSER"
            End If
            sDerivedValue = pelritoUtils.ExtractJSONfield(sField, sJsonLine)
            ' Coordinate fields missing from the record are computed from _GEOM.
            If (sDerivedValue = "") And (isGeomField(spCell.sField)) Then
                ' Extract X,Y,Z
                sDerivedValue = pelritoUtils.ExtractJSONfield("_GEOM", sJsonLine)
                sDerivedValue = DescriptiveGeometryValue(spCell.sField, sDerivedValue)
            End If
            ' A sheet named "Field=Value" accepts only records whose Field equals Value. A sheet
            ' named "Status=Open" skips other records, and its placeholders do not advance for
            ' them.
            If sExcelSheetName.Contains("=") Then
                Dim sJsonField As String = pelritoUtils.getCSVField(0, sExcelSheetName, "=")
                Dim sJsonTagValue As String = pelritoUtils.getCSVField(1, sExcelSheetName, "=")
                Dim sActualValue As String = pelritoUtils.ExtractJSONfield(sJsonField, sJsonLine)
                If sActualValue <> sJsonTagValue Then Continue For
            End If
            ' A FOIDLink placeholder always gets a portal link built from the record's _FOID,
            ' whatever the field holds.
            If spCell.sField = "FOIDLink" Then
                sDerivedValue = "https://portal.example/dev/mainpage.html?mapfoid=" & pelritoUtils.ExtractJSONfield("_FOID", sJsonLine)
            End If
            If sSpecialFiltering = "GPXUSER" Then
                sSpecialFiltering = getGPXUserName(sDerivedValue)
                If sSpecialFiltering <> "" Then sDerivedValue = sDerivedValue & " " & sSpecialFiltering
            End If

            Dim bFilterisNumber As Boolean = False
            ' A filter containing "NUM" writes the value as a cell Value rather than Text when
            ' PBIsNumeric accepts it, so the spreadsheet can treat it as a number.
            If spCell.sFilter.Contains("NUM") Then bFilterisNumber = True
            If bFilterisNumber And (PBIsNumeric(sDerivedValue)) Then
                myBook.Worksheets(spCell.iSheet).Range(spCell.iRow, spCell.iCol).Value = sDerivedValue
            Else
                ' "(CR)" markers become line feeds, and the row grows to 16 points per line if
                ' that is taller than now: "a(CR) b(CR)c" has two markers, three lines, and needs
                ' 48. A space after a marker is removed first.
                If sDerivedValue.Contains("(CR)") Then
                    Dim iCRCount As Integer = pelritoUtils.getCharCount(sDerivedValue, "(CR)") + 1
                    sDerivedValue = sDerivedValue.Replace("(CR) ", "(CR)")
                    sDerivedValue = sDerivedValue.Replace("(CR)", vbLf)
                    Dim iNewHeight As Integer = iCRCount * 16
                    If iNewHeight > myBook.Worksheets(spCell.iSheet).GetRowHeight(spCell.iRow) Then myBook.Worksheets(spCell.iSheet).SetRowHeight(spCell.iRow, iNewHeight)
                End If

                myBook.Worksheets(spCell.iSheet).Range(spCell.iRow, spCell.iCol).Text = sDerivedValue
                If Not sHyperlinkPath = "" Then
                    If sDerivedValue.ToUpper.EndsWith(".JPG") Then
                        Dim lHyperLink As HyperLink = myBook.Worksheets(spCell.iSheet).HyperLinks.Add(myBook.Worksheets(spCell.iSheet).Range(spCell.iRow, spCell.iCol))
                        lHyperLink.TextToDisplay = sDerivedValue
                        lHyperLink.Type = HyperLinkType.Url
                        lHyperLink.Address = sHyperlinkPath & sDerivedValue
                    End If
                End If
                ' An image needs a remote library, a value and an IMAGE: spec; a value without a
                ' dot gets ".jpg". A failed download leaves the text in the cell.
                If (Not sRemoteImageLibrary = "") And (Not sDerivedValue = "") And (bIsImage) Then
                    '     "IMAGE:noimage.jpg:200x200" x = hor offset, y vert offset
                    ' _OLDSTYLE=IMAGE:IMG-E4006907-N576392-PHOTO1.jpg:200x200:25x50. X,Y offset 
                    If Not sDerivedValue.Contains(".") Then sDerivedValue = sDerivedValue & ".jpg"
                    Dim sLocalJPG = CreateLocalImage(sRemoteImageLibrary, sDerivedValue, sLocalImageLibrary)
                    If Not sLocalJPG = "" Then
                        Dim sXLSsize As String = pelritoUtils.getCSVField(2, spCell.sField, ":")
                        Dim sXLSoffset As String = pelritoUtils.getCSVField(3, spCell.sField, ":")
                        InsertImageIntoCell(myBook.Worksheets(spCell.iSheet), spCell.iRow, spCell.iCol, sLocalJPG, sXLSsize, sXLSoffset)
                    End If
                End If
                ' A portal link written from FOIDLink is shown under fixed display text instead of
                ' the long address.
                If sDerivedValue.StartsWith("https") And sDerivedValue.Contains("mapfoid") Then
                    Dim lHyperLink As HyperLink = myBook.Worksheets(spCell.iSheet).HyperLinks.Add(myBook.Worksheets(spCell.iSheet).Range(spCell.iRow, spCell.iCol))
                    lHyperLink.TextToDisplay = "K-Portal"
                    lHyperLink.Type = HyperLinkType.Url
                    lHyperLink.Address = sDerivedValue
                End If
                ' Same llcentre map link rule as in the simple export, including the excluded
                ' point.
                If (spCell.sField = "llcentre") And (Not sLLcentreLinkPattern = "") And (sDerivedValue.StartsWith("POINT")) Then
                    Dim bExcludeLink As Boolean = False
                    Dim dPT As New dPT3d(sDerivedValue)
                    If (dPT.Y.ToString("0.000000").StartsWith("-8.33") And (dPT.X.ToString("0.000000").StartsWith("51.83"))) Then bExcludeLink = True
                    If (Not bExcludeLink) Then
                        Dim lHyperLink As HyperLink = myBook.Worksheets(spCell.iSheet).HyperLinks.Add(myBook.Worksheets(spCell.iSheet).Range(spCell.iRow, spCell.iCol))
                        lHyperLink.TextToDisplay = sDerivedValue
                        lHyperLink.Type = HyperLinkType.Url
                        Dim slink = sLLcentreLinkPattern
                        slink = slink.Replace("<LAT>", dPT.Y)
                        slink = slink.Replace("<LNG>", dPT.X)
                        lHyperLink.Address = slink
                    End If

                End If

            End If
            ' The row advances even when the value is empty, so placeholders of one class stay
            ' aligned record by record.
            spCell.iRow += 1
            bFound = True
        Next
        Return bFound
    End Function
    ''' <summary>
    ''' Adds a 300 by 100 cell comment. With an author, the text is "author:" plus a line feed and
    ''' the text, and the author characters are set bold black Tahoma through a rich text span from
    ''' index 0.
    ''' </summary>
    Private Function CreateComment(range As CellRange, text As String, Optional author As String = Nothing) As ExcelComment

        Dim cmt As ExcelComment = range.AddComment()
        cmt.Text = If(String.IsNullOrEmpty(author), text, author & ":" & vbLf & text)
        cmt.Width = 300
        cmt.Height = 100
        If (Not String.IsNullOrEmpty(author)) Then
            Dim fnt As ExcelFont = range.Worksheet.Workbook.CreateFont()
            fnt.FontName = "Tahoma"
            fnt.KnownColor = ExcelColors.Black
            fnt.IsBold = True
            cmt.RichText.SetFont(0, author.Length, fnt)
        End If
        Return cmt
    End Function

    ''' <summary>
    ''' Names a cell's fill colour as Red, Yellow, Green or Purple, or else returns Color.Name as it
    ''' stands. Each colour is tested both by its known name and by its hex ARGB name, since
    ''' Color.Name returns one or the other depending on how the colour was made. Pink counts as
    ''' "Red" because ColorBackgroundSquaure paints Red squares pink.
    ''' </summary>
    Private Function GetCellColorName(mysheet As Worksheet, xx As Integer, yy As Integer) As String
        Dim iColor As Drawing.Color = mysheet.Range(xx, yy).Style.Color
        If iColor.Name = Color.Pink.Name Then Return "Red"
        If iColor.Name = "ffffc0cb" Then Return "Red"
        If iColor.Name = Color.Yellow.Name Then Return "Yellow"
        If iColor.Name = "ffffff00" Then Return "Yellow"
        If iColor.Name = Color.LightGreen.Name Then Return "Green"
        If iColor.Name = "ff90ee90" Then Return "Green"
        If iColor.Name = Color.Purple.Name Then Return "Purple"
        If iColor.Name = "ff800080" Then Return "Purple"
        Return iColor.Name
    End Function
    ''' <summary>
    ''' Colours a square of TileSize by TileSize cells on every sheet named "layout", ignoring case,
    ''' starting at GridRow and GridCol, then adds a comment holding the notes and QA issues. The
    ''' result is True when such a sheet exists.
    ''' </summary>
    Private Function ColorBackgroundSquaure(ByVal myBook As Workbook, sJsonLine As String, sHyperlinkPath As String) As Boolean
        Dim bFound As Boolean = False
        Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sJsonLine)
        ' GridRow is converted straight to Integer, so a record without a whole-number GridRow
        ' raises here.
        Dim iGridRow As Integer = pelritoUtils.ExtractJSONfield("GridRow", sJsonLine)
        Dim sGridCol As String = pelritoUtils.ExtractJSONfield("GridCol", sJsonLine)
        Dim sGridColor As String = pelritoUtils.ExtractJSONfield("GridColor", sJsonLine)
        Dim sTileSize As String = pelritoUtils.ExtractJSONfield("TileSize", sJsonLine)
        Dim sIssue As String = pelritoUtils.ExtractJSONfield("QA", sJsonLine)
        Dim sNotes As String = pelritoUtils.ExtractJSONfield("Notes", sJsonLine)
        Dim sInTol As String = pelritoUtils.ExtractJSONfield("InTol", sJsonLine)
        Dim iTileSize As Integer = pelritoUtils.ToInt(sTileSize)
        ' A missing or zero TileSize is treated as 1, one cell.
        If iTileSize = 0 Then iTileSize = 1
        ' GridColor "Green" paints light green, "Yellow" yellow and "Red" pink; any other value
        ' paints standard green.
        Dim iQAcolor As Drawing.Color = Drawing.Color.Green
        If sGridColor = "Green" Then iQAcolor = Drawing.Color.LightGreen
        If sGridColor = "Yellow" Then iQAcolor = Drawing.Color.Yellow
        If sGridColor = "Red" Then iQAcolor = Drawing.Color.Pink

        For xx As Integer = 0 To myBook.Worksheets.Count - 1
            Dim mySheet As Worksheet = myBook.Worksheets(xx)
            Dim sName As String = mySheet.Name
            Dim iCol As Integer
            If sName.ToLower = "layout" Then
                bFound = True
                iCol = pelritoUtils.ToInt(sGridCol)
                Dim iRow As Integer = iGridRow
                For y As Integer = iRow To iRow + iTileSize - 1
                    For X As Integer = iCol To iCol + iTileSize - 1
                        Dim bColorCell As Boolean = True
                        Dim colorName As String = GetCellColorName(mySheet, y, X)
                        ' Cells already Red, Green or Purple keep their colour when the new colour
                        ' is Yellow or the same colour; any other clash turns them Purple.
                        ' Example: a light green cell receiving Red becomes Purple. Yellow and
                        ' uncoloured cells are always overwritten.
                        If (colorName = "Red") Or (colorName = "Green") Or (colorName = "Purple") Then bColorCell = False
                        If (sGridColor = "Red") Then sGridColor = sGridColor

                        If bColorCell Then
                            mySheet.Range(y, X).Style.Color = iQAcolor
                        Else
                            If sGridColor = "Yellow" Then
                            Else
                                If sGridColor = colorName Then Continue For
                                mySheet.Range(y, X).Style.Color = Drawing.Color.Purple
                            End If
                        End If

                    Next
                Next
                ' And add remarks
                Dim sComment As String = sNotes & vbLf & sIssue.Replace(",", vbLf)
                Dim sAuthor As String = "Grid Square " & sInTol
                ' "\" is whole-number division. Tile 1 puts the comment on the start cell, tile 3
                ' puts it 1 cell in and tile 5 2 cells in, the centre of the tile.
                Dim xComment As Integer = iRow + (iTileSize \ 2)
                Dim yComment As Integer = iCol + (iTileSize \ 2)
                CreateComment(mySheet.Range(xComment, yComment), sComment, sAuthor)
            End If
        Next
        Return bFound
    End Function
    ''' <summary>
    ''' For a particular COMPANY value, or BSTREE "True", orders lines by TreeNum: each line gets a
    ''' six-digit key in front, so TreeNum 12 gives "000012" followed by the line, and the list is
    ''' sorted as strings. The key stays at the front of each returned line. Lines without a TreeNum
    ''' get "000000" and come first.
    ''' </summary>
    Private Sub CustomerSpecificSort(sLines As List(Of String))
        Dim sCompany As String = pelritoUtils.GetConfigSetting("COMPANY")
        Dim sBStree As String = pelritoUtils.GetConfigSetting("BSTREE")
        Dim alNewLines As New List(Of String)
        If (sCompany = "EDP") Or (sBStree = "True") Then
            For Each sLine As String In sLines
                Dim sTreeNum As String = pelritoUtils.ExtractJSONfield("TreeNum", sLine)
                Dim iTreeNum As Integer = pelritoUtils.ToInt(sTreeNum)
                Dim sTreeNumKey As String = iTreeNum.ToString("000000") & sLine
                alNewLines.Add(sTreeNumKey)
            Next
            alNewLines.Sort()
            sLines.Clear()
            sLines.AddRange(alNewLines)
        End If
    End Sub
    ''' <summary>
    ''' Under the same settings as CustomerSpecificSort, rewrites tree records into a fixed layout.
    ''' Only records whose class is non-empty and has no "-", and whose Prefix is set and is not
    ''' "DUP", change; every other line is returned unchanged. The record's class becomes RAW_DATA,
    ''' and the other changes follow.
    ''' </summary>
    Private Function CustomerSpecific(sJSONLine As String) As String
        Dim sReplacementJSON As String = sJSONLine
        Dim sCompany As String = pelritoUtils.GetConfigSetting("COMPANY")
        Dim sBStree As String = pelritoUtils.GetConfigSetting("BSTREE")
        If (sCompany = "EDP") Or (sBStree = "True") Then
            Dim bExportData As Boolean = False
            Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sJSONLine)
            If (Not sClass = "") And (Not sClass.Contains("-")) Then bExportData = True
            If pelritoUtils.ExtractJSONfield("Prefix", sJSONLine) = "DUP" Then bExportData = False
            If pelritoUtils.ExtractJSONfield("Prefix", sJSONLine) = "" Then bExportData = False
            If bExportData Then
                sReplacementJSON = pelritoUtils.ReplaceJSONfield("_CLASS", "RAW_DATA", sReplacementJSON)
                ' Quoted "NA" values become empty strings, then every "+" in the whole text
                ' becomes ",", values included.
                sReplacementJSON = sReplacementJSON.Replace("""NA""", """""")

                sReplacementJSON = sReplacementJSON.Replace("+", ",")
                ' These replaces act on the whole text, so every occurrence of each "Av" name
                ' loses the prefix, field names and values alike.
                sReplacementJSON = sReplacementJSON.Replace("AvRootRadius", "RootRadius")
                sReplacementJSON = sReplacementJSON.Replace("AvCrownSprd", "CrownSprd")
                sReplacementJSON = sReplacementJSON.Replace("AvEvenSprd", "EvenSprd")
                sReplacementJSON = sReplacementJSON.Replace("AvNorthSprd", "NorthSprd")
                sReplacementJSON = sReplacementJSON.Replace("AvEastSprd", "EastSprd")
                sReplacementJSON = sReplacementJSON.Replace("AvSouthSprd", "SouthSprd")
                sReplacementJSON = sReplacementJSON.Replace("AvWestSprd", "WestSprd")
                ' isVet is 1 for a Veteran life stage and 0 otherwise.
                If pelritoUtils.ExtractJSONfield("Life stage", sJSONLine) = "Veteran" Then
                    sReplacementJSON = pelritoUtils.ReplaceJSONfield("isVet", "1", sReplacementJSON)
                Else
                    sReplacementJSON = pelritoUtils.ReplaceJSONfield("isVet", "0", sReplacementJSON)
                End If
                Dim sRetentionCategory As String = pelritoUtils.ExtractJSONfield("Retention Category", sJSONLine)
                ' A Retention Category longer than six characters supplies RetentionCat from its
                ' first character and ULE from the three characters at indexes 3 to 5. Example: "A
                ' - 40+ years" gives "A" and "40+". Shorter values set neither field.
                If sRetentionCategory.Length > 6 Then
                    sRetentionCategory = sRetentionCategory.Replace(",", "+")
                    sReplacementJSON = pelritoUtils.ReplaceJSONfield("RetentionCat", sRetentionCategory.Substring(0, 1), sReplacementJSON)
                    sReplacementJSON = pelritoUtils.ReplaceJSONfield("ULE", sRetentionCategory.Substring(3, 3), sReplacementJSON)
                End If
                Dim sRetentionClass As String = pelritoUtils.ExtractJSONfield("RetentionClass", sJSONLine)
                ' Class words become digits and "+" becomes ",", so "Arboricultural+Landscape"
                ' becomes "1,2".
                sRetentionClass = sRetentionClass.Replace("Arboricultural", "1").Replace("Landscape", "2").Replace("Conservation", "3").Replace("+", ",")
                sReplacementJSON = pelritoUtils.ReplaceJSONfield("RetentionClassShort", sRetentionClass, sReplacementJSON)

                ' Structural, fungi and pest comments are joined with commas, dropping "NA" parts.
                ' The commas then become "(CR)", so "Crack,Lean" with pest "Aphid" becomes
                ' "Crack(CR)Lean(CR)Aphid", which InsertDataIntoSheet splits into lines.
                Dim sStructComments As String = pelritoUtils.ExtractJSONfield("StructuralComments", sJSONLine).Trim(",")
                Dim sFungiComments As String = pelritoUtils.ExtractJSONfield("FungiComments", sJSONLine).Trim(",")
                Dim sPestComments As String = pelritoUtils.ExtractJSONfield("PestComments", sJSONLine).Trim(",")
                If sFungiComments = "NA" Then sFungiComments = ""
                If sPestComments = "NA" Then sPestComments = ""
                Dim sAllComments As String = sStructComments
                If sFungiComments <> "" Then sAllComments = sAllComments & "," & sFungiComments
                If sPestComments <> "" Then sAllComments = sAllComments & "," & sPestComments
                sAllComments = sAllComments.Trim(",")
                sAllComments = sAllComments.Trim(",", ",")
                sAllComments = sAllComments.Replace(",", "(CR)")
                sReplacementJSON = pelritoUtils.ReplaceJSONfield("Notes", sAllComments, sReplacementJSON)

                ' An "Even" crown spread copies EvenSprd into the four directions; a non-empty
                ' Width below then overrides all four, because it runs later.
                If pelritoUtils.ExtractJSONfield("CrownSprd", sReplacementJSON) = "Even" Then
                    Dim sEvenSprd As String = pelritoUtils.ExtractJSONfield("EvenSprd", sReplacementJSON)
                    sReplacementJSON = pelritoUtils.ReplaceJSONfield("NorthSprd", sEvenSprd, sReplacementJSON)
                    sReplacementJSON = pelritoUtils.ReplaceJSONfield("EastSprd", sEvenSprd, sReplacementJSON)
                    sReplacementJSON = pelritoUtils.ReplaceJSONfield("SouthSprd", sEvenSprd, sReplacementJSON)
                    sReplacementJSON = pelritoUtils.ReplaceJSONfield("WestSprd", sEvenSprd, sReplacementJSON)
                End If
                If pelritoUtils.ExtractJSONfield("Width", sReplacementJSON) <> "" Then
                    Dim sWidth As String = pelritoUtils.ExtractJSONfield("Width", sReplacementJSON)
                    sReplacementJSON = pelritoUtils.ReplaceJSONfield("NorthSprd", sWidth, sReplacementJSON)
                    sReplacementJSON = pelritoUtils.ReplaceJSONfield("EastSprd", sWidth, sReplacementJSON)
                    sReplacementJSON = pelritoUtils.ReplaceJSONfield("SouthSprd", sWidth, sReplacementJSON)
                    sReplacementJSON = pelritoUtils.ReplaceJSONfield("WestSprd", sWidth, sReplacementJSON)
                End If
                ' An empty TreeSpecies is rebuilt from the broadleaved, conifer and unusual lists
                ' joined with "+".
                If pelritoUtils.ExtractJSONfield("TreeSpecies", sReplacementJSON) = "" Then
                    Dim sBroadleaved As String = pelritoUtils.ExtractJSONfield("TreeSpeciesBroad", sReplacementJSON)
                    Dim sConifer As String = pelritoUtils.ExtractJSONfield("TreeSpeciesConifer", sReplacementJSON)
                    Dim sunusual As String = pelritoUtils.ExtractJSONfield("TreeSpeciesUnusual", sReplacementJSON)
                    Dim sAllSpecies As String = ""
                    If sBroadleaved <> "" Then sAllSpecies = sAllSpecies & sBroadleaved.Trim("+") & "+"
                    If sConifer <> "" Then sAllSpecies = sAllSpecies & sConifer.Trim("+") & "+"
                    If sunusual <> "" Then sAllSpecies = sAllSpecies & sunusual.Trim("+") & "+"
                    sAllSpecies = sAllSpecies.Trim("+")
                    sReplacementJSON = pelritoUtils.ReplaceJSONfield("TreeSpecies", sAllSpecies, sReplacementJSON)
                End If
                Dim sNewTreeSpecies As String = pelritoUtils.ExtractJSONfield("TreeSpecies", sReplacementJSON)
                ' Species lists become "(CR)"-separated lines: "Oak,Ash+Pine" becomes
                ' "Oak(CR)Ash(CR)Pine".
                If (sNewTreeSpecies.Contains(",")) Or (sNewTreeSpecies.Contains("+")) Then
                    sNewTreeSpecies = sNewTreeSpecies.Replace("+", "(CR)")
                    sNewTreeSpecies = sNewTreeSpecies.Replace(",", "(CR)")
                    sReplacementJSON = pelritoUtils.ReplaceJSONfield("TreeSpecies", sNewTreeSpecies, sReplacementJSON)
                End If
            End If
        End If
        Return sReplacementJSON

    End Function
    ''' <summary>
    ''' Reparses the formula of each cell that has one; the per-cell catch lets one bad formula fail
    ''' without stopping the rest.
    ''' </summary>
    Private Sub RefreshAllWorkSheet(mySheet As Worksheet)
        Dim cells As CellRange() = mySheet.Cells
        For Each cell As CellRange In cells
            Try
                If cell.HasFormula = True Then cell.ReparseFormulaString()
            Catch
            End Try
        Next
    End Sub

    Private Sub RefreshAllFormula(ByVal myBook As Workbook)

        For Each mySheet As Worksheet In myBook.Worksheets
            RefreshAllWorkSheet(mySheet)
        Next
    End Sub
    ''' <summary>
    ''' Fills a template through its placeholders, one record per JFL line, and saves in 2010
    ''' format. It returns -1 when the template is missing or an existing output cannot be deleted,
    ''' and otherwise the number of records accepted. The template is copied to "Temp" plus its
    ''' extension in the output folder, and that copy is deleted after saving.
    ''' </summary>
    Public Function ConvertJFLtoPagedXLSTemplate(sJFL As String, sXLS As String, sTemplate As String) As Integer
        If Not File.Exists(sTemplate) Then Return -1
        Dim iNumInsertedRows As Integer = 0
        pelritoUtils.DeleteFile(sXLS)
        If File.Exists(sXLS) Then Return -1
        Dim sTemplateXLS As String = Path.GetDirectoryName(sXLS) & "\Temp" & Path.GetExtension(sTemplate)
        pelritoUtils.CopyFile(sTemplate, sTemplateXLS)
        Dim workbook As New Spire.Xls.Workbook
        workbook.LoadFromFile(sTemplateXLS)
        Dim iNextPtLine As Integer = 0
        Dim alLines As List(Of String) = System.IO.File.ReadAllLines(sJFL).ToList()
        ' Sorting happens before placeholders are filled, so record order down each placeholder
        ' column follows the tree number where that sort applies.
        CustomerSpecificSort(alLines)
        ' need to process singleLine by line
        Dim alSpecialCells As New List(Of clsSpecialCell)
        Dim sHyperLinkPath As String = pelritoUtils.GetConfigSetting("XLSHYPERLINKPATH")
        Dim sRemoteImageLibrary As String = pelritoUtils.GetConfigSetting("PHOTOONLINEURL")
        ' Placeholders of all sheets are collected before any record is written, so filled values
        ' are never taken for new placeholders.
        For Each mySheet As Worksheet In workbook.Worksheets
            FindSpecialCells(mySheet, alSpecialCells)
        Next
        For Each sline As String In alLines
            sline = CustomerSpecific(sline)
            Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sline)
            Dim sGEOM As String = pelritoUtils.ExtractJSONfield("_GEOM", sline)
            If sClass = "" And pelritoUtils.ExtractJSONfield("Name", sline) <> "" Then sClass = "JobCard"
            ' GridSummary records colour the layout sheet, while other classed records go to the
            ' placeholders; lines with no class and no Name are ignored.
            If sClass = "GridSummary" Then
                If ColorBackgroundSquaure(workbook, sline, sHyperLinkPath) Then iNumInsertedRows = iNumInsertedRows + 1
            ElseIf Not sClass = "" Then
                If InsertDataIntoSheet(workbook, alSpecialCells, sline, sHyperLinkPath, sRemoteImageLibrary) Then iNumInsertedRows = iNumInsertedRows + 1
            End If
        Next
        RefreshAllFormula(workbook)
        ' After the per-cell refresh, the whole used range of the first sheet is reparsed as one
        ' range.
        workbook.Worksheets(0).Range(1, 1, workbook.Worksheets(0).Rows.Count, workbook.Worksheets(0).Columns.Count).ReparseFormulaString()
        workbook.SaveToFile(sXLS, FileFormat.Version2010)
        pelritoUtils.DeleteFile(sTemplateXLS)
        Return iNumInsertedRows
    End Function

    ''' <summary>
    ''' Returns a local copy of a library image, or "" when none can be had. Only the first
    ''' comma-separated name is used, and a name without a dot gets ".JPG" locally, while the remote
    ''' request uses the bare name. A cached file over 100 bytes is reused, and a smaller one is
    ''' deleted and fetched again.
    ''' </summary>
    Private Function CreateLocalImage(sRemoteImageLibrary As String, sNewValue As String, sLocalImageLibrary As String) As String
        sNewValue = pelritoUtils.getCSVField(0, sNewValue, ",")
        Dim sLocalJPGname As String = sLocalImageLibrary & "\" & sNewValue
        If Not sLocalJPGname.Contains(".") Then sLocalJPGname = sLocalJPGname & ".JPG"
        ' A name that resolves outside the library, such as "..\other\a.jpg", is refused before
        ' any file is touched.
        If Not IsPathInsideFolder(sLocalImageLibrary, sLocalJPGname) Then Return ""
        If File.Exists(sLocalJPGname) Then
            If pelritoUtils.GetFileLength(sLocalJPGname) > 100 Then
                Return sLocalJPGname
            Else
                pelritoUtils.DeleteFile(sLocalJPGname)
            End If
        End If

        Dim reqIMG As String = sRemoteImageLibrary & "/" & sNewValue
        pelritoUtils.logtofile("Requesting Image for XLS:" & reqIMG & " save " & sLocalJPGname)
        ' ServicePointManager settings apply to the whole process, so later web requests here also
        ' use TLS 1.2 only.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Dim myWebclient As New WebClient
        Try
            myWebclient.DownloadFile(reqIMG, sLocalJPGname)
        Catch ex As Exception
            pelritoUtils.logtofile("REQ FAILED " & ex.Message)
            ' A failed download is logged and any partial file removed.
            pelritoUtils.DeleteFile(sLocalJPGname)
        End Try
        ' A downloaded file under 5000 bytes is deleted, so the call returns "".
        If pelritoUtils.GetFileLength(sLocalJPGname) < 5000 Then pelritoUtils.DeleteFile(sLocalJPGname)
        If Not File.Exists(sLocalJPGname) Then Return ""
        Return sLocalJPGname
    End Function
    ''' <summary>
    ''' Tests whether a path lies inside a folder after both pass through Path.GetFullPath, so ".."
    ''' segments are resolved first. The base gets a trailing separator, so "Images2\a.jpg" does not
    ''' count as inside "Images". The comparison ignores case, and a path GetFullPath rejects
    ''' returns False.
    ''' </summary>
    Private Function IsPathInsideFolder(sFolder As String, sFilePath As String) As Boolean
        Try
            Dim sBase As String = Path.GetFullPath(sFolder & "\")
            If Not sBase.EndsWith(Path.DirectorySeparatorChar.ToString) Then sBase = sBase & Path.DirectorySeparatorChar
            Dim sFull As String = Path.GetFullPath(sFilePath)
            Return sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The bytes are read first, so the file is not held open by the image and can be overwritten
    ''' afterwards. The memory stream stays open, as the image reads from it while it lives.
    ''' </summary>
    Public Shared Function LoadImageFromFileNoLocking(path As String) As Image
        Dim bytes As Byte() = File.ReadAllBytes(path)
        Dim ms = New MemoryStream(bytes)
        Return Image.FromStream(ms)
    End Function
    ''' <summary>
    ''' Draws a 2-pixel red circle centred on the given pixel and saves the image over the same
    ''' file. The radius is iCenX / 15 rounded to an Integer: a centre X of 320 gives 21, a circle
    ''' 42 pixels wide. The non-locking load is what lets Save overwrite the file it came from.
    ''' </summary>
    Private Sub ApplyHilightCirlce(sLocalJPG As String, iCenX As Integer, iCenY As Integer)
        Dim asBitMap As Bitmap = LoadImageFromFileNoLocking(sLocalJPG)
        Dim g As Graphics = Graphics.FromImage(asBitMap)
        Dim iRadius As Integer = iCenX / 15
        g.DrawEllipse(New Pen(Color.Red, 2), New Rectangle(iCenX - iRadius, iCenY - iRadius, iRadius * 2, iRadius * 2))
        g.Dispose()
        asBitMap.Save(Path.GetFullPath(sLocalJPG))
    End Sub
    ''' <summary>
    ''' Fetches a WMS GetMap image centred on a point into "&lt;name&gt;.jpg" in the library and
    ''' marks the centre with a circle. An existing file is returned as it is, so a map is fetched
    ''' once per name. dExX is the map width in EPSG:27700 units, and a width over 500 selects the
    ''' second layer.
    ''' </summary>
    Private Function CreateLocalMap(sLocalImageLibrary As String, sTempJPGName As String, dPT As dPT3d, iWid As Integer, iHgt As Integer, dExX As Double)
        Dim sLocalJPGname As String = sLocalImageLibrary & "\" & sTempJPGName & ".jpg"
        If Not IsPathInsideFolder(sLocalImageLibrary, sLocalJPGname) Then Return ""
        If File.Exists(sLocalJPGname) Then Return sLocalJPGname
        Dim sMapref As String = "http://203.0.113.10:8080/geoserver/ows/wms?&version=1.1.0&request=GetMap&layers=mmtopo_bd&styles=&transparent=false&version=1.1.0&continuousWorld=true&tiled=true&srs=EPSG:27700&bbox={BBOX}&width={PIXWID}&height={PIXHGT}&format=image%2Fpng"
        If dExX > 500 Then sMapref = "http://203.0.113.10:8080/geoserver/ows/wms?&version=1.1.0&request=GetMap&layers=os_vml:vml_bd&styles=&transparent=false&version=1.1.0&continuousWorld=true&tiled=true&srs=EPSG:27700&bbox={BBOX}&width={PIXWID}&height={PIXHGT}&format=image%2Fpng"
        ' The setting XLSMAPSERVER (e.g. http://127.0.0.1:8080) names another GeoServer; the fixed address is the default.
        If pelritoUtils.GetConfigSetting("XLSMAPSERVER") <> "" Then sMapref = sMapref.Replace("http://203.0.113.10:8080", pelritoUtils.GetConfigSetting("XLSMAPSERVER"))
        Dim sRequest As String = sMapref
        sRequest = sRequest.Replace("{PIXWID}", iWid.ToString)
        sRequest = sRequest.Replace("{PIXHGT}", iHgt.ToString)
        ' The box is dExX wide and keeps the pixel aspect ratio. Example: 640x480 and 250 give
        ' half-sizes 125 and 93.75, so the box is X-125, Y-93.75 to X+125, Y+93.75.
        Dim dxdy As Double = dExX / 2
        Dim dydy As Double = (dxdy * iHgt) / iWid
        Dim sBounds As String = (dPT.X - dxdy).ToString("0.000") & "," & (dPT.Y - dydy).ToString("0.000") & "," & (dPT.X + dxdy).ToString("0.000") & "," & (dPT.Y + dydy).ToString("0.000")

        sRequest = sRequest.Replace("{BBOX}", sBounds)
        Debug.Print(sRequest)
        Dim myWebclient As New WebClient
        Try
            myWebclient.DownloadFile(sRequest, sLocalJPGname)
        Catch ex As Exception
            pelritoUtils.DeleteFile(sLocalJPGname)
        End Try
        ' A failed or empty download returns "", which makes the single-feature export stop with
        ' -1.
        If Not File.Exists(sLocalJPGname) Then Return ""
        ApplyHilightCirlce(sLocalJPGname, CInt(iWid / 2), CInt(iHgt / 2))

        Return sLocalJPGname
    End Function
    ''' <summary>
    ''' Maps assessment words, ignoring case, to fill colours. Numbers over 30 give red and numbers
    ''' above 0 up to 30 give bright green; zero, negatives and other text give white. Example:
    ''' "12.5" gives bright green and "45" gives red.
    ''' </summary>
    Private Function TrafficLightColor(sNewValue As String) As Drawing.Color
        Select Case sNewValue.ToLower
            Case "pass", "very good", "sufficient" : Return Drawing.Color.FromArgb(0, 255, 0)
            Case "good" : Return Drawing.Color.DarkGreen
            Case "average" : Return Drawing.Color.FromArgb(255, 191, 0)
            Case "poor" : Return Drawing.Color.DeepPink
            Case "very poor", "fail" : Return Drawing.Color.Red

            Case "insufficient" : Return Drawing.Color.Red

            Case "n/a" : Return Drawing.Color.FromArgb(255, 255, 255)
            Case "na" : Return Drawing.Color.FromArgb(255, 255, 255)
        End Select
        If pelritoUtils.ToDouble(sNewValue) > 0 Then
            Dim dVal As Double = pelritoUtils.ToDouble(sNewValue)
            If dVal > 30 Then Return Drawing.Color.Red
            If dVal > 0 Then Return Drawing.Color.FromArgb(0, 255, 0)
        End If
        Return Drawing.Color.White
    End Function
    ''' <summary>
    ''' Accepts a value as a number only if it is non-empty, has no comma or "+", and passes
    ''' IsNumeric once every "-" and "." is removed. Example: "-12.5" is tested as "125" and passes,
    ''' and so does "1.2.3".
    ''' </summary>
    Private Function PBIsNumeric(sValue As String) As Boolean
        If sValue = "" Then Return False
        If sValue.Contains(",") Then Return False
        If sValue.Contains("+") Then Return False
        sValue = sValue.Replace("-", "")
        sValue = sValue.Replace(".", "")
        If Not IsNumeric(sValue) Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Reads one vertex coordinate from a LINESTRING or POLYGON. The spec is read by position, such
    ''' as "CN(2)Y": the character at index 3 is the vertex number, one digit only, and index 5 is
    ''' the axis. Other geometries, vertex numbers past the end, and axes other than X or Y give "".
    ''' The spec must be at least six characters long.
    ''' </summary>
    Private Function GetSpecificChildNode(sGEOM As String, sNodeDef As String)
        Dim iNode As Integer = pelritoUtils.ToInt(sNodeDef.Substring(3, 1))
        Dim sXorY As String = sNodeDef.Substring(5, 1)
        If (Not sGEOM.StartsWith("LINESTRING")) And (Not sGEOM.StartsWith("POLYGON")) Then Return ""
        Dim alPoints As New List(Of pelritoMaths.dPT3d)
        pelritoMaths.WKTtoPTS(sGEOM, alPoints)
        If iNode >= alPoints.Count Then Return ""
        Dim mypt As pelritoMaths.dPT3d = alPoints(iNode)
        If sXorY = "X" Then Return mypt.X.ToString("0.000")
        If sXorY = "Y" Then Return mypt.Y.ToString("0.000")
        Return ""
    End Function
    Private Function GenRochAttachmentSummary(sJSON As String) As String
        Dim sPhotoSummary As String = ""

        Return sPhotoSummary
    End Function
    ''' <summary>
    ''' Drops the last hyphen part from values with exactly five hyphens: "A-B-C-D-E-F.jpg" becomes
    ''' "A-B-C-D-E". Other values are returned unchanged.
    ''' </summary>
    Private Function RemovePhotoEnd(s As String) As String
        Dim sNew As String = s
        If pelritoUtils.getCharCount(s, "-") = 5 Then
            sNew = pelritoUtils.getCSVField(0, s, "-") & "-"
            sNew = sNew & pelritoUtils.getCSVField(1, s, "-") & "-"
            sNew = sNew & pelritoUtils.getCSVField(2, s, "-") & "-"
            sNew = sNew & pelritoUtils.getCSVField(3, s, "-") & "-"
            sNew = sNew & pelritoUtils.getCSVField(4, s, "-")
        End If
        Return sNew
    End Function
    ''' <summary>
    ''' Rounds a numeric string to a set number of decimals: "12.345" with 1 gives "12.3".
    ''' </summary>
    Private Function fixdp(s As String, iDP As Integer) As String
        Dim dval As Double = pelritoUtils.ToDouble(s)
        Dim sForm As String = "0." & New String("0"c, iDP)
        Return dval.ToString(sForm)
    End Function
    ''' <summary>
    ''' Fills a one-record template by replacing each "{...}" cell on every sheet with values read
    ''' from the whole JFL text. With several records in the file, the first occurrence of each
    ''' field is the one found. It returns -1 for a missing template, an output that cannot be
    ''' deleted, a missing required photo or a failed map. A completed run returns 0 after saving in
    ''' 2010 format.
    ''' </summary>
    Public Function ConvertSingleFeatureJFLtoTemplatedXLS(sJFL As String, sJOBCardJSON As String, sXLS As String, sTemplate As String) As Integer
        If Not File.Exists(sTemplate) Then Return -1
        Dim iNumInsertedRows As Integer = 0
        pelritoUtils.DeleteFile(sXLS)
        If File.Exists(sXLS) Then Return -1
        IO.Directory.CreateDirectory(Path.GetDirectoryName(sXLS))
        Dim sTemplateXLS As String = Path.GetDirectoryName(sXLS) & "\Temp" & Path.GetExtension(sTemplate)
        pelritoUtils.CopyFile(sTemplate, sTemplateXLS)
        Dim sJFLcontents As String = IO.File.ReadAllText(sJFL)
        Dim workbook As New Spire.Xls.Workbook
        workbook.LoadFromFile(sTemplateXLS)
        Dim sCompany As String = pelritoUtils.GetConfigSetting("COMPANY")
        Dim sLocalImageLibrary As String = pelritoUtils.GetMyDaldarixDesktopImageLibraryFolder()
        Dim sRemoteImageLibrary As String = pelritoUtils.GetConfigSetting("PHOTOONLINEURL")
        ' A master company name in the JFL switches the company, the local and remote image
        ' libraries, and the email recipient setting to that company's.
        Dim sMasterCompanyName As String = pelritoUtils.ExtractMasterCompanyName(sJFL)
        Dim sEMAIL As String = ""
        If sMasterCompanyName <> "" Then
            sCompany = sMasterCompanyName
            sLocalImageLibrary = pelritoUtils.GetMyMasterConsoleRootFolder(sCompany) & "\DesktopData\ImageLibrary"
            sRemoteImageLibrary = "https://store.example/kstore/" & sCompany
            sEMAIL = pelritoUtils.GetConfigSettingMasterConsole(sCompany, "EMAILXLS")
        End If
        Dim cellCount As Integer = 0
        ' Carries the colour of the most recent traffic-light cell to later cells whose font marks
        ' them as followers; it starts white.
        Dim lastColor As New System.Drawing.Color
        lastColor = Drawing.Color.White
        For Each mySheet As Worksheet In workbook.Worksheets
            Dim iRowCount As Integer = mySheet.Rows.Count
            For irow As Integer = 1 To iRowCount
                Dim iColCount As Integer = mySheet.Columns.Count
                For iCol As Integer = 1 To iColCount
                    Dim bImageLink As Boolean = False
                    Dim sCellFullValue As String = mySheet.Range(irow, iCol).Text
                    Dim sCellVal As String = sCellFullValue
                    If sCellVal Is Nothing Then Continue For
                    ' Text before the first "{" is kept as a prefix, and text after the last "}"
                    ' is dropped. Example: "Height: {H}m" shows "Height: " followed by H's value.
                    Dim lBrace As Integer = sCellVal.IndexOf("{")
                    Dim iRBrace As Integer = sCellVal.LastIndexOf("}")
                    If lBrace >= 0 And iRBrace > lBrace Then
                        Dim ssep As String = " "
                        lBrace = lBrace + 1
                        iRBrace = iRBrace - 1
                        sCellVal = sCellVal.Substring(lBrace, iRBrace - lBrace + 1)
                        If sCellVal.StartsWith("ATT1TYPE") Then sCellVal = sCellVal
                        If sCellVal.StartsWith("COLDESCHGT") Then sCellVal = sCellVal
                        ' A line feed between placeholders, as in "{A}\n{B}", becomes "A|LF|B"
                        ' after the "}{" replace below, so "LF" is read as its own field.
                        If sCellVal.Contains(vbLf) Then
                            sCellVal = sCellVal.Replace(vbLf, "{LF}")
                        End If
                        ' "{W}x{H}" joins its values with " x ": W 12 and H 30 give "12 x 30".
                        ' Fields are otherwise joined with a space.
                        If sCellVal.Contains("}x{") Then
                            sCellVal = sCellVal.Replace("}x{", "}{")
                            ssep = " x "
                        End If
                        sCellVal = sCellVal.Replace("}{", "|")
                        ' "-CODE" anywhere in the placeholder is removed, and any value holding
                        ' "|" is then cut to its first part.
                        If sCellVal.Contains("-CODE") Then
                            sCellVal = sCellVal.Replace("-CODE", "")
                            bImageLink = True
                        End If
                        Dim lfldList As String() = sCellVal.Split("|")
                        Dim sConstructedValue As String = ""
                        For Each sFld As String In lfldList
                            Dim bIsPercentage As Boolean = False
                            Dim sJSONfld As String = sFld
                            ' A field ending "%" is read without it and shown as a whole percent:
                            ' "37.6" becomes "38%". Empty values stay empty.
                            If sFld.EndsWith("%") Then
                                bIsPercentage = True
                                sJSONfld = sJSONfld.Trim("%")
                            End If
                            Debug.Print(irow & "," & iCol & "=" & sFld)
                            ' In "IMAGE:name:size" or "LINK:name" the JSON field is the second
                            ' part; the full spec keeps the size and offset for later.
                            If sJSONfld.Contains(":") Then sJSONfld = pelritoUtils.getCSVField(1, sJSONfld, ":")
                            Dim sCellValue As String = pelritoUtils.ExtractJSONfield(sJSONfld, sJFLcontents)
                            ' "JOBCARD!Field" reads the field from the separate job card JSON
                            ' instead of the JFL.
                            If sJSONfld.StartsWith("JOBCARD!") Then
                                sJSONfld = pelritoUtils.getCSVField(1, sJSONfld, "!")
                                sCellValue = pelritoUtils.ExtractJSONfield(sJSONfld, sJOBCardJSON)
                            End If
                            sCellValue = sCellValue.Replace(";", ",")
                            If (sJSONfld = "RT2PASS") And (sCellValue = "") Then sCellValue = "N/A"
                            ' XYZ and XY are formatted from _GEOM through dPT3d; XY's comma gets a
                            ' space on each side.
                            If sJSONfld = "XYZ" Then
                                Dim apt As New pelritoMaths.dPT3d(pelritoUtils.ExtractJSONfield("_GEOM", sJFLcontents))
                                sCellValue = apt.asXYZ0dp
                            End If
                            If sJSONfld = "XY" Then
                                Dim apt As New pelritoMaths.dPT3d(pelritoUtils.ExtractJSONfield("_GEOM", sJFLcontents))
                                sCellValue = apt.asXY0dp.Replace(",", " , ")
                            End If

                            ' COLUMNID keeps only the part before its first hyphen, trimmed: "C12
                            ' - North" gives "C12".
                            If sJSONfld = "COLUMNID" Then
                                sCellValue = pelritoUtils.getCSVField(0, sCellValue, "-").Trim
                            End If
                            If sJSONfld = "ATTACHSUMMARY" Then
                                sCellValue = GenRochAttachmentSummary(sJFLcontents)
                            End If
                            ' LF inserts a line break and clears the separator for all later
                            ' fields of this cell.
                            If sJSONfld = "LF" Then
                                sCellValue = vbLf
                                ssep = ""
                            End If
                            If sJSONfld.StartsWith("CN(") Then
                                sCellValue = GetSpecificChildNode(pelritoUtils.ExtractJSONfield("_CHILDGEOM", sJFLcontents), sJSONfld)
                            End If
                            If sJSONfld = "UTSecLoss" Then
                                sCellValue = fixdp(sCellValue, 1)
                            End If
                            If sJSONfld = "UTSecLossSha" Then
                                sCellValue = fixdp(sCellValue, 1)
                            End If
                            ' For a particular COMPANY value, dates are reformatted through
                            ' StandardDate, ASSETID keeps its part before the first hyphen, and
                            ' photo names lose their last hyphen part and two fixed prefixes.
                            If sCompany = "STS" Then
                                If sJSONfld = "RETESTDATE" Then
                                    sCellValue = sCellValue.Replace("-", "/")
                                    If pelritoUtils.getCharCount(sCellValue, "/") = 2 Then sCellValue = pelritoUtils.StandardDate(pelritoUtils.ToDate(sCellValue), False)
                                End If
                                If sJSONfld = "INSDATE" Then
                                    If pelritoUtils.getCharCount(sCellValue, "/") = 2 Then sCellValue = pelritoUtils.StandardDate(pelritoUtils.ToDate(sCellValue), False)
                                End If
                                If sJSONfld = "ASSETID" Then
                                    If pelritoUtils.getCharCount(sCellValue, "-") > 0 Then sCellValue = pelritoUtils.getCSVField(0, sCellValue, "-")
                                End If
                                If sJSONfld.StartsWith("PHOTO") Then
                                    sCellValue = RemovePhotoEnd(sCellValue)
                                    sCellValue = sCellValue.Replace("NetworkRail-", "")
                                    sCellValue = sCellValue.Replace("UltraSound-", "")
                                End If
                            End If
                            If bImageLink And (sCellValue.Contains("|")) Then
                                sCellValue = pelritoUtils.getCSVField(0, sCellValue, "|")
                            End If
                            If bIsPercentage And (Not sCellValue = "") Then
                                sCellValue = pelritoUtils.ToDouble(sCellValue).ToString("0") & "%"
                            End If
                            ' PASS and FAIL are shown in title case; TrafficLightColor ignores
                            ' case, so colouring is unaffected.
                            If sCellValue = "PASS" Then sCellValue = "Pass"
                            If sCellValue = "FAIL" Then sCellValue = "Fail"


                            ' A photo that cannot be fetched aborts the export with -1. The
                            ' exceptions are JOBCARD photo specs and names without a dot, which
                            ' are allowed to be missing and leave the cell as it is.
                            If (sFld.StartsWith("IMAGE:")) And (Not sCellValue = "") Then
                                Dim bHasImage As Boolean = True
                                Dim sLocalJPG As String = CreateLocalImage(sRemoteImageLibrary, sCellValue, sLocalImageLibrary)
                                Dim sXLSsize As String = pelritoUtils.getCSVField(2, sFld, ":")
                                Dim sXLSoffset As String = pelritoUtils.getCSVField(3, sFld, ":")
                                If sXLSsize = "" Then sXLSsize = "362x333"
                                If sFld.Contains("JOBCARD") Then bHasImage = False
                                If Not sCellValue.Contains(".") Then bHasImage = False
                                If (sLocalJPG = "") And (bHasImage) Then
                                    pelritoUtils.ShowError("JPG Missing:" & sCellValue)
                                    Return -1
                                End If
                                If Not sLocalJPG = "" Then
                                    mySheet.Range(irow, iCol).Text = ""
                                    Try
                                        Dim myBitmap As New Bitmap(Path.GetFullPath(sLocalJPG))
                                        If sXLSsize.Contains("x") = False Then
                                            Dim dAspect = myBitmap.Width / myBitmap.Height
                                            Dim dNewY = pelritoUtils.ToDouble(sXLSsize) / dAspect
                                            sXLSsize = sXLSsize & "x" & dNewY.ToString("0")
                                        End If
                                        Dim ixSize As Integer = pelritoUtils.getCSVFieldI(0, sXLSsize, "x")
                                        Dim iySize As Integer = pelritoUtils.getCSVFieldI(1, sXLSsize, "x")
                                        Dim horizoffset As Integer = 50
                                        Dim vertoffset As Integer = 5
                                        Dim resizedImage = New Bitmap(myBitmap, New System.Drawing.Size(ixSize, iySize))
                                        ' Sizing and offsets follow the same rules as
                                        ' InsertImageIntoCell: a width alone keeps the aspect
                                        ' ratio, and the offsets default to 50 across and 5 down.
                                        Dim myPicture As Spire.Xls.ExcelPicture = mySheet.Pictures.Add(irow, iCol, resizedImage)
                                        If Not sXLSoffset = "" Then
                                            horizoffset = pelritoUtils.getCSVFieldI(0, sXLSoffset, "x")
                                            vertoffset = pelritoUtils.getCSVFieldI(1, sXLSoffset, "x")
                                        End If
                                        myPicture.LeftColumnOffset = horizoffset
                                        myPicture.TopRowOffset = vertoffset

                                    Catch ex As Exception
                                        pelritoUtils.ShowError("Invalid JPH - but continuing" & sLocalJPG)
                                    End Try
                                End If
                            ElseIf (sFld.StartsWith("LINK:") And (Not sCellValue = "")) Then
                                Dim hotlink As String = sRemoteImageLibrary & "/" & sCellValue
                                Dim lHyperLink As HyperLink = mySheet.HyperLinks.Add(mySheet.Range(irow, iCol))
                                lHyperLink.TextToDisplay = Path.GetFileNameWithoutExtension(hotlink)
                                lHyperLink.Type = HyperLinkType.Url
                                lHyperLink.Address = hotlink
                            ElseIf sFld.StartsWith("MAP:") Then
                                Dim llcentre As New dPT3d(pelritoUtils.ExtractJSONfield("_GEOM", sJFLcontents))
                                Dim fopid As String = pelritoUtils.ExtractJSONfield("_FOID", sJFLcontents)
                                Dim mapSize As String = pelritoUtils.getCSVField(1, sFld, ":")
                                If mapSize = "" Then mapSize = "640x480"
                                Dim mapRange As String = pelritoUtils.getCSVField(2, sFld, ":")
                                If mapRange = "" Then mapRange = "250"
                                Dim sTempJPGName As String = "MAP-" & fopid & "-" & mapRange
                                Dim sLocalJPG As String = CreateLocalMap(sLocalImageLibrary, sTempJPGName, llcentre,
                                         pelritoUtils.getCSVFieldI(0, mapSize, "x"), pelritoUtils.getCSVFieldI(1, mapSize, "x"), pelritoUtils.ToDouble(mapRange))
                                ' A missing map stops the export with -1 before saving, even if
                                ' earlier cells were already filled.
                                If sLocalJPG = "" Then Return -1
                                If Not sLocalJPG = "" Then
                                    mySheet.Range(irow, iCol).Text = ""

                                    Dim myBitmap As New Bitmap(Path.GetFullPath(sLocalJPG))
                                    Dim myPicture As Spire.Xls.ExcelPicture = mySheet.Pictures.Add(irow, iCol, myBitmap)
                                    myPicture.LeftColumnOffset = 10
                                    myPicture.TopRowOffset = 10
                                End If
                            Else
                                Dim bTidyNumerics As Boolean = True
                                bTidyNumerics = False
                                ' Only a particular COMPANY value writes numeric values as
                                ' numbers; all other values go in as text.
                                If pelritoUtils.GetConfigSetting("COMPANY") = "EDP" Then bTidyNumerics = True
                                If bTidyNumerics And (PBIsNumeric(sCellValue)) Then
                                    mySheet.Range(irow, iCol).Value = sCellValue
                                Else
                                    Dim bExportImages As Boolean = True
                                    ' Photo names are shortened for display: the value goes
                                    ' through getCSVRemainingFields with index 1 on "-", then a
                                    ' lowercase ".jpg" is removed.
                                    If (bExportImages) And (sCellValue.ToUpper.Contains(".JPG")) Then
                                        sCellValue = pelritoUtils.getCSVRemainingFields(1, sCellValue, "-")
                                        sCellValue = sCellValue.Replace(".jpg", "")
                                    End If
                                    sConstructedValue = sConstructedValue & sCellValue
                                    ' The cell is rewritten after every field with the prefix and
                                    ' the values so far, so the last write holds the full text
                                    ' without the separator added afterwards.
                                    If lBrace > 1 Then
                                        mySheet.Range(irow, iCol).Text = sCellFullValue.Substring(0, lBrace - 1) & sConstructedValue
                                    Else
                                        mySheet.Range(irow, iCol).Text = sConstructedValue
                                    End If
                                    ' Turns off the spreadsheet's error markers on this cell, such
                                    ' as numbers stored as text.
                                    mySheet.Range(irow, iCol).IgnoreErrorOptions = IgnoreErrorType.All
                                    ' A cell filled pure green (0, 255, 0) in the template is a
                                    ' traffic-light cell: its fill becomes TrafficLightColor of
                                    ' the value, and NA is shown as N/A.
                                    If mySheet.Range(irow, iCol).Style.Color = Drawing.Color.FromArgb(0, 255, 0) Then
                                        lastColor = TrafficLightColor(sConstructedValue)
                                        mySheet.Range(irow, iCol).Style.Color = lastColor
                                        If sConstructedValue.ToUpper = "NA" Then mySheet.Range(irow, iCol).Text = "N/A"
                                    End If
                                    ' A pure green font in the template copies the last
                                    ' traffic-light fill colour as the font colour.
                                    If mySheet.Range(irow, iCol).Style.Font.Color = Drawing.Color.FromArgb(0, 255, 0) Then
                                        mySheet.Range(irow, iCol).Style.Font.Color = lastColor
                                    End If
                                End If
                            End If
                            sConstructedValue = sConstructedValue & ssep
                        Next

                        cellCount = cellCount + 1

                    End If
                Next
            Next
        Next

        workbook.SaveToFile(sXLS, FileFormat.Version2010)
        pelritoUtils.DeleteFile(sTemplateXLS)
        If Not File.Exists(sXLS) Then
            pelritoUtils.ShowError("No Saved:" & sXLS)
        Else
            ' With a master company email set, a queue file named by the current tick count holds
            ' the recipient, a subject, a fixed message and the saved path, one per line.
            If Not sEMAIL = "" Then
                ' generate an email
                Dim sEmailQ As String = "C:\daldarix\MasterConsoleData\TransferQueue\emails"
                IO.Directory.CreateDirectory(sEmailQ)
                Dim sEmailFile As String = sEmailQ & "\" & DateTime.Now.Ticks.ToString & ".email"
                pelritoUtils.WriteCompleteFile(sEmailFile, sEMAIL & Environment.NewLine & "K-Portal Report" & Environment.NewLine &
                                           "You have been selected to receive the following attached report by a K-Mobile user" & Environment.NewLine & sXLS)
            End If
        End If
        Return iNumInsertedRows
    End Function
    ''' <summary>
    ''' Writes each worksheet of a workbook to "&lt;sheet&gt;.TXT" in the target folder, one
    ''' tab-separated line per used row. Cells with no Text fall back to Value. Line feeds inside
    ''' cells are written as the two characters "\n", so each row stays on one line, and empty cells
    ''' at a row's ends leave no tabs.
    ''' </summary>
    Public Function XLStoCSVs(sXLS As String, sTargetFolder As String) As Integer
        Dim workbook As New Spire.Xls.Workbook
        workbook.LoadFromFile(sXLS)
        Dim llines As New List(Of String)
        For Each wpsheet As Worksheet In workbook.Worksheets
            llines.Clear()
            Dim sTargetCSVname As String = sTargetFolder & "\" & wpsheet.Name & ".TXT"
            Dim iRowCount As Integer = wpsheet.Rows.Count
            For ii As Integer = 1 To iRowCount
                Dim sline As String = ""
                Dim iColCount As Integer = wpsheet.Columns.Count
                For iCol As Integer = 1 To iColCount
                    Dim sCellValue As String = wpsheet.Range(ii, iCol).Text
                    If sCellValue Is Nothing Then
                        sCellValue = ""
                        Dim sAlcellValue As String = wpsheet.Range(ii, iCol).Value
                        If Not sAlcellValue = "" Then sCellValue = sAlcellValue
                    End If
                    sCellValue = sCellValue.Replace(vbLf, "\n")
                    sline = sline & sCellValue & vbTab
                Next
                sline = sline.Trim(vbTab)
                llines.Add(sline)
            Next
            System.IO.File.WriteAllLines(sTargetCSVname, llines.ToArray)

        Next
    End Function
    ''' <summary>
    ''' Writes the QA header row: _FOID, _CLASS, Map and MX in columns 1 to 4, then every field of
    ''' the form definition from column 5, except CapDate, ExtBy, ExtDate and Photo. It returns the
    ''' same list in column order, or only the four fixed names when the form file is missing.
    ''' </summary>
    Private Function OutputCSVheaderFromForm(sForm As String, sheet As Worksheet, sheetLists As Worksheet) As List(Of String)
        Dim alCSVheaders As New List(Of String)
        Dim sFormDefnition As String = pelritoUtils.GetFormFilePath(sForm)
        Dim iCol As Integer = 1
        alCSVheaders.Add("_FOID")
        sheet.Range(1, 1).Text = "_FOID"
        sheet.Range(1, 1).Style.Font.IsBold = True
        alCSVheaders.Add("_CLASS")
        sheet.Range(1, 2).Text = "_CLASS"
        sheet.Range(1, 2).Style.Font.IsBold = True
        alCSVheaders.Add("Map")
        sheet.Range(1, 3).Text = "Map"
        sheet.Range(1, 3).Style.Font.IsBold = True
        alCSVheaders.Add("MX")
        sheet.Range(1, 4).Text = "MX"
        sheet.Range(1, 4).Style.Font.IsBold = True
        If Not File.Exists(sFormDefnition) Then Return alCSVheaders
        Dim sLines As String() = File.ReadAllLines(sFormDefnition)
        Dim iXLScol As Integer = 5
        For Each sline As String In sLines
            If sline.Contains("FieldName") Then
                Dim bSkip As Boolean = False
                Dim sFieldName As String = pelritoUtils.ExtractJSONfield("FieldName", sline)
                If sFieldName = "CapDate" Then bSkip = True
                If sFieldName = "ExtBy" Then bSkip = True
                If sFieldName = "ExtDate" Then bSkip = True
                If sFieldName = "Photo" Then bSkip = True
                If Not bSkip Then
                    alCSVheaders.Add(sFieldName)
                    sheet.Range(1, iXLScol).Text = sFieldName
                    sheet.Range(1, iXLScol).Style.Font.IsBold = True
                    Dim sListEntries As String = pelritoUtils.ExtractJSONfield("ListEntries", sline)
                    If Not sListEntries = "" Then
                        Dim lists As String() = sListEntries.Split(",")
                        Dim iNextListitem As Integer = 1
                        For Each sVal As String In lists
                            ' List entries go 50 columns to the right of their field, one per row:
                            ' a field in column 7 with "A,B,C" puts them in column 57, rows 1 to
                            ' 3.
                            sheet.Range(iNextListitem, iXLScol + 50).Text = sVal
                            iNextListitem = iNextListitem + 1
                        Next
                        Dim valRange As CellRange = sheet.Range(1, iXLScol + 50, iNextListitem, iXLScol + 50)
                        ' Rows 1 to 10000 of the field's column get a drop-down drawn from that
                        ' list. The range runs to iNextListitem, one row past the last entry, so
                        ' the example above uses rows 1 to 4.
                        sheet.Range(1, iXLScol, 10000, iXLScol).DataValidation.DataRange = valRange
                    End If
                    iXLScol = iXLScol + 1
                End If
            End If
        Next
        Return alCSVheaders
    End Function
    ''' <summary>
    ''' Builds a QA workbook with a data sheet named after the JFL file and a "Validation" sheet.
    ''' The first JFL line only triggers the header build and is not written as data; each later
    ''' line fills one row from row 2. The return value is the next free row, so ten data lines
    ''' after the first give 12.
    ''' </summary>
    Public Function ConvertJFLtoQAXLS(sJFL As String, sXLSX As String) As Integer
        Dim workbook As New Spire.Xls.Workbook
        Console.WriteLine("Starting Template creation")
        workbook.Worksheets.Clear()
        Dim sLines As String() = System.IO.File.ReadAllLines(sJFL)
        Dim sSheetName As String = IO.Path.GetFileNameWithoutExtension(sJFL)
        Dim mysheet As Worksheet = workbook.Worksheets.Add(sSheetName)
        Dim mySheetLists As Worksheet = workbook.Worksheets.Add("Validation")
        Dim iRow As Integer = 2
        Dim bheaderdone As Boolean = False
        Dim CSVheader As List(Of String) = Nothing
        Dim iCol As Integer = 1
        For Each sline As String In sLines
            Dim sGEOM As String = pelritoUtils.ExtractJSONfield("_GEOM", sline)
            If Not bheaderdone Then
                CSVheader = OutputCSVheaderFromForm(sSheetName, mysheet, mySheetLists)
                bheaderdone = True
            Else
                iCol = 1
                Dim pt As New dPT3d(sGEOM)
                For Each sfield As String In CSVheader
                    Dim sValue As String = pelritoUtils.ExtractJSONfield(sfield, sline)
                    ' The Map column links to Google Maps using the point's Y as latitude and X as
                    ' longitude, at seven decimals.
                    If sfield = "Map" Then
                        Dim smapsource As String = "https://www.google.com/maps/place/<LAT>,<LNG>"
                        Dim lHyperLink As HyperLink = mysheet.HyperLinks.Add(mysheet.Range(iRow, iCol))
                        lHyperLink.TextToDisplay = "MapView"
                        lHyperLink.Type = HyperLinkType.Url
                        lHyperLink.Address = smapsource.Replace("<LAT>", pt.Y.ToString("0.0000000")).Replace("<LNG>", pt.X.ToString("0.0000000"))
                    ElseIf sfield = "MX" Then
                        Dim smapsource As String = "https://portal.example/Dev/MXviewer.html?company=Zalvenor&token=YOUR_MX_TOKEN&dist=100&lng=<LNG>&lat=<LAT>"
                        Dim lHyperLink As HyperLink = mysheet.HyperLinks.Add(mysheet.Range(iRow, iCol))
                        lHyperLink.TextToDisplay = "MXimage"
                        lHyperLink.Type = HyperLinkType.Url
                        lHyperLink.Address = smapsource.Replace("<LAT>", pt.Y.ToString("0.0000000")).Replace("<LNG>", pt.X.ToString("0.0000000"))
                    Else
                        mysheet.Range(iRow, iCol).Text = sValue
                    End If
                    iCol = iCol + 1
                Next
                iRow = iRow + 1
            End If
        Next
        pelritoUtils.DeleteFile(sXLSX)
        workbook.SaveToFile(sXLSX, ExcelVersion.Version2013)
        Return iRow
    End Function

    ''' <summary>
    ''' Reads the first worksheet back into lines of "FOID&lt;TAB&gt;class&lt;TAB&gt;{json}",
    ''' matching the column layout of ConvertJFLtoQAXLS. Rows without a FOID are skipped, spaces are
    ''' removed from the class, and columns 5 to 26, those with a header, become JSON pairs.
    ''' </summary>
    Public Function ConvertQAXLSToJSON(sXLS As String, sJSONFile As String) As Integer
        Dim workbook As New Spire.Xls.Workbook
        workbook.LoadFromFile(sXLS)
        Dim llines As New List(Of String)
        Dim wpsheet As Worksheet = workbook.Worksheets.First
        Dim fileWriter As New StreamWriter(sJSONFile)
        Dim iRowCount As Integer = wpsheet.Rows.Count
        For iline As Integer = 2 To iRowCount
            Dim FOID As String = wpsheet.Range(iline, 1).Text
            If FOID Is Nothing Or FOID = "" Then Continue For
            Dim sClass As String = If(wpsheet.Range(iline, 2).Text, "").Replace(" ", "")
            Dim sJSON As String = "{"
            Dim iColCount As Integer = wpsheet.Columns.Count
            For iCol As Integer = 5 To iColCount
                Dim sHeader As String = wpsheet.Range(1, iCol).Text
                Dim svalue As String = wpsheet.Range(iline, iCol).Text
                If sHeader Is Nothing Then sHeader = ""
                If svalue Is Nothing Then svalue = ""
                If sHeader <> "" Then
                    ' Colons in values become hyphens before the pair is built.
                    svalue = svalue.Replace(":", "-")
                    If svalue.Contains("""") Then svalue = svalue
                    sJSON = sJSON & pelritoUtils.mkJSONpair(sHeader, svalue) & ","
                End If
                ' The check follows the pair, so column 26 is still written: at most 22 data
                ' columns per row.
                If iCol >= 26 Then Exit For
            Next
            sJSON = sJSON.Trim(",") & "}"
            fileWriter.WriteLine(FOID & vbTab & sClass & vbTab & sJSON)
        Next
        fileWriter.Close()
    End Function
    ''' <summary>
    ''' Upper-cases the first character and each character after an underscore and lower-cases the
    ''' rest, keeping the underscores: "SAFETY_FENCE" gives "Safety_Fence".
    ''' </summary>
    Private Function CamelCase(sOrig As String) As String
        Dim sResult As String = ""
        Dim bNextUpper As Boolean = True
        For ii = 0 To sOrig.Length - 1
            Dim sThisChar As String = sOrig.Substring(ii, 1)
            If bNextUpper Then
                sResult = sResult & sThisChar.ToUpper
            Else
                sResult = sResult & sThisChar.ToLower
            End If
            bNextUpper = False
            If sThisChar = "_" Then bNextUpper = True
        Next
        Return sResult
    End Function
    ''' <summary>
    ''' Writes one form definition "&lt;name&gt;.JSN" from an asset's collected rows. The first line
    ''' holds FeatureType and FeatureStyling, followed by "[" and one object per field, each ending
    ''' with "},", and then "]". Raw row fields are read by tab index: 0 name, 1 type, 3 length, 4
    ''' list entries, 5 default or geometry.
    ''' </summary>
    Private Sub ExportAssetForm(sTargetFolder As String, sAsset As String, sRAWlines As List(Of String))
        If sAsset.ToUpper.Contains("SAFETY FENCE") Then sAsset = sAsset
        ' An en dash is turned into a hyphen so split titles work either way.
        sAsset = sAsset.Replace("–", "-")
        ' The name is the third hyphen part, cut at "/" and camel-cased: "ASSET DICTIONARY - 12 -
        ' Safety fence / barrier" gives "Safety_Fence".
        Dim sNewAssetName As String = pelritoUtils.getCSVField(2, sAsset, "-").Trim
        Dim sFeatureType As String = ""
        Dim alLines As New List(Of String)
        If sNewAssetName.Contains("/") Then sNewAssetName = pelritoUtils.getCSVField(0, sNewAssetName, "/").Trim
        sNewAssetName = sNewAssetName.Replace(" ", "_")
        sNewAssetName = CamelCase(sNewAssetName)
        For Each sRawLine As String In sRAWlines
            Dim sFieldName As String = pelritoUtils.getCSVField(0, sRawLine, vbTab).Trim
            Dim sFieldType As String = pelritoUtils.getCSVField(1, sRawLine, vbTab)
            Dim sFieldLength As String = pelritoUtils.getCSVField(3, sRawLine, vbTab)
            Dim sListEntries As String = ""
            Dim sDefault As String = ""
            If sFieldType = "Integer" Then sFieldType = "Numeric"
            ' The dictionary's own header row, with "Field Name" in column 0, is skipped.
            If sFieldName = "Field Name" Then Continue For
            sFieldName = sFieldName.Replace(" ", "_")
            ' Spatial_Geometry becomes a list field whose default is the stated geometry and whose
            ' value also sets FeatureType, with "Continuous" written as "Linear".
            If sFieldName = "Spatial_Geometry" Then
                sFeatureType = pelritoUtils.getCSVField(5, sRawLine, vbTab)
                sDefault = sFeatureType
                sFieldType = "List"
                If sFeatureType = "Continuous" Then sFeatureType = "Linear"
                sListEntries = "Point,Continuous,Area"
            End If
            If sFieldName = "Asset_Type" Then
                sDefault = pelritoUtils.getCSVField(5, sRawLine, vbTab)
            End If
            If sFieldName = "Asset_Inventory_Code" Then
                sDefault = pelritoUtils.getCSVField(5, sRawLine, vbTab)
            End If
            If sFieldName = "Unique_Asset_ID" Then
            End If

            ' Route_Number, Direction and Network_Name get fixed lists in place of the
            ' dictionary's own entries.
            If sFieldName = "Route_Number" Then
                sFieldType = "List"
                sListEntries = "N4,M4,N6,M6,M7,N18,M18,N19,M20,N21,N85"
            End If
            If sFieldName = "Direction" Then
                sFieldType = "List"
                sListEntries = "NB,EB,SB,WB"
            End If
            If sFieldName = "Network_Name" Then
                sFieldType = "List"
                sListEntries = "A,B,C"
                sDefault = "B"
            End If
            If sListEntries = "" Then
                Dim sListEntriesWithReturns As String = pelritoUtils.getCSVField(4, sRawLine, vbTab)
                ' Entries separated by carriage returns become a comma list, and any typed field
                ' with such entries turns into a List with no length.
                If sListEntriesWithReturns.Contains(vbCr) Then
                    Dim alListEntries As String() = sListEntriesWithReturns.Split(vbCr)
                    For Each sval As String In alListEntries
                        sListEntries = sListEntries & sval & ","
                    Next
                    sListEntries = sListEntries.Trim(",")
                    If sFieldType <> "" Then sFieldType = "List" : sFieldLength = ""
                End If
            End If

            Dim sNewLine As String = "{" & pelritoUtils.mkJSONpair("FieldName", sFieldName) & ","
            sNewLine = sNewLine & pelritoUtils.mkJSONpair("FieldType", sFieldType) & ","
            If Not sFieldLength = "" Then
                sNewLine = sNewLine & pelritoUtils.mkJSONpair("FieldLength", sFieldLength) & ","
            End If
            If Not sDefault = "" Then
                sNewLine = sNewLine & pelritoUtils.mkJSONpair("Default", sDefault) & ","
            End If

            If Not sListEntries = "" Then
                sNewLine = sNewLine & pelritoUtils.mkJSONpair("ListEntries", sListEntries) & ","
            End If
            sNewLine = sNewLine.Trim(",") & "},"
            alLines.Add(sNewLine)
        Next
        Dim sfirstLine As String = "{" & pelritoUtils.mkJSONpair("FeatureType", sFeatureType) & "," &
            pelritoUtils.mkJSONpair("FeatureStyling", "Black,0") & "},"
        alLines.Insert(0, sfirstLine)
        alLines.Insert(1, "[")
        alLines.Add("]")

        Dim sTargetJSN As String = sTargetFolder & "\" & sNewAssetName & ".JSN"
        System.IO.File.WriteAllLines(sTargetJSN, alLines)
    End Sub
    ''' <summary>
    ''' Gathers the bullet entries of one column over a merged block: the start row and each
    ''' following row whose column 1 is empty, up to the next row with column 1 filled. Only "•"
    ''' lines are kept, without the bullet, joined by carriage returns. When no following row has an
    ''' empty column 1, the original value is returned.
    ''' </summary>
    Private Function GenMergedList(mySheet As Worksheet, iRow As Integer, iCol As Integer, sOrig As String) As String
        Dim sMerged As String = ""
        Dim iFirstRow As Integer = iRow
        Dim iLastRow As Integer = iRow
        iRow = iRow + 1
        ' The scan stops before Rows.Count, so the last used row is never added to a block.
        While iRow < mySheet.Rows.Count
            Dim sHostColVal As String = mySheet.Range(iRow, 1).Text
            If sHostColVal Is Nothing Then iLastRow = iRow
            If Not sHostColVal Is Nothing Then Exit While
            iRow = iRow + 1
        End While


        If iLastRow <= iFirstRow Then Return sOrig
        For ii As Integer = iFirstRow To iLastRow
            Dim sCellVal As String = mySheet.Range(ii, iCol).Text
            If sCellVal Is Nothing Then sCellVal = ""
            sCellVal = sCellVal.Trim
            If sCellVal.StartsWith("•") Then
                sCellVal = sCellVal.Substring(1).Trim
                sMerged = sMerged & sCellVal & vbCr
            End If
        Next
        Return sMerged.Trim(vbCr)
    End Function
    ''' <summary>
    ''' Turns a single-sheet asset dictionary into form files. A column-1 cell starting "ASSET
    ''' DICTIONARY" ends the previous asset, which is written, and starts a new one. Other rows with
    ''' column 1 filled contribute their first seven cells, tab-joined. Rows with column 1 empty are
    ''' only read through the merged list, and workbooks with more than one sheet produce nothing.
    ''' </summary>
    Public Function ConvertXLStoForms(sXLS As String, sTargetFolder As String) As Integer
        Dim workbook As New Spire.Xls.Workbook
        workbook.LoadFromFile(sXLS)
        Dim llines As New List(Of String)
        Dim sActiveAssetname As String = ""
        If workbook.Worksheets.Count = 1 Then
            Dim wpsheet As Worksheet = workbook.Worksheets(0)

            Dim iRowCount As Integer = wpsheet.Rows.Count
            For ii As Integer = 1 To iRowCount
                Dim sTargetCSVname As String = sTargetFolder & "\" & wpsheet.Name & ".TXT"
                Dim sLeftMostCellVal As String = wpsheet.Range(ii, 1).Text
                If Not sLeftMostCellVal Is Nothing Then
                    If sLeftMostCellVal.StartsWith("ASSET DICTIONARY") Then
                        If Not sActiveAssetname = "" Then
                            ExportAssetForm(sTargetFolder, sActiveAssetname, llines)
                        End If
                        sActiveAssetname = sLeftMostCellVal
                        Console.Write(sLeftMostCellVal)

                        llines.Clear()
                        Continue For
                    End If
                Else
                    Continue For
                End If
                Dim sline As String = ""
                Dim iCol As Integer = 1
                While iCol <= 7
                    Dim sCellValue As String = wpsheet.Range(ii, iCol).Text
                    ' A cell with no Text falls back to its Value.
                    If sCellValue Is Nothing Then
                        sCellValue = wpsheet.Range(ii, iCol).Value
                    End If
                    If iCol = 1 And sCellValue.ToUpper.Contains("ENVIRONMENT") Then sCellValue = sCellValue
                    ' Column 5 holds list entries, which may run over rows left blank in column 1,
                    ' so they are merged from those rows.
                    If iCol = 5 Then
                        sCellValue = GenMergedList(wpsheet, ii, 5, sCellValue)
                    End If
                    sline = sline & sCellValue & vbTab
                    iCol = iCol + 1
                End While
                llines.Add(sline)
            Next
            ' The final asset is written only when it collected more than one row.
            If llines.Count > 1 Then
                ExportAssetForm(sTargetFolder, sActiveAssetname, llines)
            End If
        End If
    End Function
    Public Function jflToXmlReport(sSourceJFL As String)
        ' Runs the report, passing on the JFL path unchanged.
        jflToXmlReportLoop(sSourceJFL)
        Dim result
        Return result
    End Function

    ''' <summary>
    ''' Counts design points and observations, in total, in tolerance, and edited in the 24 hours
    ''' before the run started. It builds the grid-tracking workbook from the template named by the
    ''' first line's Project, or else its Company, then copies it to the attachments queue and asks
    ''' the portal to email it. The JFL must have at least one line, because the first line is read
    ''' directly.
    ''' </summary>
    Public Function jflToXmlReportLoop(sJFL As String)
        Dim result
        Dim iDesignPts As Integer = 0
        Dim iTotalObs As Integer = 0
        Dim iIntol As Integer = 0
        Dim iObs24Ago As Integer = 0
        Dim iInTolin24Ago As Integer = 0
        Dim dtStart As System.DateTime = System.DateTime.Now
        Dim sReportTime As String = pelritoUtils.StandardDate(System.DateTime.Now, True)
        Dim lLines As List(Of String) = System.IO.File.ReadAllLines(sJFL).ToList()

        For Each sLine As String In lLines
            Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
            If sClass = "OBSERVATION" Then
                iTotalObs = iTotalObs + 1
                If CheckInTol(sLine) Then iIntol = iIntol + 1
                Dim sEDITTED As String = pelritoUtils.ExtractJSONfield("EDITTED", sLine)
                ' ParseExact throws on any EDITTED value not in "dd/MM/yyyy HH:mm:ss". The window
                ' test below uses that day-first date, whatever the current culture.
                Dim dtEdit As DateTime = DateTime.ParseExact(sEDITTED, "dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
                ' Both ends of the window are strict, so an edit at exactly the start time or
                ' exactly 24 hours earlier is not counted.
                If dtEdit < dtStart And dtEdit > dtStart.AddDays(-1) Then
                    iObs24Ago = iObs24Ago + 1
                    If CheckInTol(sLine) Then iInTolin24Ago = iInTolin24Ago + 1
                End If

            ElseIf sClass = "DESIGNPT" Then
                iDesignPts = iDesignPts + 1
            End If
        Next
        Dim sProject As String = pelritoUtils.ExtractJSONfield("Project", lLines(0))
        If sProject = "" Then sProject = pelritoUtils.ExtractJSONfield("Company", lLines(0))
        Dim sExportQ As String = "C:\DaldaRix\Digitiser\EmailQueue\Attachments"
        IO.Directory.CreateDirectory(sExportQ)
        ' The template is "<project>.xlsx" in the Forms\templates folder beside the JFL's parent
        ' folder.
        Dim sTemplateXLSX As String = Path.GetDirectoryName(sJFL) & "\..\Forms\templates" & "\" & sProject & ".xlsx"
        Dim sTempXLSX As String = "C:\Temp\Finish.XLSX"
        pelritoUtils.DeleteFile(sTempXLSX)
        If File.Exists(sTempXLSX) Then

        End If
        ConvertJFLtoGridTrackingTemplate(sJFL, sTempXLSX, sTemplateXLSX)


        Dim sTargetEmailAddress As String = ""

        For Each sLine As String In lLines
            ' The first line with a non-empty emaillist supplies the recipients; semicolons become
            ' commas.
            sTargetEmailAddress = pelritoUtils.ExtractJSONfield("emaillist", sLine)
            If Not sTargetEmailAddress = "" Then Exit For
        Next
        sTargetEmailAddress = Replace(sTargetEmailAddress, ";", ",")
        ' Running from a path containing "Debug" clears the recipients.
        If pelritoUtils.getAppPath.Contains("Debug") Then sTargetEmailAddress = ""
        Dim sTitle As String = "K-Portal Daily Progress Update"
        Dim sBody As String = String.Format("Project: {0} {1}Report Production Time: {2} {3}{4}Please find attached the Daily Progress Report, summarised as {5}Total DesignPts: {6}{7}Total ObservationPts: {8} ({9} InTol){10}Observation points recorded in last 24 hours: {11} ({12} InTol){13}", sProject, Environment.NewLine, sReportTime, Environment.NewLine, Environment.NewLine, Environment.NewLine, iDesignPts, Environment.NewLine, iTotalObs, iIntol, Environment.NewLine, iObs24Ago, iInTolin24Ago, Environment.NewLine)
        Dim sMsgID As String = DateTime.Now.Ticks.ToString
        ' The attachment copy and the portal request share one tick-based ID, which ties the
        ' message to its attachment.
        Dim sCopiedXLSX As String = sExportQ & "\" & sMsgID & ".xlsx"
        pelritoUtils.CopyFile(sTempXLSX, sCopiedXLSX)
        SendEmailViaPortal(sTargetEmailAddress, sTitle, sBody, sMsgID)
        Return result
    End Function


    ''' <summary>
    ''' Runs the paged template fill, then a second pass over the sorted lines without the
    ''' CustomerSpecific rewrite. GridSummary lines are coloured again and, when the second sheet is
    ''' named "BlockSummary", each also fills a summary row there. OBSERVATION lines fill rows of
    ''' the first sheet. It returns -1 for a missing template or an undeletable output, and
    ''' otherwise the running count of both passes.
    ''' </summary>
    Public Function ConvertJFLtoGridTrackingTemplate(sJFL As String, sXLS As String, sTemplate As String) As Integer
        If Not File.Exists(sTemplate) Then Return -1
        Dim iNumInsertedRows As Integer = 0
        pelritoUtils.DeleteFile(sXLS)
        If File.Exists(sXLS) Then Return -1
        Dim sTemplateXLS As String = Path.GetDirectoryName(sXLS) & "\Temp" & Path.GetExtension(sTemplate)
        pelritoUtils.CopyFile(sTemplate, sTemplateXLS)
        Dim workbook As New Spire.Xls.Workbook
        workbook.LoadFromFile(sTemplateXLS)
        Dim iNextPtLine As Integer = 0
        Dim alLines As List(Of String) = System.IO.File.ReadAllLines(sJFL).ToList()
        CustomerSpecificSort(alLines)
        ' need to process singleLine by line
        Dim alSpecialCells As New List(Of clsSpecialCell)
        Dim sHyperLinkPath As String = pelritoUtils.GetConfigSetting("XLSHYPERLINKPATH")
        Dim sRemoteImageLibrary As String = pelritoUtils.GetConfigSetting("PHOTOONLINEURL")
        For Each mySheet As Worksheet In workbook.Worksheets
            FindSpecialCells(mySheet, alSpecialCells)
        Next
        Dim iQAcount As Integer = -1
        For ii As Integer = 0 To alLines.Count - 1
            Dim sline As String = alLines(ii)
            sline = CustomerSpecific(sline)
            Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sline)
            Dim sGEOM As String = pelritoUtils.ExtractJSONfield("_GEOM", sline)
            If sClass = "" And pelritoUtils.ExtractJSONfield("Name", sline) <> "" Then sClass = "JobCard"
            If sClass = "GridSummary" Then
                If ColorBackgroundSquaure(workbook, sline, sHyperLinkPath) Then iNumInsertedRows = iNumInsertedRows + 1
            ElseIf Not sClass = "" Then
                If InsertDataIntoSheet(workbook, alSpecialCells, sline, sHyperLinkPath, sRemoteImageLibrary) Then iNumInsertedRows = iNumInsertedRows + 1
            End If
        Next
        For Each sline As String In alLines
            Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sline)
            Dim sGEOM As String = pelritoUtils.ExtractJSONfield("_GEOM", sline)
            If sClass = "" And pelritoUtils.ExtractJSONfield("Name", sline) <> "" Then sClass = "JobCard"
            If sClass = "GridSummary" Then
                ' A local declared without an initializer inside a loop keeps its value between
                ' iterations, so successive GridSummary lines write to BlockSummary rows 6, 7, 8
                ' and so on.
                Dim iSummaryRow As Integer
                If ColorBackgroundSquaure(workbook, sline, sHyperLinkPath) Then iNumInsertedRows = iNumInsertedRows + 1
                If workbook.Worksheets(1).Name = "BlockSummary" Then InsertRowIntoSheet2(sline, iSummaryRow + 4, workbook.Worksheets(1))
                iSummaryRow = iSummaryRow + 1
            ElseIf sClass = "OBSERVATION" Then
                ' Observation rows start at the running count plus 2, so they follow whatever the
                ' first pass counted: after 5 accepted records, the first observation goes to row
                ' 7.
                If InsertRowIntoSheet1(sline, iNumInsertedRows, workbook.Worksheets(0)) Then iNumInsertedRows = iNumInsertedRows + 1
            End If
        Next

        RefreshAllFormula(workbook)
        workbook.Worksheets(0).Range(1, 1, workbook.Worksheets(0).Rows.Count, workbook.Worksheets(0).Columns.Count).ReparseFormulaString()
        workbook.SaveToFile(sXLS, FileFormat.Version2010)
        pelritoUtils.DeleteFile(sTemplateXLS)
        Return iNumInsertedRows
    End Function
    ''' <summary>
    ''' Calls the portal's email endpoint with a GET request that has the message ID, recipient,
    ''' title and body in its query string. The response is ignored, and a failing request raises
    ''' from DownloadString to the caller.
    ''' </summary>
    Private Sub SendEmailViaPortal(sTo As String, sTitle As String, sBody As String, sMsgId As String)
        Dim sKportal As String = "https://portal.example"
        Dim sBaseUrl As String = sKportal & "/Tracker/kmobileEmail?msgId=" & sMsgId & "&sRecipient=" & sTo & "&sTitle=" & sTitle & "&sBody=" & sBody
        Dim myWebclient As New WebClient
        myWebclient.DownloadString(sBaseUrl)
    End Sub
    ''' <summary>
    ''' Colours the A1-style cell named by EXCELREF for each GRIDSQUARE line. InTol "True" paints
    ''' green, or purple over a cell already pure red. "False" paints red, or purple over a cell
    ''' already green, and adds the Notes as a comment. Any other InTol value paints yellow.
    ''' </summary>
    Private Sub ColorCells(worksheet As Worksheet, sLines As List(Of String))
        Dim sCellRef As String = ""
        Dim sCurrentColor As Color = Drawing.Color.Orange
        Dim sInTol As String = ""
        Dim sClass As String = ""
        Dim sComment As String = ""
        For Each sline As String In sLines
            sClass = pelritoUtils.ExtractJSONfield("_CLASS", sline)
            If sClass = "GRIDSQUARE" Then
                sCellRef = pelritoUtils.ExtractJSONfield("EXCELREF", sline)
                sCurrentColor = worksheet.Range(sCellRef).Style.Color

                sInTol = pelritoUtils.ExtractJSONfield("InTol", sline)
                If sInTol = "True" Then
                    If sCurrentColor.Name = "ffff0000" Then
                        worksheet.Range(sCellRef).Style.Color = Drawing.Color.Purple
                    Else
                        worksheet.Range(sCellRef).Style.Color = Drawing.Color.Green
                    End If
                ElseIf sInTol = "False" Then
                    If sCurrentColor.Name = "ff008000" Then
                        worksheet.Range(sCellRef).Style.Color = Drawing.Color.Purple
                    Else
                        worksheet.Range(sCellRef).Style.Color = Drawing.Color.Red
                    End If
                    sComment = pelritoUtils.ExtractJSONfield("Notes", sline)
                    CreateComment(worksheet.Range(sCellRef), sComment)
                Else
                    worksheet.Range(sCellRef).Style.Color = Drawing.Color.Yellow
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Writes one observation at row lineCount + 2: FOID, edit time, position, elevation and deltas
    ''' in columns 1 to 7, and the tolerance result in column 8, filled green for True and red for
    ''' False. It returns True.
    ''' </summary>
    Function InsertRowIntoSheet1(sJsonLine As String, lineCount As Integer, worksheet As Worksheet)
        lineCount = lineCount + 2
        worksheet.Range(lineCount, 1).Text = pelritoUtils.ExtractJSONfield("_FOID", sJsonLine)
        worksheet.Range(lineCount, 2).Text = pelritoUtils.ExtractJSONfield("EDITTED", sJsonLine)
        worksheet.Range(lineCount, 3).Text = pelritoUtils.ExtractJSONfield("East", sJsonLine)
        worksheet.Range(lineCount, 4).Text = pelritoUtils.ExtractJSONfield("North", sJsonLine)
        worksheet.Range(lineCount, 5).Text = pelritoUtils.ExtractJSONfield("Elevation", sJsonLine)
        worksheet.Range(lineCount, 6).Text = pelritoUtils.ExtractJSONfield("DeltaEast", sJsonLine)
        worksheet.Range(lineCount, 7).Text = pelritoUtils.ExtractJSONfield("DeltaNorth", sJsonLine)
        worksheet.Range(lineCount, 8).Text = CheckInTol(sJsonLine).ToString
        If worksheet.Range(lineCount, 8).Text = "True" Then
            worksheet.Range(lineCount, 8).Style.Color = Drawing.Color.Green
        ElseIf worksheet.Range(lineCount, 8).Text = "False" Then
            worksheet.Range(lineCount, 8).Style.Color = Drawing.Color.Red
        Else
            worksheet.Range(lineCount, 8).Style.Color = Drawing.Color.Yellow
        End If
        Return True
    End Function
    ''' <summary>
    ''' Writes one block summary at row lineCount + 2, across 13 columns. The block name gets "A-"
    ''' when the job name contains "ambient", or "C-" when it contains "chill", which is checked
    ''' second and so wins when both appear.
    ''' </summary>
    Function InsertRowIntoSheet2(sJsonLine As String, lineCount As Integer, worksheet As Worksheet)
        Dim sSummary As String = ""
        lineCount = lineCount + 2
        Dim sjobname As String = pelritoUtils.ExtractJSONfield("jobname", sJsonLine)
        If sjobname.ToLower.Contains("ambient") Then sSummary = "A-"
        If sjobname.ToLower.Contains("chill") Then sSummary = "C-"
        worksheet.Range(lineCount, 1).Text = sSummary & pelritoUtils.ExtractJSONfield("BlockName", sJsonLine)
        worksheet.Range(lineCount, 2).Text = pelritoUtils.ExtractJSONfield("X1", sJsonLine)
        worksheet.Range(lineCount, 3).Text = pelritoUtils.ExtractJSONfield("X2", sJsonLine)
        worksheet.Range(lineCount, 4).Text = pelritoUtils.ExtractJSONfield("Y1", sJsonLine)
        worksheet.Range(lineCount, 5).Text = pelritoUtils.ExtractJSONfield("Y2", sJsonLine)
        worksheet.Range(lineCount, 6).Text = pelritoUtils.ExtractJSONfield("D1", sJsonLine)
        worksheet.Range(lineCount, 7).Text = pelritoUtils.ExtractJSONfield("D2", sJsonLine)
        worksheet.Range(lineCount, 8).Text = pelritoUtils.ExtractJSONfield("deltaX1", sJsonLine)
        worksheet.Range(lineCount, 9).Text = pelritoUtils.ExtractJSONfield("deltaX2", sJsonLine)
        worksheet.Range(lineCount, 10).Text = pelritoUtils.ExtractJSONfield("deltaY1", sJsonLine)
        worksheet.Range(lineCount, 11).Text = pelritoUtils.ExtractJSONfield("deltaY2", sJsonLine)
        worksheet.Range(lineCount, 12).Text = pelritoUtils.ExtractJSONfield("deltaD1", sJsonLine)
        worksheet.Range(lineCount, 13).Text = pelritoUtils.ExtractJSONfield("deltaD2", sJsonLine)
        Return True
    End Function
    ''' <summary>
    ''' Takes an explicit InTol when present: "False" fails and any other non-empty value passes.
    ''' Otherwise the horizontal offset from DeltaEast and DeltaNorth must be under 0.002: 0.001 and
    ''' 0.0015 give about 0.0018 and pass, while 0.0012 and 0.0016 give 0.002 and fail. Without
    ''' InTol, both deltas must parse with Double.Parse in the current culture, or it throws.
    ''' </summary>
    Function CheckInTol(sJsonLine As String) As Boolean
        Dim bInTol As Boolean = True
        Dim sInTol As String = pelritoUtils.ExtractJSONfield("InTol", sJsonLine)
        If sInTol = "" Then
            Dim dDeltaEast As Double = Double.Parse(pelritoUtils.ExtractJSONfield("DeltaEast", sJsonLine))
            Dim dDeltaNorth As Double = Double.Parse(pelritoUtils.ExtractJSONfield("DeltaNorth", sJsonLine))
            If pelritoMaths.GetDist(0, 0, dDeltaEast, dDeltaNorth) >= 0.002 Then
                bInTol = False
            End If
        Else
            If sInTol = "False" Then
                bInTol = False
            End If
        End If
        Return bInTol
    End Function


End Class
