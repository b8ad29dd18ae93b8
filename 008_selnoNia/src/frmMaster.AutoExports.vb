Imports pelrito

Partial Public Class frmMaster
    Inherits Form

#Region "Globals"


#End Region
#Region "Exports"
    ''' <summary>
    ''' Copies the fixed-name workbook IISGEN.XLSX to "&lt;template&gt;-&lt;ddMMMHH&gt;.XLSX" in the
    ''' same folder, and the JFL to "Legacy\IISGEN-&lt;ddMMMHH&gt;.JFL" beside the JFL. It then
    ''' emails the workbook copy when a recipient is configured. The stamp only goes down to the
    ''' hour, so two runs in the same hour produce the same backup names.
    ''' </summary>
    Private Sub BackupJFL(sCompany As String, sJFL As String, sExportFolder As String, sExportTempate As String)
        Dim sSourceXLS As String = sExportFolder & "\" & "IISGEN.XLSX"
        Dim sBackupXLS As String = sExportFolder & "\" & sExportTempate & "-" & Date.Now.ToString("ddMMMHH") & ".XLSX"
        pelritoUtils.CopyFile(sSourceXLS, sBackupXLS)
        Dim sBackupJFL As String = System.IO.Path.GetDirectoryName(sJFL) & "\Legacy\IISGEN-" & Date.Now.ToString("ddMMMHH") & ".JFL"
        ' The Legacy folder may not exist yet, so it is created before the copy. CreateDirectory
        ' does nothing when the folder is already there.
        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sBackupJFL))
        pelritoUtils.CopyFile(sJFL, sBackupJFL)

        'auto email it
        Dim sEMail As String = pelritoUtils.GetConfigSettingMasterConsole(sCompany, "SENDXLSEMAIL")
        ' Default subject for ordinary templates. INTERNAL templates replace both the subject and
        ' the recipient below.
        Dim sSubject As String = "Automated report attached"
        ' For templates whose name contains INTERNAL, the recipient comes from
        ' SENDXLSEMAILINTERNAL instead, even if that setting is empty. The subject counts the
        ' lines of the backup JFL that carry a non-empty _GEOM field. For example, 40 lines of
        ' which 37 have geometry give "contains 37 raw measurments".
        If (sExportTempate.Contains("INTERNAL")) Then
            sEMail = pelritoUtils.GetConfigSettingMasterConsole(sCompany, "SENDXLSEMAILINTERNAL")
            Dim sJFLlines As String() = IO.File.ReadAllLines(sBackupJFL)
            Dim iRMs = 0
            For Each sLine As String In sJFLlines
                If (pelritoUtils.ExtractJSONfield("_GEOM", sLine) <> "") Then iRMs += 1
            Next
            sSubject = "Automated report contains " & iRMs.ToString() & " raw measurments"
        End If

        ' An empty recipient skips the email entirely. Progress is logged only when SendEmailNow
        ' reports success.
        If (sEMail <> "") Then
            If SendEmailNow(sEMail, "K-Portal Automated Admin Report", sSubject, sBackupXLS) Then
                AddProgress("Admin Report Email Sent")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sends one JFL to the exporter matching its format keyword. The redirects for both helper app
    ''' folders are refreshed first, and the company's DOCXSUFFIX is copied into the general config
    ''' settings before any branch runs. A format that matches no Case does nothing.
    ''' </summary>
    Private Sub AutoExportSingleFile(sCompany As String, sJFL As String, sExportFolder As String, sExportFormat As String)
        UpdateRedirect(pelritoUtils.getAppPath() & "\xlsApp", sCompany)
        UpdateRedirect(pelritoUtils.getAppPath() & "\docApp", sCompany)
        Dim sSheetTempate As String = "" 'fixes problem where it does SHEETS,IISInspection after doing SHEETS,IISMopup
        Dim sDocxSuffix = pelritoUtils.GetConfigSettingMasterConsole(sCompany, "DOCXSUFFIX")
        pelritoUtils.SetConfigSetting("DOCXSUFFIX", sDocxSuffix)
        'get default from Template
        If sExportFormat = "SHEETS" Then
            ' "SHEETS" is replaced by whatever GuessExportFormat derives from the export folder.
            ' The result then goes through the same XLS parsing below, so it may come back as
            ' "XLS,<template>".
            sExportFormat = GuessExportFormat(sExportFolder)
        End If
        ' Splits an "XLS,<template>" definition, e.g. "XLS,IISMopup": field 1 (zero-based) becomes
        ' the sheet template and the format becomes plain "XLS". The template variable starts
        ' empty on every call, so a template never carries over from a previous export.
        If sExportFormat.StartsWith("XLS,") Then
            sSheetTempate = pelritoUtils.getCSVField(1, sExportFormat, ",")
            sExportFormat = "XLS"
        End If
        Select Case sExportFormat.ToUpper
            Case "XLSSHEETS"
                Dim sApp As String = pelritoUtils.getAppPath() & "\xlsApp\" & "synoTec.exe"
                ' The helper exe takes a single pipe-delimited argument: format|JFL path|export
                ' folder.
                Dim sCommand = sExportFormat & "|" & sJFL & "|" & sExportFolder
                Debug.Print(sCommand)
                pelritoUtils.StartNewApp(sApp, sCommand, True, True, False)

            Case "DOCSHEETS"
                Dim sDocxApp = pelritoUtils.getAppPath() & "\docApp\" & "JFLtoDOCXtestContainer.exe"
                Dim sDocCommand = sExportFormat & "|" & sJFL & "|" & sExportFolder
                Debug.Print(sDocCommand)
                pelritoUtils.StartNewApp(sDocxApp, sDocCommand, True, True, False)

            Case "SHP"
                ' The job header is the JFL's first line. User and emailto are read from it to
                ' address the completion email.
                Dim sJob = GetSpecifedJobHeader(sJFL)
                Dim sUser = pelritoUtils.ExtractJSONfield("User", sJob)
                Dim email = pelritoUtils.ExtractJSONfield("emailto", sJob)

                ' The shapefile output goes into a subfolder of the export folder named after the
                ' JFL without its extension.
                Dim sFile As String = ConvertToZippedSHP(sCompany, sJFL, sExportFolder & "\" & System.IO.Path.GetFileNameWithoutExtension(sJFL))
                'email result
                If sFile <> "" And email <> "" Then
                    Dim sSubject = "User '" & sUser & "' has completed job '" & System.IO.Path.GetFileNameWithoutExtension(sJFL) & "'"
                    CreateEmailMessage(_sMasterConsoleDataFolder, email, "K-Portal Job Conversion", sSubject, sFile)
                End If

            Case "HMD"
                CreateHMDBundle(sJFL, sExportFolder)

            Case "XLS"
                Dim sXLSAPP = pelritoUtils.getAppPath() & "\xlsApp\" & "synoTec.exe"
                ' For XLS the sheet template takes the format's place in the first slot of the
                ' pipe-delimited command.
                Dim sXLSCommand = sSheetTempate & "|" & sJFL & "|" & sExportFolder
                Debug.Print(sXLSCommand)
                pelritoUtils.StartNewApp(sXLSAPP, sXLSCommand, True, True, False)
                ' BackupJFL expects the helper to have left IISGEN.XLSX in the export folder. It
                ' uses the template name to build the backup name and to decide whether the email
                ' is the internal variant.
                BackupJFL(sCompany, sJFL, sExportFolder, sSheetTempate)
            Case "GEOJSON"
                Dim jfltogeojoson As New JFLtoASCII()
                ' Writes "<name>.geoJSON" next to the other exports, named after the JFL.
                jfltogeojoson.ConvertJFLtogeoJSON(sJFL, sExportFolder & "\" & System.IO.Path.GetFileNameWithoutExtension(sJFL) & ".geoJSON")
        End Select
    End Sub
    ''' <summary>
    ''' Writes a sibling .mrk file holding the current standard date, e.g. pushed\Job1.JFL gives
    ''' pushed\Job1.mrk. AutoGenerateExports writes it just before exporting each file.
    ''' </summary>
    Private Sub CreateMRKFile(sJFL As String)
        Dim sMRK = IO.Path.ChangeExtension(sJFL, ".mrk")
        System.IO.File.WriteAllText(sMRK, pelritoUtils.StandardDate(Date.Now, True))
    End Sub
    ''' <summary>
    ''' sExportDef is "format,foldertype". Only field 0 reaches AutoExportSingleFile as the format,
    ''' so an "XLS,&lt;template&gt;" pair cannot be passed through this path.
    ''' </summary>
    Private Sub AutoGenerateExports(sAccount As String, sLocalRoot As String, sExportDef As String) 'for export processing
        Dim sExportFormat = pelritoUtils.getCSVField(0, sExportDef, ",")
        Dim sExportFolderType = pelritoUtils.getCSVField(1, sExportDef, ",")

        ' Strips the first "K-" from the account, e.g. "K-XYZ" becomes "XYZ". The result is the
        ' key for all company config lookups.
        Dim sCompany As String = pelritoUtils.ReplaceFirst(sAccount, "K-", "")

        Dim sPushedFolder = sLocalRoot & "\TransferQueue" & "\pushed"
        Dim sExportFolder = sLocalRoot & "\TransferQueue" & "\exports"
        ' With "DDMMMYYYY" the exports go into a dated subfolder. The format string actually gives
        ' a two-digit year (day, month abbreviation, two-digit year).
        If sExportFolderType = "DDMMMYYYY" Then
            sExportFolder = sExportFolder & "\" & Date.Now.ToString("ddMMMyy")
        End If

        ' The export folder is created even when there is nothing to process. The method returns
        ' only after this, if the pushed folder is missing.
        System.IO.Directory.CreateDirectory(sExportFolder)

        If Not (System.IO.Directory.Exists(sPushedFolder)) Then
            Exit Sub
        End If

        Dim sJFLs As String() = IO.Directory.GetFiles(sPushedFolder, "*.JFL")
        For Each sJFL As String In sJFLs
            ' Only .JFL files that isNewFile accepts are exported. The mark file is written before
            ' the export starts.
            If Not isNewFile(sJFL) Then
                Continue For
            End If
            Dim sExportSubFolder = sExportFolder & "\" & System.IO.Path.GetFileNameWithoutExtension(sJFL) & sExportFolder

            CreateMRKFile(sJFL)
            ' Every file in this run goes into the same export folder, not into a per-file
            ' subfolder.
            AutoExportSingleFile(sCompany, sJFL, sExportFolder, sExportFormat)
        Next


    End Sub
#End Region

#Region "Processing"

    ''' <summary>
    ''' Runs the same query against the point, line and area tables in that order, filling the
    ''' &lt;TABLE&gt; placeholder each time. Each result goes into a temporary JFL in the target's
    ''' folder. The non-empty temporary files are then concatenated into sJFL, which is overwritten.
    ''' Returns the total line count, e.g. 5 point + 0 line + 2 area lines give 7, or -1 as soon as
    ''' any query reports a negative result.
    ''' </summary>
    Public Function RebuildJFLfrom3Tables(c As clsJFLtoPostGIS, sConnectionSettings As String, sQuery As String, sJFL As String) As Integer 'runs SQL on each table, creating Points.JFL, Lines.JFL and Areas.JFL
        Dim sPointTable As String = "kglobal.tblAsset"
        Dim sLineTable As String = "kglobal.tblAsset_line"
        Dim sAreaTable As String = "kglobal.tblAsset_area"

        Dim iResultsPoint = c.RebuildJFLfromPostGISDBquery(
                sConnectionSettings,
                sPointTable, "MXTrial", sQuery.Replace("<TABLE>", sPointTable),
                IO.Path.GetDirectoryName(sJFL) & "\Points.JFL")
        ' An early -1 leaves sJFL untouched. Temporary files already written are not deleted on
        ' this path.
        If iResultsPoint < 0 Then Return -1

        Dim iResultsLine = c.RebuildJFLfromPostGISDBquery(
                sConnectionSettings,
                sLineTable, "MXTrial", sQuery.Replace("<TABLE>", sLineTable),
                IO.Path.GetDirectoryName(sJFL) & "\Lines.JFL")
        If iResultsLine < 0 Then Return -1

        Dim iResultsArea = c.RebuildJFLfromPostGISDBquery(
                sConnectionSettings,
                sAreaTable, "MXTrial", sQuery.Replace("<TABLE>", sAreaTable),
                IO.Path.GetDirectoryName(sJFL) & "\Areas.JFL")
        If iResultsArea < 0 Then Return -1

        Dim sAllJFLs As New List(Of String)
        ' Empty temporary files contribute nothing. Point lines come first, then lines, then
        ' areas, which fixes the output order.
        If pelritoUtils.GetFileLength(IO.Path.GetDirectoryName(sJFL) & "\Points.JFL") > 0 Then
            Dim sPointJFLs As String() = IO.File.ReadAllLines(IO.Path.GetDirectoryName(sJFL) & "\Points.JFL")
            sAllJFLs.AddRange(sPointJFLs)
        End If
        If pelritoUtils.GetFileLength(IO.Path.GetDirectoryName(sJFL) & "\Lines.JFL") > 0 Then
            Dim sLineJFLs As String() = IO.File.ReadAllLines(IO.Path.GetDirectoryName(sJFL) & "\Lines.JFL")
            sAllJFLs.AddRange(sLineJFLs)
        End If
        If pelritoUtils.GetFileLength(IO.Path.GetDirectoryName(sJFL) & "\Areas.JFL") > 0 Then
            Dim sAreaJFLs As String() = IO.File.ReadAllLines(IO.Path.GetDirectoryName(sJFL) & "\Areas.JFL")
            sAllJFLs.AddRange(sAreaJFLs)
        End If

        ' When all three results are empty, sJFL is still rewritten as an empty file and the
        ' return value is 0.
        IO.File.WriteAllLines(sJFL, sAllJFLs.ToArray())

        ' The temporary files are removed only after the combined file has been written.
        pelritoUtils.DeleteFile(IO.Path.GetDirectoryName(sJFL) & "\Points.JFL")
        pelritoUtils.DeleteFile(IO.Path.GetDirectoryName(sJFL) & "\Lines.JFL")
        pelritoUtils.DeleteFile(IO.Path.GetDirectoryName(sJFL) & "\Areas.JFL")
        Return sAllJFLs.Count
    End Function
    ''' <summary>
    ''' Rewrites the JFL in place, passing each line through mkForceDaldarixJSON. The line count and
    ''' order stay the same.
    ''' </summary>
    Private Function mkForceJFLtoDaldarixJSON(sJFL As String)
        Dim sJFLs As String() = IO.File.ReadAllLines(sJFL)
        Dim sNewJFLs As New List(Of String)

        For Each sJFLline As String In sJFLs
            sNewJFLs.Add(pelritoUtils.mkForceDaldarixJSON(sJFLline))
        Next

        IO.File.WriteAllLines(sJFL, sNewJFLs.ToArray())
    End Function
