' Runs as a command-line batch front end. On load it captures the process command line. A one-shot
' timer then picks a conversion routine by prefix or substring of that text and closes the form
' afterwards. Most routines split a pipe-delimited command with getCSVField, where field 1 is
' usually the input path and field 2 an output or temporary folder, and hand the work to a
' clsJFLtoIceXLSX instance. JFL inputs are read as line-oriented text whose lines are JSON records
' read through ExtractJSONfield, with _CLASS, _FOID and _GEOM as recurring keys, while status text
' and short pauses keep the label visible between steps.
Imports System.IO
Imports pelrito
Imports pelritoUtils


Public Class Form1
    ''' <summary>
    ''' Command line text with quotes removed, set in Form1_Load and read by the timer dispatcher
    ''' and by StartFormsConversion, so it must be filled before the timer fires.
    ''' </summary>
    Dim _sCommand As String

    ''' <summary>
    ''' Runs the full-dump export with an empty template name, so the output keeps the dump file's
    ''' own name with an XLSX extension.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        StartFullDumpConversion("")
        MsgBox("Complete")
    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        _sCommand = Command()
        ' Quotes are stripped so a quoted path splits and compares the same as an unquoted one; an
        ' empty command falls back to a fixed report file.
        _sCommand = _sCommand.Replace("""", "")
        If _sCommand = "" Then
            _sCommand = "C:\daldarixLOCAL\reportapp\Reports\Arc Report.JFL"
        End If
        Me.txtCommand.Text = _sCommand

        ' Dispatch is deferred to the timer so the form is shown and the status label can paint
        ' before any long conversion starts.
        Me.TimerAutoStart.Enabled = True


    End Sub
    ''' <summary>
    ''' Always reads FullDump.JFL from the temp folder; the template name only changes the output
    ''' name and is passed to the converter. With an empty name the output is FullDump.XLSX, and
    ''' with Trees it is Trees.XLSX in the same folder. The converter's boolean result is not
    ''' inspected.
    ''' </summary>
    Private Sub StartFullDumpConversion(sTemplateName As String)

        Dim sJFL As String = ""

        lblStatus.Text = "Converting To ESB XLSX:" & sTemplateName
        Call pauseForSecs(2)

        sJFL = GetTempFolder() & "\FullDump.JFL"

        Dim sXLS As String
        sXLS = System.IO.Path.ChangeExtension(sJFL, ".XLSX")
        If sTemplateName <> "" Then sXLS = System.IO.Path.GetDirectoryName(sXLS) & "\" & sTemplateName & ".XLSX"


        Dim o As New clsJFLtoIceXLSX

        Dim iRC As Boolean = o.ConvertJFLtoSimpleXLS(sJFL, sXLS, sTemplateName)

        Beep()
        lblStatus.Text = "ESB Complete"
        Call pauseForSecs(2)

    End Sub
    ''' <summary>
    ''' Field 1 of the pipe-delimited command is a workbook path; CSVs go to a CSVs subfolder beside
    ''' it, created first so the converter can write into it.
    ''' </summary>
    Private Sub StartXLStoCSVConversion(sCommand As String)
        Dim sXLSX As String = getCSVField(1, sCommand, "|")
        Dim sCSVFolder As String = System.IO.Path.GetDirectoryName(sXLSX) & "\CSVs"

        System.IO.Directory.CreateDirectory(sCSVFolder)

        Dim o As New clsJFLtoIceXLSX

        Dim iSheetCount As Boolean = o.XLStoCSVs(sXLSX, sCSVFolder)
        Beep()

        lblStatus.Text = "ESB Complete"
        Call pauseForSecs(2)

    End Sub
    ''' <summary>
    ''' Field 1 of the pipe-delimited command is the JFL handed to the converter's XML report
    ''' method; the status shows complete whatever the returned flag.
    ''' </summary>
    Private Sub StartJFLToXLSXConversion(sCommand As String)

        Dim sJFL As String = getCSVField(1, sCommand, "|")
        Dim ao As New clsJFLtoIceXLSX
        Dim iRC As Boolean = ao.jflToXmlReport(sJFL)
        Beep()
        lblStatus.Text = "XML/Email Complete"
        Call pauseForSecs(2)

    End Sub
    ''' <summary>
    ''' Scans every line's _CLASS and swaps Arc for Thermit in the template path only when
    ''' thermitWeld records appear and no arcWeld record does; mixed or arc-only files keep the
    ''' path. Replace changes every Arc in the path, folder names included.
    ''' </summary>
    Private Function PossibleTemplateSwitch(sJFL As String, sTemplateXLSX As String) As String
        Dim s() As String = System.IO.File.ReadAllLines(sJFL)
        Dim bThermit As Boolean = False
        Dim bArc As Boolean = False
        For Each sLine In s
            Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
            If sClass = "thermitWeld" Then bThermit = True
            If sClass = "arcWeld" Then bArc = True
        Next
        If bThermit And Not bArc Then
            sTemplateXLSX = sTemplateXLSX.Replace("Arc", "Thermit")
        End If
        Return sTemplateXLSX
    End Function
    ''' <summary>
    ''' Accepts either a bare JFL path or template|JFL|copyFolder. With the piped form and a copy
    ''' folder, the JFL is first copied there and all later work, including where the XLSX is
    ''' written, uses the copy. Returns the converter's result, summed over files for wildcard
    ''' input.
    ''' </summary>
    Private Function StartMasterTemplateConversion(sJFL As String) As Integer

        Dim sTemplate As String = "Master Template"
        Dim sXLSX As String
        If sJFL.Contains("|") Then
            Dim sCopyFolder As String = getCSVField(2, sJFL, "|")
            sTemplate = getCSVField(0, sJFL, "|")
            sJFL = getCSVField(1, sJFL, "|")
            If sCopyFolder <> "" Then
                System.IO.Directory.CreateDirectory(sCopyFolder)
                Dim sCopyJFL As String = sCopyFolder & "\" & System.IO.Path.GetFileName(sJFL)
                CopyFile(sJFL, sCopyJFL)
                sJFL = sCopyJFL
            End If
        End If
        sXLSX = System.IO.Path.ChangeExtension(sJFL, ".XLSX")

        ' By default the template is found by name under a templates folder; a template value
        ' containing a backslash is instead taken as a full path.
        Dim sTemplateXLSX As String = System.IO.Path.ChangeExtension(pelritoUtils.GetFormFilePath("templates\" & sTemplate), ".xlsx")

        If sTemplate.Contains("\") Then sTemplateXLSX = sTemplate

        ' Fallbacks only change the extension of whatever path the previous step left, so folder
        ' and name stay fixed while xlsx, xls and xlsm are tried in turn.
        If Not System.IO.File.Exists(sTemplateXLSX) Then sTemplateXLSX = System.IO.Path.ChangeExtension(sTemplateXLSX, ".xls")
        If Not System.IO.File.Exists(sTemplateXLSX) Then sTemplateXLSX = System.IO.Path.ChangeExtension(sTemplateXLSX, ".xls")
        If Not System.IO.File.Exists(sTemplateXLSX) Then sTemplateXLSX = System.IO.Path.ChangeExtension(sTemplateXLSX, ".xlsm")

        If Not System.IO.File.Exists(sTemplateXLSX) Then
            'Try simplefilename appended
            Dim sSimpleJFL As String = System.IO.Path.GetFileNameWithoutExtension(sJFL)
            ' Next tries the JFL's own name plus " Template.xlsx" in the template folder, e.g.
            ' Bridge.JFL looks for Bridge Template.xlsx.
            Dim sTryName As String = System.IO.Path.GetDirectoryName(sTemplateXLSX) & "\" & sSimpleJFL & " Template.xlsx"
            If System.IO.File.Exists(sTryName) Then sTemplateXLSX = sTryName
            ' The thermit switch is only considered for Arc Report templates; if the switched file
            ' does not exist, the existence check below routes to the default conversion.
            If sTemplateXLSX.Contains("Arc Report") Then
                sTemplateXLSX = PossibleTemplateSwitch(sJFL, sTemplateXLSX)
            End If
        End If

        Dim jflToXLSX As New clsJFLtoIceXLSX
        Dim iIDX As Integer = 0
        If System.IO.File.Exists(sTemplateXLSX) Then
            lblStatus.Text = "Converting To Paged Templated XLSX:" & sTemplate
            Call pauseForSecs(1)

            ' Routing is by the JFL path text: a Grid Tracking name uses its own template method,
            ' a path without an asterisk is a single file, and an asterisk pattern is expanded
            ' with each match written to its own XLSX.
            If sJFL.Contains("Grid Tracking") Then
                iIDX = jflToXLSX.ConvertJFLtoGridTrackingTemplate(sJFL, sXLSX, sTemplateXLSX)
            ElseIf Not sJFL.Contains("*") Then
                iIDX = jflToXLSX.ConvertJFLtoPagedXLSTemplate(sJFL, sXLSX, sTemplateXLSX)
            Else
                ' The file-name part is used as the search pattern in the JFL's folder, so the
                ' wildcard only works in the file name.
                Dim asJFL() As String = System.IO.Directory.GetFiles(System.IO.Path.GetDirectoryName(sJFL), System.IO.Path.GetFileName(sJFL))
                For Each sChildJFL In asJFL
                    sXLSX = System.IO.Path.ChangeExtension(sChildJFL, ".XLSX")
                    iIDX += jflToXLSX.ConvertJFLtoPagedXLSTemplate(sChildJFL, sXLSX, sTemplateXLSX)
                Next

            End If

        Else
            lblStatus.Text = "Converting To Default XLSX"
            Call pauseForSecs(1)
            ' Without a usable template the JFL becomes a plain workbook, with an empty template
            ' name passed to the converter.
            sXLSX = System.IO.Path.ChangeExtension(sXLSX, ".XLSX")
            iIDX = jflToXLSX.ConvertJFLtoSimpleXLS(sJFL, sXLSX, "")
        End If

        Beep()
        lblStatus.Text = "Complete"
        Call pauseForSecs(2)

        Return iIDX

    End Function
    ''' <summary>
    ''' Returns the TID of the network line whose geometry gives the smallest absolute dTrav from
    ''' CalcChainageDownLine for the point; lines without _GEOM are skipped. Offsets of 999 or more
    ''' are never accepted, so empty input or no closer line gives an empty string.
    ''' </summary>
    Private Function FindBestTrackAlign(dPT As pelritoMaths.dPT3d, sNetworkLines() As String) As String
        Dim sBestTrackJob As String = ""
        Dim dBestLoc As Double = 999
        For Each sLine In sNetworkLines
            Dim sWKT As String = ExtractJSONfield("_GEOM", sLine)
            If sWKT = "" Then Continue For
            Dim pts As New List(Of pelritoMaths.dPT3d)
            pelritoMaths.WKTtoPTS(sWKT, pts)
            Dim dCh As Double, dTrav As Double
            pelritoMaths.CalcChainageDownLine(pts, dPT, dCh, dTrav)
            If Math.Abs(dTrav) < dBestLoc Then
                dBestLoc = Math.Abs(dTrav)
                sBestTrackJob = ExtractJSONfield("TID", sLine)
            End If
        Next
        Return sBestTrackJob
    End Function
    ''' <summary>
    ''' Same selection as FindBestTrackAlign but over geometry already parsed into clsNetwork
    ''' entries, so WKT is not parsed again per call; ties keep the earlier entry because the
    ''' comparison is strict.
    ''' </summary>
    Private Function FindBestTrackAlign2(dPT As pelritoMaths.dPT3d, sNetworkLinesArray As List(Of clsNetwork)) As String
        Dim sBestTrackJob As String = ""
        Dim dBestLoc As Double = 999
        For Each p As clsNetwork In sNetworkLinesArray
            Dim dCh As Double, dTrav As Double
            pelritoMaths.CalcChainageDownLine(p.pts, dPT, dCh, dTrav)
            If Math.Abs(dTrav) < dBestLoc Then
                dBestLoc = Math.Abs(dTrav)
                sBestTrackJob = p.sID
            End If
        Next
        Return sBestTrackJob
    End Function


    ''' <summary>
    ''' Reads the dictionary workbook from field 1 and the output folder from field 2 of the stored
    ''' _sCommand, not of the argument, before calling ConvertXLStoForms.
    ''' </summary>
    Private Function StartFormsConversion(sCoomand As String) As Integer

        ' Dictionary
        Dim sDictionaryXLS As String = getCSVField(1, _sCommand, "|")
        Dim sFormsOutFolder As String = getCSVField(2, _sCommand, "|")
        Dim o As New clsJFLtoIceXLSX
        Dim iRC As Integer = o.ConvertXLStoForms(sDictionaryXLS, sFormsOutFolder)
    End Function

    ''' <summary>
    ''' Splits one JFL by form: for each .jsn in the FormsToExport subfolder of the folder from
    ''' field 2, it writes the JFL's first line plus every line whose _CLASS equals the .jsn base
    ''' name, then converts that file to a QA workbook. A sibling Network.JFL must exist because it
    ''' is read first. Returns the sum of converter results.
    ''' </summary>
    Private Function StartQAConversion(sJFL As String) As Integer

        Dim sTempFolder As String = ""
        If sJFL.Contains("|") Then
            sTempFolder = getCSVField(2, sJFL, "|")
            System.IO.Directory.CreateDirectory(sTempFolder)
            sJFL = getCSVField(1, sJFL, "|")
        End If
        Dim sJFLNetwork As String = System.IO.Path.GetDirectoryName(sJFL) & "\Network.JFL"
        Dim sNetwork() As String = System.IO.File.ReadAllLines(sJFLNetwork)
        Dim lsNetwork As New List(Of clsNetwork)
        ' Network lines with geometry become clsNetwork entries keyed by their TID.
        For Each sLine In sNetwork
            Dim sWKT As String = ExtractJSONfield("_GEOM", sLine)
            If sWKT = "" Then Continue For
            Dim p As New clsNetwork
            p.sID = ExtractJSONfield("TID", sLine)
            pelritoMaths.WKTtoPTS(sWKT, p.pts)
            lsNetwork.Add(p)
        Next
        Dim sJFLLines() As String = System.IO.File.ReadAllLines(sJFL)
        Dim as1 As String()
        as1 = System.IO.Directory.GetFiles(sTempFolder & "\FormsToExport\", "*.jsn")
        Dim iRC As Integer
        For Each sName In as1
            Dim sStructure As String = System.IO.Path.GetFileNameWithoutExtension(sName)
            Dim sThisJFL As String = sTempFolder & "\" & sStructure & ".JFL"
            Dim sw As New StreamWriter(sThisJFL)
            ' The first JFL line is copied as a header whatever its class.
            sw.WriteLine(sJFLLines(0))
            Dim iCnt As Integer = 0
            For Each sLine In sJFLLines

                Dim sType As String = ExtractJSONfield("_CLASS", sLine)
                If sType = sStructure Then
                    Dim sWKT As String = ExtractJSONfield("_GEOM", sLine)
                    Dim ptEvent As New pelritoMaths.dPT3d(sWKT)
                    sw.WriteLine(sLine)
                    iCnt = iCnt + 1
                    Debug.Print("Processed:" & iCnt)
                End If
            Next
            sw.Close()
            ' A form with no matching lines still leaves a .JFL of the header alone but gets no workbook.
            If iCnt > 0 Then
                Dim o As New clsJFLtoIceXLSX
                Dim ibatchRC As Integer = o.ConvertJFLtoQAXLS(sThisJFL, System.IO.Path.ChangeExtension(sThisJFL, ".xlsx"))
                iRC = iRC + ibatchRC
            End If
        Next

        Return iRC
    End Function
    ''' <summary>
    ''' Converts every .xlsx in the folder from field 1 into a same-named .CSV in that folder and
    ''' sums the per-file results, so an empty folder returns 0.
    ''' </summary>
    Private Function StartQAImportConversion(sCommand As String) As Integer
        Dim sSingleFeatureXLSXFolder As String = getCSVField(1, sCommand, "|")
        Dim s() As String = System.IO.Directory.GetFiles(sSingleFeatureXLSXFolder, "*.xlsx")
        Dim iRC As Integer = 0
        For Each sName In s
            Dim o As New clsJFLtoIceXLSX
            Dim sCSV As String = sSingleFeatureXLSXFolder & "\" & System.IO.Path.GetFileNameWithoutExtension(sName) & ".CSV"
            Dim ibatchRC As Integer = o.ConvertQAXLSToJSON(sName, sCSV)
            iRC = iRC + ibatchRC
        Next
        Return iRC
    End Function

    Private Sub TimerAutoStart_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TimerAutoStart.Tick
        ' Disabled first so the dispatch runs once. Order matters: FULLDUMP, XLSSHEETS and XLS2CSV
        ' are prefix checks, the rest are substring checks, and a .JFL or .exported path reaches
        ' the template conversion only if no keyword matched earlier, e.g. XLSEMAIL|x.JFL takes
        ' the email path. Unmatched commands leave the form open.
        TimerAutoStart.Enabled = False
        Beep()
        If _sCommand.StartsWith("FULLDUMP") Then
            ' FULLDUMP-Name passes Name as the template name; a bare FULLDUMP is passed unchanged,
            ' giving FULLDUMP.XLSX.
            Call StartFullDumpConversion(_sCommand.Replace("FULLDUMP-", ""))
            Me.Close()
        ElseIf _sCommand.StartsWith("XLSSHEETS") Then
            Call StartSingleFeatureXLSProductionFromFullURL(_sCommand)
            Me.Close()
        ElseIf _sCommand.StartsWith("XLS2CSV") Then
            Call StartXLStoCSVConversion(_sCommand)
            Me.Close()
        ElseIf _sCommand.Contains("ManualXLSQA") Then
            Call StartQAConversion(_sCommand)
            Me.Close()
        ElseIf _sCommand.Contains("XLSTOFORMS") Then
            Call StartFormsConversion(_sCommand)
            Me.Close()
        ElseIf _sCommand.Contains("ManualXLSToSQL") Then
            Call StartQAImportConversion(_sCommand)
            Me.Close()
        ElseIf _sCommand.Contains("XLSEMAIL") Then
            Call StartJFLToXLSXConversion(_sCommand)
            Me.Close()
        ElseIf _sCommand.Contains(".JFL") Or _sCommand.Contains(".exported") Then
            Call StartMasterTemplateConversion(_sCommand)
            Me.Close()
        ElseIf _sCommand = "" Then
            txtCommand.Text = "POI|C:\Users\jdoe\Documents\Daldarix\DesktopData\Exports\Trees~7917-POI.JFL"
        End If


    End Sub

    Private Sub Button2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button2.Click
        ' An empty text box defaults to CBA.JFL in the temp folder; the returned count is shown
        ' before the form closes.
        If txtCommand.Text = "" Then txtCommand.Text = GetTempFolder() & "\CBA.JFL"
        MessageBox.Show(Me.StartMasterTemplateConversion(Me.txtCommand.Text).ToString & " Completed")
        Me.Close()

    End Sub

    ''' <summary>
    ''' Returns False without converting when the template is missing and False when the converter
    ''' returns -1; any other result counts as success.
    ''' </summary>
    Private Function StartSingleFeatureXLSProduction(sJFL As String, sJOBCard As String, sTemplateXLSX As String, sFinalXLS As String) As Boolean

        If Not System.IO.File.Exists(sTemplateXLSX) Then Return False

        Dim jflToXLSX As New clsJFLtoIceXLSX
        Dim iIDX As Integer = 0
        lblStatus.Text = "Converting To Single Feature Templated XLSX:" & sTemplateXLSX
        Call pauseForSecs(1)
        iIDX = jflToXLSX.ConvertSingleFeatureJFLtoTemplatedXLS(sJFL, sJOBCard, sFinalXLS, sTemplateXLSX)

        If iIDX = -1 Then Return False

        lblStatus.Text = "Complete OK:" & sFinalXLS
        Call pauseForSecs(1)
        Return True
    End Function
    ''' <summary>
    ''' Writes a temp JFL named after the FOID, overwriting any earlier file of that name. It holds
    ''' the parent record, then every line whose parent-link field equals the FOID when a link field
    ''' name is given, then the job card line, which is written even when empty.
    ''' </summary>
    Private Function MakeSingleAssetJob(sParentLine As String, sFoid As String, sChildformParentFOID As String, sLines As List(Of String), sTempFolder As String, sJobCardLine As String) As String
        Dim sTempJFL As String = sTempFolder & "\" & sFoid & ".JFL"
        Dim sw As New StreamWriter(sTempJFL)
        sw.WriteLine(sParentLine)
        If sChildformParentFOID <> "" Then
            For Each sLine In sLines
                Dim sFoidChild As String = ExtractJSONfield(sChildformParentFOID, sLine)
                If sFoidChild = sFoid Then
                    ' Every _GEOM text in the child line is renamed so child geometry stays apart
                    ' from the parent's.
                    sLine = sLine.Replace("_GEOM", "_CHILDGEOM")
                    sw.WriteLine(sLine)
                End If
            Next
        End If
        sw.WriteLine(sJobCardLine)

        sw.Close()
        Return sTempJFL

    End Function
    ''' <summary>
    ''' Rebuilds a line as JSON pairs each followed by a comma, renaming fields not starting with an
    ''' underscore to Prefix!Field or Prefix!Field-Suffix. For example, prefix Pipe and suffix 2
    ''' turn Depth into Pipe!Depth-2, while _CLASS keeps its name.
    ''' </summary>
    Private Function PrefixJSONFields(sLine As String, sPrefix As String, sSuffix As String) As String
        Dim sTempString As String = ""
        Dim lsFields As List(Of String) = ExtractJSONFieldNames(sLine)
        For Each sFieldName In lsFields
            ' Keep Base JLD fields
            Dim sValue As String = ExtractJSONfield(sFieldName, sLine)
            If Not sFieldName.StartsWith("_") Then
                sFieldName = sPrefix & "!" & sFieldName
                If sSuffix <> "" Then sFieldName = sFieldName & "-" & sSuffix
            End If
            sTempString = sTempString & mkJSONpair(sFieldName, sValue) & ","
        Next
        Return sTempString
    End Function
    ''' <summary>
    ''' Counts lines from index 0 through icnt inclusive that have the same class and whose down
    ''' reference, when matching downstream, or up reference, otherwise, equals sMHref. iMatch is
    ''' ByRef and starts at 6 for downstream, so because the current line counts itself the first
    ''' downstream line gets 7 and the first upstream line gets 1. JobCard gets no suffix.
    ''' </summary>
    Private Function CalcSuffix(sClass As String, sLines As List(Of String), icnt As Integer, ByRef iMatch As Integer, bMatchDown As Boolean, sMHref As String, sUpRef As String, sDnRef As String) As String
        If sClass = "JobCard" Then Return ""
        For icntup As Integer = 0 To icnt
            Dim sLinex As String = sLines(icntup)
            Dim sTestClass As String = ExtractJSONfield("_CLASS", sLinex)
            If sTestClass = sClass Then
                If bMatchDown And (sMHref = ExtractJSONfield(sDnRef, sLinex)) Then iMatch = iMatch + 1
                If Not bMatchDown And (sMHref = ExtractJSONfield(sUpRef, sLinex)) Then iMatch = iMatch + 1
            End If
        Next

        Return iMatch.ToString()

    End Function
    ''' <summary>
    ''' Writes a temp JFL named after sMHref. It holds the parent line prefixed by its class, then
    ''' every line whose up or down reference equals sMHref plus job card lines, each prefixed with
    ''' its class and a CalcSuffix number. Only the parent is written unless both reference field
    ''' names are given.
    ''' </summary>
    Private Function MakeSingleAssetJobPipe(sParentLine As String, sMHref As String, sUpRef As String, sDnRef As String, sLines As List(Of String), sTempFolder As String) As String
        Dim sTempJFL As String = sTempFolder & "\" & sMHref & ".JFL"
        Dim sw As New StreamWriter(sTempJFL)
        Dim sParentClass As String = ExtractJSONfield("_CLASS", sParentLine)
        sParentLine = PrefixJSONFields(sParentLine, sParentClass, "")
        sw.WriteLine(sParentLine)
        If sUpRef <> "" And sDnRef <> "" Then
            Dim itry As Integer = 0
            For Each sLinex In sLines

                Dim sTestClass As String = ExtractJSONfield("_CLASS", sLinex)
                ' A line with no _CLASS but a Name value is treated as the job card, matching the
                ' rule in the single-feature loop.
                If sTestClass = "" And (ExtractJSONfield("Name", sLinex) <> "") Then sTestClass = "JobCard"
                Dim sUpHref As String = ExtractJSONfield(sUpRef, sLinex)
                Dim sDnHref As String = ExtractJSONfield(sDnRef, sLinex)

                If sUpHref = sMHref Or sDnHref = sMHref Or sTestClass = "JobCard" Then
                    ' Has to be an asset line connected to source part
                    Dim iMatch As Integer = 0
                    Dim bMatchDown As Boolean = False
                    If sDnHref = sMHref Then
                        bMatchDown = True
                        ' Downstream suffixes start at 7 while upstream ones start at 1.
                        iMatch = 6
                    End If
                    Dim sSuffix As String = CalcSuffix(sTestClass, sLines, itry, iMatch, bMatchDown, sMHref, sUpRef, sDnRef)
                    sLinex = PrefixJSONFields(sLinex, sTestClass, sSuffix)
                    sw.WriteLine(sLinex)
                End If
                ' itry tracks the line's index so CalcSuffix counts only this line and those
                ' before it.
                itry = itry + 1
            Next
        End If
        sw.Close()
        Return sTempJFL
    End Function
    ''' <summary>
    ''' Copies the file one folder up under the same name, e.g. out\day\A.xlsx also lands as
    ''' out\A.xlsx.
    ''' </summary>
    Private Sub CopyToParentFolder(sFile As String)
        Dim sDir As String = System.IO.Path.GetDirectoryName(sFile)
        sDir = System.IO.Path.GetDirectoryName(sDir)
        Dim sNew As String = sDir + "\" + System.IO.Path.GetFileName(sFile)
        CopyFile(sFile, sNew)
    End Sub
    ''' <summary>
    ''' The filter is field=value terms joined by pipes; True when any term matches, meaning the
    ''' text contains the field name and that field's extracted value equals the value exactly.
    ''' </summary>
    Private Function MatchesMultiFilter(sFilter As String, sJSON As String) As Boolean
        Dim bMatch As Boolean = False
        Dim as1 As String()
        as1 = sFilter.Split("|")
        For Each sType In as1
            Dim sField As String = getCSVField(0, sType, "=")
            Dim sValue As String = getCSVField(1, sType, "=")
            If sJSON.Contains(sField) Then
                If ExtractJSONfield(sField, sJSON) = sValue Then bMatch = True
            End If
        Next
        Return bMatch
    End Function
    ''' <summary>
    ''' A SKIP filter rejects when MatchesMultiFilter matches, -text rejects when the file contains
    ''' the text, +text rejects when the text is absent, and any other filter keeps the file.
    ''' Substring(5) drops SKIP and one separator, e.g. SKIP:Status=Done leaves Status=Done.
    ''' </summary>
    Private Function DoesSingleMatchFilter(sTempSingleAssetJSL As String, sFilter As String) As Boolean
        Dim sSingleAssetJSON As String = System.IO.File.ReadAllText(sTempSingleAssetJSL)
        If sFilter.StartsWith("SKIP") Then
            sFilter = sFilter.Substring(5)
            If MatchesMultiFilter(sFilter, sSingleAssetJSON) Then Return False
        ElseIf sFilter.StartsWith("-") Then
            sFilter = sFilter.Substring(1)
            If sSingleAssetJSON.Contains(sFilter) Then Return False
        ElseIf sFilter.StartsWith("+") Then
            sFilter = sFilter.Substring(1)
            If Not sSingleAssetJSON.Contains(sFilter) Then Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Comma-separated variant: with -a,b the file is kept only if it contains none of the terms,
    ''' with +a,b it is kept if it contains at least one, and an empty filter or one without a sign
    ''' keeps it.
    ''' </summary>
    Private Function DoesSingleMatchFilterNEW(sTempSingleAssetJSL As String, sFilter As String) As Boolean
        Dim sSingleAssetJSON As String = System.IO.File.ReadAllText(sTempSingleAssetJSL)
        If sFilter = "" Then Return True
        Dim listFilters As String() = sFilter.Substring(1).Split(",")
        Dim bRC As Boolean = True
        If sFilter.StartsWith("+") Then
            bRC = False
        End If
        For Each x As String In listFilters
            If sFilter.StartsWith("-") Then
                If sSingleAssetJSON.Contains(x) Then bRC = False
            ElseIf sFilter.StartsWith("+") Then
                If sSingleAssetJSON.Contains(x) Then bRC = True
            End If
        Next
        Return bRC
    End Function
    ''' <summary>
    ''' Builds one templated workbook per JFL record that has a class, a FOID and a template in the
    ''' templates folder. Each record goes with its related lines into a temp JFL, passes an
    ''' optional filter, gets a file name and is rendered into the output folder from field 2.
    ''' Folders and settings come from the company console named in the JFL, or from local defaults
    ''' when none is found.
    ''' </summary>
    Private Sub StartSingleFeatureXLSProductionFromFullURL(sCommand As String)
        Dim sJFL As String = getCSVField(1, sCommand, "|")
        Dim sOutFolder As String = getCSVField(2, sCommand, "|")

        Dim sTempFolder As String = ""
        Dim sTemplatesFolder As String = ""
        Dim sParentAssetIDLineStart As String = ""
        Dim sXLSFILTER As String = ""
        Dim sXLSFILENAME As String = ""
        Dim bPipeTypeLayout As Boolean = False

        Dim iCom As Integer = ToInt(GetConfigSetting("DOCXCOMBINERELATIONS"))

        logtofile("Combine Mode" & iCom)
        ' A positive DOCXCOMBINERELATIONS setting replaces the input with the file returned by
        ' CombineRelations, so every later step reads that file.
        If iCom > 0 Then
            ' Can do pipetype Linking, UP/DN = iCom
            Dim o As New clsSTCfunctions

            sJFL = o.CombineRelations(sJFL, iCom)
            logtofile("NEwsJFL " & sJFL)
        End If
        Dim sMasterCompanyName As String = ExtractMasterCompanyName(sJFL)
        Dim bCopyToParent As Boolean = False
        If sMasterCompanyName = "" Then

            sTempFolder = GetTempFolder()
            sTemplatesFolder = GetMyDaldarixFormsFolder() & "\Templates"
        Else
            sTempFolder = GetMyMasterConsoleRootFolder(sMasterCompanyName) & "\Temp"
            If GetConfigSettingMasterConsole(sMasterCompanyName, "COPYTOPARENT") = "True" Then
                bCopyToParent = True
            End If

            sTemplatesFolder = GetMyMasterConsoleRootFolder(sMasterCompanyName) & "\Forms\Templates"

        End If
        System.IO.Directory.CreateDirectory(sTempFolder)

        Dim lsLines As List(Of String) = ReadAllLines(sJFL)

        Dim sJobCardLine As String = ""
        ' sJobCardLine holds the latest job card seen, so a record only gets a job card that
        ' appears at or before its own line.
        For Each sLine In lsLines
            ' Method to extract a JFL model into XLSX Models
            Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
            Dim sFOID As String = ExtractJSONfield("_FOID", sLine)

            If sClass = "" And (ExtractJSONfield("Name", sLine) <> "") Then sClass = "JobCard"
            If sClass.ToUpper = "JOBCARD" Then sJobCardLine = sLine

            If sClass = "" Or sFOID = "" Then
                Continue For
            End If
            ' Class.XLSX is tried before Class.XLS; a class with neither is skipped.
            Dim sTemplateFile As String = sTemplatesFolder & "\" & sClass & ".XLSX"
            If Not System.IO.File.Exists(sTemplateFile) Then
                sTemplateFile = sTemplatesFolder & "\" & sClass & ".XLS"
            End If

            If Not System.IO.File.Exists(sTemplateFile) Then
                Continue For
            End If

            ' Amend Template name here IF a company XLS template name, otherwise use the convention
            Dim sTempSingleAssetJSL As String = ""

            ' The pipe layout uses local settings and links lines by RPSSRID through UpRef and
            ' DnRef. The other branch reads the child-link field from the company console, trying
            ' the key with a hyphen and then without one.
            If sMasterCompanyName = "" And bPipeTypeLayout = True Then
                ' PIPE CASE ONLY
                sParentAssetIDLineStart = "RPSSRID"  'Always a pipeCONSTANT
                sXLSFILTER = GetConfigSetting("XLSFILTER-" & sClass)
                sXLSFILENAME = (GetConfigSetting("XLSFILENAMEFIELD"))
                Dim sMHRef As String = ExtractJSONfield(sParentAssetIDLineStart, sLine)
                sTempSingleAssetJSL = MakeSingleAssetJobPipe(sLine, sMHRef, "UpRef", "DnRef", lsLines, sTempFolder)
            Else
                ' ONE LINER ONLY
                sParentAssetIDLineStart = GetConfigSettingMasterConsole(sMasterCompanyName, "XLSCHILDFORMPARENTFIELD-" & sClass)
                If sParentAssetIDLineStart = "" Then sParentAssetIDLineStart = GetConfigSettingMasterConsole(sMasterCompanyName, "XLSCHILDFORMPARENTFIELD" & (sClass))
                sXLSFILTER = GetConfigSettingMasterConsole(sMasterCompanyName, "XLSFILTER-" & sClass)
                sXLSFILENAME = (GetConfigSettingMasterConsole(sMasterCompanyName, "XLSFILENAMEFIELD"))
                sTempSingleAssetJSL = MakeSingleAssetJob(sLine, sFOID, sParentAssetIDLineStart, lsLines, sTempFolder, sJobCardLine)
            End If

            ' The filter tests the whole temp file text, so child and job card lines count as well
            ' as the record itself.
            If sXLSFILTER <> "" And Not DoesSingleMatchFilter(sTempSingleAssetJSL, sXLSFILTER) Then
                Continue For
            End If

            Dim sFinalFOID As String = sFOID
            ' With a file-name field of Tag the file is named by the record's Tag value; with Tag+
            ' it becomes Tag-FOID, e.g. P12-77.xlsx. If the field is empty, the FOID is used.
            If sXLSFILENAME <> "" Then
                ' Get a special field field maybe joined with (+) outside if true
                Dim sFilenameField = sXLSFILENAME.Replace("+", "")
                If ExtractJSONfield(sFilenameField, sLine) <> "" Then
                    sFinalFOID = ExtractJSONfield(sFilenameField, sLine)
                    If sXLSFILENAME.EndsWith("+") Then
                        sFinalFOID = sFinalFOID & "-" & sFOID
                    End If
                End If
            End If

            ' Keep a named file - Single Assets are nicknames FOIDs
            Dim sFile As String = sOutFolder & "\" & sFinalFOID & ".xlsx"

            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sFile))

            Dim bRC1 As Boolean = StartSingleFeatureXLSProduction(sTempSingleAssetJSL, sJobCardLine, sTemplateFile, sFile)

            If bRC1 = True Then
                If bCopyToParent = True Then Call CopyToParentFolder(sFile)
            Else
                ' On failure the .mrk file beside the current input path is deleted; that is the
                ' combined file when relations were combined.
                DeleteFile(System.IO.Path.ChangeExtension(sJFL, ".mrk"))
            End If

        Next


    End Sub


    ''' <summary>
    ''' Runs single feature production once on fixed paths with no job card, then closes the form.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' Test method to do a single asset XLS Production
        Dim sTemplate As String = "C:\daldarix\MasterConsoleData\BELMETO DaldaRix\Forms\Templates\Signal Inspection.xls"
        Dim sJFL As String = "C:\daldarix\MasterConsoleData\BELMETO DaldaRix\TransferQueue\exports\Job123.JFL"
        Dim sFinal As String = "C:\daldarix\MasterConsoleData\BELMETO DaldaRix\TransferQueue\exports\MMMdd\Signal ABC.xlsx"
        sJFL = "C:\daldarix\MasterConsoleData\BELMETO DaldaRix\TransferQueue\Inbox\Dalrano1.JFL"
        StartSingleFeatureXLSProduction(sJFL, "", sTemplate, sFinal)
        Me.Close()
    End Sub

    ''' <summary>
    ''' One network line's TID and parsed points, built in StartQAConversion and read by
    ''' FindBestTrackAlign2.
    ''' </summary>
    Public Class clsNetwork
        Public sID As String
        Public pts As New List(Of pelritoMaths.dPT3d)
    End Class
End Class