#Region "Querying"
    ''' <summary>
    ''' Steps a station name by iDir and returns "" when no valid neighbour name exists. For names
    ''' like "AB-12", where the third character is a dash, the number after the dash moves by
    ''' iDir*3: "AB-12" with iDir 1 gives "AB-15". Otherwise all digits are gathered and moved by
    ''' iDir, then substituted back: "RO07" with iDir 1 gives "RO8".
    ''' </summary>
    Private Function AlterRO(sOriginal As String, iDir As Integer) As String
        Dim sNew As String = ""

        ' AndAlso keeps Substring from running on strings of three characters or fewer. Such names
        ' fall through to the digit path.
        If (sOriginal.Length > 3) AndAlso (sOriginal.Substring(2, 1) = "-") Then
            Dim iNum As Integer = pelritoUtils.ToInt(sOriginal.Substring(3))
            iNum += iDir * 3
            If (iNum < 0) Then Return ""
            sNew = sOriginal.Substring(0, 3) & iNum.ToString()
            Return sNew
        End If

        Dim sNumString = ""
        For i = 0 To sOriginal.Length - 1
            Dim s As String = sOriginal.Substring(i, 1)
            Dim outVal As Integer = 0
            If Integer.TryParse(s, outVal) Then
                sNumString = sNumString & s
            End If
        Next
        ' A name with no digits has no neighbours, so "" is returned and FindError then finds
        ' nothing.
        If sNumString = "" Then Return ""
        Dim iNumV3 = pelritoUtils.ToInt(sNumString)
        iNumV3 += iDir
        ' Negative neighbour numbers are treated as not existing.
        If (iNumV3 < 0) Then Return ""
        sNew = sOriginal.Replace(sNumString, iNumV3.ToString())
        Return sNew
    End Function

    ''' <summary>
    ''' Finds the last CSV row whose first field equals the station and the last JFL line whose
    ''' m_StationName equals it. Returns the CSV height (field 3) minus the JFL's Z+dH, formatted to
    ''' three decimals. For example, CSV 10.500 against Z 10.200 and dH 0.100 gives "0.200". Returns
    ''' "" when either side is missing.
    ''' </summary>
    Private Function FindError(sROToFind As String, sJFLlines() As String, sCSVlines() As String) As String
        Dim sCSVline = ""
        Dim sJFLline = ""
        For Each sLine In sCSVlines
            If pelritoUtils.getCSVField(0, sLine, ",") = sROToFind Then
                sCSVline = sLine

            End If
        Next
        For Each sLine In sJFLlines
            If pelritoUtils.ExtractJSONfield("m_StationName", sLine) = sROToFind Then
                sJFLline = sLine
            End If
        Next
        If (sCSVline = "") Or (sJFLline = "") Then Return ""

        'get height error
        Dim sJFLHeight As String = pelritoUtils.ToDouble(pelritoUtils.ExtractJSONfield("Z", sJFLline)) + pelritoUtils.ToDouble(pelritoUtils.ExtractJSONfield("dH", sJFLline))
        Dim sCSVheight As String = pelritoUtils.getCSVFieldN(3, sCSVline, ",")
        Dim dError As Double = sCSVheight - sJFLHeight
        Return dError.ToString("0.000")
    End Function
    ''' <summary>
    ''' Estimates a height offset for a station that has none by looking for the nearest neighbour
    ''' below (up to 10 steps) and above (up to 12 steps) that FindError can measure. For dash-style
    ''' names each step is 3 numbers. If both are found the result is their average, e.g. 0.200 and
    ''' 0.300 give 0.250. If only one is found, that value is used.
    ''' </summary>
    Private Function InterpoltatedHError(sRO As String, sJFLlines() As String, sCSVlines() As String) As Double
        'search down
        Dim sLowerError = ""
        Dim sHigherError = ""
        For i = -1 To -10 Step -1
            Dim sSearchRO = AlterRO(sRO, i)
            sLowerError = FindError(sSearchRO, sJFLlines, sCSVlines)
            If sLowerError <> "" Then
                Exit For
            End If
        Next

        'search up
        For i = 1 To 12 Step 1
            Dim sSearchRO = AlterRO(sRO, i)
            sHigherError = FindError(sSearchRO, sJFLlines, sCSVlines)
            If sHigherError <> "" Then
                Exit For
            End If
        Next

        'interpolate
        If sLowerError = "" And sHigherError <> "" Then
            Return pelritoUtils.ToDouble(sHigherError)
        End If
        If sHigherError = "" And sLowerError <> "" Then
            Return pelritoUtils.ToDouble(sLowerError)
        End If
        Return (pelritoUtils.ToDouble(sLowerError) + pelritoUtils.ToDouble(sHigherError)) / 2
    End Function
    ''' <summary>
    ''' For each CSV row (station, X, Y, Z in fields 0 to 3) whose station is not in the JFL,
    ''' appends a TotalStationReading line with an interpolated dH. The JFL lines are read once at
    ''' the start. Appended lines therefore neither count as existing for later rows nor serve as
    ''' interpolation neighbours, so duplicate CSV stations are each appended.
    ''' </summary>
    Private Sub InsertMissingData(sJFL As String, sCSV As String)
        Dim sCSVlines As String() = IO.File.ReadAllLines(sCSV)
        Dim sJFLs As String() = IO.File.ReadAllLines(sJFL)

        For Each sCSVline As String In sCSVlines
            Dim station = pelritoUtils.getCSVField(0, sCSVline, ",")
            Dim bFound = False
            For Each sjflline In sJFLs
                Dim stationJFL = pelritoUtils.ExtractJSONfield("m_StationName", sjflline)
                If station = stationJFL Then
                    bFound = True
                End If
            Next

            If Not bFound Then 'Insert a new node
                'compute dH from nearby nodes
                Dim idH = InterpoltatedHError(station, sJFLs, sCSVlines)

                'write new JFL Line
                Dim sJFLnode As String = "{"
                sJFLnode = sJFLnode & "_CLASS:""TotalStationReading"","
                ' _FOID is the station plus today's yyyyMMdd, so the same station inserted on
                ' another day gets a different id.
                sJFLnode = sJFLnode & pelritoUtils.mkJSONpair("_FOID", station & "-" & Date.Now.ToString("yyyyMMdd")) & ","
                sJFLnode = sJFLnode & pelritoUtils.mkJSONpair("m_StationName", station) & ","
                sJFLnode = sJFLnode & pelritoUtils.mkJSONpair("X", pelritoUtils.getCSVField(1, sCSVline, ",")) & ","
                sJFLnode = sJFLnode & pelritoUtils.mkJSONpair("Y", pelritoUtils.getCSVField(2, sCSVline, ",")) & ","
                sJFLnode = sJFLnode & pelritoUtils.mkJSONpair("dH", idH.ToString("0.000")) & ","
                sJFLnode = sJFLnode & pelritoUtils.mkJSONpair("Z", pelritoUtils.getCSVField(3, sCSVline, ",")) & "},"
                IO.File.AppendAllText(sJFL, sJFLnode & Environment.NewLine)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Appends CSV stations missing from the JFL with zero dE, dN and dH and the CSV's X, Y, Z. The
    ''' caller runs this before InsertMissingData, which re-reads the file, so a station present in
    ''' both CSVs is added only once, from the manual one.
    ''' </summary>
    Private Sub InsertManualData(sJFL As String, sCSV As String)
        Dim sCSVlines As String() = IO.File.ReadAllLines(sCSV)
        Dim sJFLs As String() = IO.File.ReadAllLines(sJFL)

        For Each sCSVline As String In sCSVlines
            Dim station = pelritoUtils.getCSVField(0, sCSVline, ",")
            Dim bFound = False
            For Each sjflline In sJFLs
                Dim stationJFL = pelritoUtils.ExtractJSONfield("m_StationName", sjflline)
                If station = stationJFL Then
                    bFound = True
                End If
            Next

            If Not bFound Then 'Insert a new node
                'write new JFL Line
                Dim sJFLnode As String = "{"
                sJFLnode = sJFLnode & "_CLASS:""TotalStationReading"","
                sJFLnode = sJFLnode & pelritoUtils.mkJSONpair("_FOID", station & "-" & Date.Now.ToString("yyyyMMdd")) & ","
                sJFLnode = sJFLnode & pelritoUtils.mkJSONpair("m_StationName", station) & ","
                sJFLnode = sJFLnode & pelritoUtils.mkJSONpair("X", pelritoUtils.getCSVField(1, sCSVline, ",")) & ","
                sJFLnode = sJFLnode & pelritoUtils.mkJSONpair("Y", pelritoUtils.getCSVField(2, sCSVline, ",")) & ","
                sJFLnode = sJFLnode & pelritoUtils.mkJSONpair("dE", "0.000") & ","
                sJFLnode = sJFLnode & pelritoUtils.mkJSONpair("dN", "0.000") & ","
                sJFLnode = sJFLnode & pelritoUtils.mkJSONpair("dH", "0.000") & ","
                sJFLnode = sJFLnode & pelritoUtils.mkJSONpair("Z", pelritoUtils.getCSVField(3, sCSVline, ",")) & "},"
                IO.File.AppendAllText(sJFL, sJFLnode & Environment.NewLine)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Flattens a child-query JFL into the parent JSON line. For each class the child file
    ''' contains, the nth child line of that class (counting from 1) has every field copied into the
    ''' parent as "&lt;class&gt;-&lt;n&gt;-&lt;field&gt;". For example, two Valve lines with a Size
    ''' field become Valve-1-Size and Valve-2-Size. A missing child file returns the parent
    ''' unchanged.
    ''' </summary>
    Private Function CombineResults(sOriginalJSON As String, sChildResults As String) As String
        Dim sOK = sOriginalJSON
        If Not (IO.File.Exists(sChildResults)) Then Return sOK
        Dim sChildJFLs = IO.File.ReadAllLines(sChildResults)

        Dim exporthelper As New ExportHelper()
        Dim lClasses = exporthelper.ExtractClassList(sChildResults) 'use this to move old data to new data

        Dim sRebuild = "" 'Rebuild existing node
        'finally combine data
        For Each cls As ExportHelper.ClassSummaryType In lClasses
            ' Numbering restarts at 1 for each class, so different classes can share index numbers
            ' without clashing field names.
            Dim iCount = 1
            For Each theClass In sChildJFLs
                'get classes
                Dim sClass = pelritoUtils.ExtractJSONfield("_CLASS", theClass)
                'get replace fields
                If sClass = cls.sClass Then
                    Dim sFields = pelritoUtils.ExtractJSONFieldNames(theClass)
                    For Each sField In sFields
                        Dim sValue = pelritoUtils.ExtractJSONfield(sField, theClass)
                        Dim sNewfield As String = sClass & "-" & iCount.ToString() & "-" & sField
                        sOK = pelritoUtils.UpdateJSONField(sNewfield, sValue, sOK)
                    Next
                    iCount += 1
                End If
            Next
        Next

        Return sOK
    End Function
    ''' <summary>
    ''' For each JFL line, looks up a child query for its _CLASS under CHILDQUERY-&lt;class&gt; or,
    ''' failing that, CHILDQUERY_&lt;class&gt;. It runs the query for that line's FOID and merges
    ''' any rows back into the line. Lines without a query, or with no child rows, are kept
    ''' unchanged. The file is rewritten only when at least one line was merged.
    ''' </summary>
    Private Sub ImportChildData(sJFL As String, sCompany As String, c As clsJFLtoPostGIS, sConnectionSettings As String)
        If IO.File.Exists(sJFL) Then
            Dim sAllJFLs As String() = IO.File.ReadAllLines(sJFL)
            Dim sAllNewJFL As New List(Of String)
            Dim iCount = 0
            For Each sJFLLine In sAllJFLs
                Dim sNewLine = "" 'default - not found join
                Dim sClass = pelritoUtils.ExtractJSONfield("_CLASS", sJFLLine)
                Dim sFOID = pelritoUtils.ExtractJSONfield("_FOID", sJFLLine)
                Dim sChildQuery = pelritoUtils.GetConfigSettingMasterConsole(sCompany, "CHILDQUERY-" & sClass)
                If sChildQuery = "" Then
                    sChildQuery = pelritoUtils.GetConfigSettingMasterConsole(sCompany, "CHILDQUERY_" & sClass)
                End If

                If sChildQuery <> "" Then
                    'fix variables 
                    sChildQuery = sChildQuery.Replace("<COMPANY>", sCompany.Replace("'", "''"))
                    sChildQuery = sChildQuery.Replace("<FOID>", sFOID.Replace("'", "''"))

                    ' One results file is shared by every line and is overwritten by each query.
                    ' Because merging happens straight after each query, one line's child rows
                    ' never reach another line.
                    Dim sChildResults = IO.Path.GetDirectoryName(sJFL) & "\IIS-ChildQuery.JFL"
                    Dim res = RebuildJFLfrom3Tables(c,
                           sConnectionSettings,
                           sChildQuery,
                           sChildResults)

                    If (res > 0) Then 'combine results
                        sJFLLine = CombineResults(sJFLLine, sChildResults) 'does move to new style
                        iCount += 1
                    End If
                End If

                'append result to list
                sAllNewJFL.Add(sJFLLine)
            Next

            If iCount > 0 Then
                IO.File.WriteAllLines(sJFL, sAllNewJFL.ToArray)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds Temp\IISGEN.JFL from the hosted database for one company, post-processes it, copies
    ''' company settings into the general config and hands it to AutoExportSingleFile. The full
    ''' sExportDef is passed on, so "XLS,&lt;template&gt;" definitions work here. sFilter "JUSTFIX"
    ''' only repairs the existing file. "" or "MOPUP" add no SQL. Any other value is appended to the
    ''' WHERE clause.
    ''' </summary>
    Private Sub AutoGenerateExportsFromDB(sAccount As String, sLocalRoot As String, sExportDef As String, sFilter As String, sPortalUser As String) 'for export processing T7exports
        Dim c As New clsJFLtoPostGIS()
        IO.Directory.CreateDirectory(sLocalRoot & "\Temp")

        Dim sJFL As String = sLocalRoot & "\Temp\" & "IISGEN.JFL"

        Dim sCompany As String = pelritoUtils.ReplaceFirst(sAccount, "K-", "")

        ' JUSTFIX works on the IISGEN.JFL left by an earlier run. No query is made and nothing is
        ' exported.
        If sFilter = "JUSTFIX" Then
            FixSTC25Links(sJFL) 'to fix logjam
            Exit Sub
        End If

        'overrides
        Dim sGPSProjection As String = pelritoUtils.GetConfigSettingMasterConsole(sCompany, "GPSPROJECTION")
        If sGPSProjection = "" Then sGPSProjection = "OSGB"

        Dim sCombineRelations As String = pelritoUtils.GetConfigSettingMasterConsole(sCompany, "DOCXCOMBINERELATIONS")
        If sCombineRelations = "" Then sCombineRelations = "0"

        Dim sKey1 As String = pelritoUtils.GetConfigSettingMasterConsole(sCompany, "STATICCARTOKEY1")
        Dim sKey2 As String = pelritoUtils.GetConfigSettingMasterConsole(sCompany, "STATICCARTOKEY2")
        Dim sKey3 As String = pelritoUtils.GetConfigSettingMasterConsole(sCompany, "STATICCARTOKEY3")

        Dim sWriteCartoXML As String = pelritoUtils.GetConfigSettingMasterConsole(sCompany, "CARTOREQ")
        Dim sCompanyToken As String = pelritoUtils.GetConfigSettingMasterConsole(sCompany, "COMPANYTOKEN")

        Dim sSRID As String = pelritoUtils.GetConfigSettingMasterConsole(sCompany, "SRID")


        Dim sSLQCONNECTIONSETTINGS As String = sLocalRoot & "\KportalHostedPostGIS.postgisconnection"

        ' The first geometry column is transformed to the configured SRID when one is set, e.g.
        ' SRID 4326 gives ST_AsText(ST_Transform(geom,4326)). The llgeom column is always the
        ' untransformed geometry.
        Dim sLatLongGeom As String = "ST_AsText(geom)"
        If sSRID <> "" Then
            sLatLongGeom = "ST_AsText(ST_Transform(geom," & sSRID & "))"
        End If
        ' <TABLE> stays in the query until RebuildJFLfrom3Tables fills it per table. The company
        ' is quote-doubled to keep it inside its literal.
        Dim sQuery As String = "Select foid," & sLatLongGeom & ",ST_AsText(geom) As llgeom,featclass,company,fielduser,project,jobname,json,inspectjson FROM <TABLE> WHERE company ='" & sCompany.Replace("'", "''") & "'"
        If _bIncludekCapDateInQuery Then
            ' The kcapdate column is inserted just before json, so it only takes effect while the
            ' select list contains ",json,".
            sQuery = sQuery.Replace(",json,", ",kcapdate,json,")
        End If
        If _bForceSafeSRID Then
            sQuery = sQuery & " AND ST_SRID(geom)>0"
        End If

        ' MOPUP and an empty filter deliberately leave the query as is. MOPUP's pruning happens
        ' after the query instead.
        If sFilter = "MOPUP" Or sFilter = "" Then

        ElseIf sFilter <> "" Then ' other filters - for recurring exports ('Nightly export') - can be any SQL AND condition
            'replace date values
            sFilter = sFilter.Replace("<YYYYMMDD>", Date.Now.ToString("yyyyMMdd"))
            sFilter = sFilter.Replace("<YYYYMMDD-1>", Date.Now.AddDays(-1).ToString("yyyyMMdd"))
            sQuery = sQuery & " " & sFilter
        End If

        Dim sFormsFolder = sLocalRoot & "\Forms"

        Dim res = RebuildJFLfrom3Tables(c,
                         sSLQCONNECTIONSETTINGS,
                         sQuery, sJFL)
        ' A failed query or one returning zero lines ends the run here with no export.
        If res > 0 Then
            If _bCleanQueryResults Then
                'remove shit tag
                RemoveShit(sJFL)
            End If

            ' The lines are normalised before any inserts, pruning or child merging, so those
            ' steps work on the converted form.
            mkForceJFLtoDaldarixJSON(sJFL)


            'now add manual and known data to the JFL
            If sCompany = "K4D" Then
                'insert manual data
                InsertManualData(sJFL, sLocalRoot & "\Forms\Templates\Manual.csv")

                'Insert worked data from NoDigitisation
                InsertMissingData(sJFL, sLocalRoot & "\Forms\Templates\KnownData.csv")
            End If

            'remove files already exported
            If sFilter = "MOPUP" Then
                ' Only an exact, case-sensitive "True" enables the dud-report cleanup.
                ' PERFORMCHILDQUERY below is compared case-insensitively.
                Dim sValidateCartoMap = pelritoUtils.GetConfigSettingMasterConsole(sCompany, "VALIDATECARTOMAP")

                If sValidateCartoMap = "True" Then
                    RemoveDudReports(sLocalRoot & "\DesktopData\ImageLibrary", sLocalRoot & "\TransferQueue\exports")
                End If

                ' Removes lines already present in earlier exports, then applies the same link
                ' repair that JUSTFIX runs.
                RemovePreExported(sJFL, sFormsFolder, sLocalRoot & "\TransferQueue\exports")
                FixSTC25Links(sJFL) 'to fix logjam
            End If

            'Perform additional Child Query Data
            Dim sPerformChildQuery As String = pelritoUtils.GetConfigSettingMasterConsole(sCompany, "PERFORMCHILDQUERY")
            ' Child queries run after MOPUP pruning, so only the remaining lines cost a query
            ' each.
            If sPerformChildQuery.ToLower() = "true" Then
                ImportChildData(sJFL, sCompany, c, sSLQCONNECTIONSETTINGS)
            End If

            'adjust for local processing
            pelritoUtils.SetConfigSetting("DESKTOPFORMSFOLDER", sFormsFolder)
            ' Company values read from the master console, with the defaults filled in above, are
            ' copied into the general settings before the export starts.
            pelritoUtils.SetConfigSetting("GPSPROJECTION", sGPSProjection)
            pelritoUtils.SetConfigSetting("DOCXCOMBINERELATIONS", sCombineRelations)
            pelritoUtils.SetConfigSetting("STATICCARTOKEY1", sKey1)
            pelritoUtils.SetConfigSetting("STATICCARTOKEY2", sKey2)
            pelritoUtils.SetConfigSetting("STATICCARTOKEY3", sKey3)
            pelritoUtils.SetConfigSetting("CARTOREQ", sWriteCartoXML)
            pelritoUtils.SetConfigSetting("EXPORTCOMPANY", sCompany)
            pelritoUtils.SetConfigSetting("COMPANYTOKEN", sCompanyToken)
            ' Parses values such as "PortalUser = 'name'": the first 10 characters are dropped,
            ' quotes are removed, the value is trimmed and a leading "=" is stripped, giving
            ' "name". The result is stored both globally and per company.
            If sPortalUser.StartsWith("PortalUser") Then
                sPortalUser = sPortalUser.Substring(10).Replace("'", "").Trim()
                If sPortalUser.StartsWith("=") Then
                    sPortalUser = sPortalUser.Substring(1).Trim()
                End If
                pelritoUtils.SetConfigSetting("PORTALUSER", sPortalUser)
                pelritoUtils.SetConfigSettingMasterConsole(sCompany, "PORTALUSER", sPortalUser)
            End If

            'export CSV / XLS
            AutoExportSingleFile(sCompany, sJFL, sLocalRoot & "\TransferQueue\" & "exports", sExportDef)
        End If

    End Sub

    ''' <summary>
    ''' Returns field 1 of the first programme row whose field 0 equals the FOID, or "" when none
    ''' match.
    ''' </summary>
    Private Function FindProgrammeForFOID(sFOIDToFind As String, sProgammeLines As List(Of String))
        For Each sLine In sProgammeLines
            Dim sFOID = pelritoUtils.getCSVField(0, sLine, ",")
            If sFOID = sFOIDToFind Then
                Return pelritoUtils.getCSVField(1, sLine, ",")
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Drops the columns that the database select adds around foid, geometry and json, leaving the
    ''' feature's own fields.
    ''' </summary>
    Private Function RemoveFieldsForReload(sJFLLine) As String
        Dim sOK As String = sJFLLine
        sOK = pelritoUtils.RemoveJSONfield("llgeom", sOK)
        sOK = pelritoUtils.RemoveJSONfield("featclass", sOK)
        sOK = pelritoUtils.RemoveJSONfield("company", sOK)
        sOK = pelritoUtils.RemoveJSONfield("fielduser", sOK)
        sOK = pelritoUtils.RemoveJSONfield("project", sOK)
        sOK = pelritoUtils.RemoveJSONfield("jobname", sOK)
        Return sOK
    End Function

    ''' <summary>
    ''' Keeps the previous value when the new cell is blank, so blank CSV cells mean "same as the
    ''' row above".
    ''' </summary>
    Private Function OptionalUpdate(sNew As String, sCurrent As String) As String
        If sNew <> "" Then Return sNew
        Return sCurrent
    End Function
    ''' <summary>
    ''' Reads a CSV of type, number and FOID columns, and writes Programme.CSV beside it with the
    ''' header "FOID,pm_schedul". Each row gets the code "&lt;type&gt;_&lt;number&gt;_&lt;source
    ''' file name&gt;". Blank type or number cells repeat the last value, e.g. in "S1.csv" the rows
    ''' "A,12,F1" and ",,F2" give "F1,A_12_S1" and "F2,A_12_S1". Returns False only when the source
    ''' file is missing.
    ''' </summary>
    Private Function CompileProgramFromPriberenCSV(sRoot As String, sProgrameCSV As String) As Boolean
        Dim sSource = sRoot & "\" & sProgrameCSV
        Dim sTarget = sRoot & "\" & "Programme.CSV"
        If Not (IO.File.Exists(sSource)) Then Return False

        Dim sLines As String() = IO.File.ReadAllLines(sSource)
        ' Any existing Programme.CSV is overwritten.
        Dim sw As New IO.StreamWriter(sTarget)
        Dim schemeYYMM As String = IO.Path.GetFileNameWithoutExtension(sSource)

        Dim schemeType = ""
        Dim schemeNumber = ""
        sw.WriteLine("FOID,pm_schedul")
        For Each sLine In sLines

            schemeType = OptionalUpdate(pelritoUtils.getCSVField(0, sLine, ","), schemeType)
            schemeNumber = OptionalUpdate(pelritoUtils.getCSVField(1, sLine, ","), schemeNumber)

            Dim FOID = pelritoUtils.getCSVField(2, sLine, ",")

            Dim programmeCode As String = schemeType & "_" & schemeNumber & "_" & schemeYYMM

            'Write Line
            sw.WriteLine(FOID & "," & programmeCode)
        Next


        sw.Close()
        Return True
    End Function
    ''' <summary>
    ''' Splits a WKT polyline into two-point segments, returning one JSON line per segment, each
    ''' ending with a newline. The FOIDs get the suffixes -p1 to -p(n-1), so 4 points give 3 lines.
    ''' Geometries with fewer than 3 points return "", so single-segment lines are never split.
    ''' </summary>
    Private Function ExplodePolyLineIntoLines(sFOID As String, sGeom As String, sLine As String) As String
        Dim points As New List(Of pelritoMaths.dPT3d)
        pelritoMaths.WKTtoPTS(sGeom, points)
        If points.Count < 3 Then Return ""

        Dim sLines As String = ""

        For i = 1 To points.Count - 1
            Dim sNewFOID = sFOID & "-p" & i.ToString()
            Dim ptList As New List(Of pelritoMaths.dPT3d)
            ptList.Add(points(i - 1))
            ptList.Add(points(i))
            Dim sLINESEGMENT = pelritoMaths.PolyLinetoWKT(ptList, False)
            Dim sNewLine = pelritoUtils.UpdateJSONField("_GEOM", sLINESEGMENT, sLine)

            sNewLine = pelritoUtils.UpdateJSONField("_FOID", sNewFOID, sNewLine)

            ' The test looks for "Length" anywhere in the line text. When it is found, that
            ' segment's length is written to three decimals.
            If sLine.Contains("Length") Then
                Dim sLength = pelritoMaths.CalcTotalLength(ptList, False)
                sNewLine = pelritoUtils.UpdateJSONField("Length", sLength.ToString("0.000"), sNewLine)
            End If

            'remove spurious fields
            sNewLine = pelritoUtils.RemoveJSONfield("geomlen", sNewLine)
            sNewLine = pelritoUtils.RemoveJSONfield("_OLDSTYLE", sNewLine)
            sNewLine = pelritoUtils.RemoveJSONfield("_EDITTED", sNewLine)


            sLines = sLines & sNewLine & Environment.NewLine
        Next

        Return sLines
    End Function
#End Region
#Region "Deleting"
    ''' <summary>
    ''' Makes no deletion itself: it writes a SetIsDeleted command file into the digitiser queue for
    ''' another process to consume. The file name carries a millisecond timestamp, which keeps
    ''' successive commands distinct. Company and FOID list are inserted as given.
    ''' </summary>
    Private Sub DeleteFeaturesByFoids(sCompany As String, sFOIDS As String)
        Dim sCommand = "{""Command"":""SetIsDeleted"",""Parameters"":[{""Company"":""<COMPANY>"",""Foids"":""<FOIDS>""}]}"
        sCommand = sCommand.Replace("<COMPANY>", sCompany)
        sCommand = sCommand.Replace("<FOIDS>", sFOIDS)
        Dim sCommandFile = _sDigitiserFolder & "\DigitiserQueue\" & "SetIsDeleted-" & Date.Now.ToString("ddMMyyyyHHmmssfff") & ".djc"
        pelritoUtils.WriteCompleteFile(sCommandFile, sCommand)
    End Sub

#End Region
#End Region

End Class
