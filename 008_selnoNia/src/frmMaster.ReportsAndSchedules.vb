Imports System.IO
Imports Ionic.Zip
Imports pelrito.pelritoPostGIS
Imports pelritoOLELink.JFLtoASCII
Imports pelritoJFLtoIceDOCX

Partial Public Class frmMaster
    Inherits System.Windows.Forms.Form

    Private Function SelectionExport(sAccount As String, sRoot As String, sFeatureList As String, sReportformat As String, sReportExt As String, sPortalUser As String) As Boolean

        ' Only the first "K-" is stripped, so an account of "K-ABC" becomes company "ABC"; the
        ' company name drives every per-customer branch below and is re-prefixed with "K-" where
        ' the helpers expect the account form.
        Dim sCompany As String = ReplaceFirst(sAccount, "K-", "")
        Dim sFullPortalUser = ExtractPortalUserName(sPortalUser)
        Dim sReportJFL As String = "C:\daldarix\reportapp\Reports\" & sReportformat & ".JFL"
        ' When a local override folder exists on this machine, the report template and the working
        ' selection file are taken from there instead of the shared daldarix tree.
        If Directory.Exists("c:\daldarixLOCAL") Then
            sReportJFL = sReportJFL.Replace("C:\daldarix", "C:\daldarixLOCAL")
        End If
        ' The download folder and the public link are paired: the file is copied into the folder
        ' and the link is built from the same file name. An empty setting falls back to the
        ' built-in defaults.
        Dim sPortalDownloadsFolder As String = GetConfigSetting("PORTALDOWNLOADAREA")
        If sPortalDownloadsFolder = "" Then
            sPortalDownloadsFolder = "E:\inetpub\wwwroot\Live\K-Portal\Downloads"
        End If
        Dim sPortaldownloadLink = GetConfigSetting("PORTALDOWNLOADLINK")
        If sPortaldownloadLink = "" Then
            sPortaldownloadLink = "https://portal.example/Reports"
        End If
        Dim bMaintainDownloadsIndex As Boolean = False
        If GetConfigSettingMasterConsole(sCompany, "MAINTAINDOWNLOADAREA") = "1" Then bMaintainDownloadsIndex = True

        Dim sselAssetClass = "*"
        ' The caller passes a comma list, but the ADHOC assignment string below expects pipe
        ' separators, so "A,B" becomes "A|B".
        Dim sselfeatlist As String = sFeatureList.Replace(",", "|")
        Dim sExportMode As String = "Exporter"
        Dim sColumns As String = ""
        Dim sPhotoField As String = ""
        Dim sEasyStartField As String = ""
        Dim sCompassDate As String = ""
        Dim sCompassDetail As String = ""

        ' An empty filter ends the run before any query. The user is told through a portal
        ' notification, not by an exception.
        If sselfeatlist.Trim = "" Then
            WritePortalNotification(sCompany, sFullPortalUser, sReportformat & " No Filter", "", "1000000")
            Return False
        End If

        Dim sSelJFL As String = sReportJFL
        Directory.CreateDirectory(Path.GetDirectoryName(sSelJFL))
        ' The previous selection file is removed first, so the File.Exists check after the query
        ' proves that this run produced output.
        DeleteFile(sSelJFL)
        ' The selection is written to sSelJFL, the same path as the report template.
        PerformDBAssignment(sRoot, sCompany, sselAssetClass, sSelJFL, "ADHOC" & "|" & sselfeatlist, sExportMode, sColumns, sPhotoField, sEasyStartField, sCompassDate, sCompassDetail)
        If Not File.Exists(sSelJFL) Then
            WritePortalNotification(sCompany, sFullPortalUser, sReportformat & " Query Failed", "", "1000000")
            Return False
        End If
        Dim sFormsFolder = sRoot & "\Forms"
        SetConfigSetting("DESKTOPFORMSFOLDER", sFormsFolder)
        If sCompany.StartsWith("HE-") And sReportExt = "DXF" Then
            Dim oxx As New clsCustomisations
            oxx.PrepareDefectsForExport(sSelJFL)
        End If
        ' And binds tighter than Or, so this reduces to the HE- prefix alone. Every HE- export,
        ' including a DXF one that already ran the step above, goes through this preparation.
        If sCompany.StartsWith("HE-") And sReportExt = "XLSX" Or sCompany.StartsWith("HE-") Then
            Dim oxx As New clsCustomisations
            oxx.PrepareMLDefectsForExport(sCompany, sSelJFL)
        End If
        ' Progress summaries for HE- companies first write a paragraph text file beside the
        ' selection. The selection is then rewritten around that text, so the formatter receives
        ' paragraphs rather than raw rows.
        If sCompany.StartsWith("HE-") And sReportformat.Contains("Progress Summary") Then
            Dim sImporterTXT As String = System.IO.Path.GetDirectoryName(sSelJFL) & "\ProgressReportText.TXT"
            SchemeProgressReportPrep("K-" & sCompany, sSelJFL, sImporterTXT)
            RewriteJFLasParagraphContainer(sSelJFL, sImporterTXT)
        End If
        If sCompany.StartsWith("HE-") And sReportformat.Contains("Strip") Then
            Dim sImporterTXT As String = System.IO.Path.GetDirectoryName(sSelJFL) & "\StripMapText.TXT"
            StripMapReportPrep("K-" & sCompany, sSelJFL, sImporterTXT)
        End If
        If sCompany.StartsWith("TKA") Then
            RemapOldTKAFields(sSelJFL)
        End If
        ' When the company enables the generated URL field, its name and token are pushed into
        ' config settings before ExURlPrep runs. ExURlPrep reads them from there rather than from
        ' parameters.
        If GetConfigSettingMasterConsole(sCompany, "GENEXURLFIELD") = "1" Then
            Dim sToken As String = GetConfigSettingMasterConsole(sCompany, "COMPANYTOKEN")
            SetConfigSetting("EXPORTCOMPANY", sCompany)
            SetConfigSetting("COMPANYTOKEN", sToken)
            ExURlPrep(sSelJFL)
        End If

        WritePortalNotification(sCompany, sFullPortalUser, "Formatting " & sReportformat & " Document", "", "")

        ' The external runner returns the path of the formatted document. A path that does not
        ' exist on disk is treated as formatting failure.
        Dim sOOoResult = CallExternalQueryRunner(sRoot, sReportformat, sReportExt)

        If Not File.Exists(sOOoResult) Then
            WritePortalNotification(sCompany, sFullPortalUser, sReportformat & " Formatting Report Failed", "", "1000000")
            Return False
        End If
        Dim sJFLname As String = getSingleJobReportName(sOOoResult)
        ' The download name combines the report format, the job name taken from the result and the
        ' current tick count, which keeps repeated runs of one report distinct. For example "Asset
        ' List" plus job "North" gives "Asset_ListNorth-<ticks>.docx" after spaces become
        ' underscores.
        Dim sTargetReport As String = sPortalDownloadsFolder & "\" & sReportformat & sJFLname & "-" & DateTime.Now.Ticks & Path.GetExtension(sOOoResult)
        sTargetReport = sTargetReport.Replace(" ", "_")
        Directory.CreateDirectory(Path.GetDirectoryName(sTargetReport))
        CopyFile(sOOoResult, sTargetReport)
        ' The link uses only the file name, which has no spaces after the replacement above, and
        ' the link root is expected to serve the downloads folder.
        Dim sDownloadCode As String = sPortaldownloadLink & "/" & Path.GetFileName(sTargetReport)

        If bMaintainDownloadsIndex Then
            UpdateDownloadsInfoFile(_sPortalConfigFolder & "\" & sCompany & "\K-Downloads.TXT", Path.GetFileNameWithoutExtension(sTargetReport), Path.GetFileName(sTargetReport))
        End If

        WritePortalNotification(sCompany, sFullPortalUser, sReportformat & " ready for download", sDownloadCode, "1000000")

        Dim sPortalUserEmail As String = GetPortalUsersEmail(sCompany, sFullPortalUser)
        If sPortalUserEmail <> "" Then
            ' The email goes out only when the portal knows an address for the user. The
            ' notification above has already carried the same download link either way.
            SendEmailViaPortal(sPortalUserEmail, "K-Portal Report " & Path.GetFileNameWithoutExtension(sTargetReport), "A Selection Report has been generated.Click to Download " & sDownloadCode)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Makes a zone name usable inside a job file name. Ampersands become "and" and path
    ''' separators, commas and quote marks become spaces, so "Park &amp; Ride/East" becomes "Park
    ''' and Ride East". Spaces are neither trimmed nor collapsed.
    ''' </summary>
    Private Function mkSafeTaskName(sName As String) As String

        sName = sName.Replace("&", "and")
        sName = sName.Replace("\", " ")
        sName = sName.Replace("/", " ")
        sName = sName.Replace(",", " ")
        sName = sName.Replace("'", " ")
        sName = sName.Replace("`", " ")
        Return sName


    End Function

    ''' <summary>
    ''' Turns one zone record (a JSON line) into a job file in the inspector's outbox. It also moves
    ''' the zone's next-inspection date forward in the database and can append every asset found
    ''' inside the zone boundary. The field-name parameters let callers map their own schema onto
    ''' these roles.
    ''' </summary>
    Private Sub CreateInspectionJob(sCompany As String, sRoot As String, sJSONLine As String, sInspectorField As String, sZoneIDField As String, sZoneNameField As String, sinspFreqField As String,
                                    sNextInspectionField As String, sZoneAssetsField As String, sPortalUser As String)
        Dim sFOID As String = ExtractJSONfield("_FOID", sJSONLine)
        Dim sZoneID As String = ExtractJSONfield(sZoneIDField, sJSONLine)
        Dim sZoneName As String = ExtractJSONfield(sZoneNameField, sJSONLine)
        ' Zones without a name fall back to the site address field. If both are empty, the job
        ' name below uses the zone ID alone.
        If sZoneName = "" Then
            sZoneName = ExtractJSONfield("siteaddres", sJSONLine)
        End If
        Dim sInspector As String = ExtractJSONfield(sInspectorField, sJSONLine)
        Dim sInspectionFreq As String = ExtractJSONfield(sinspFreqField, sJSONLine)
        Dim sNextInspection As String = ExtractJSONfield(sNextInspectionField, sJSONLine)
        Dim sZoneAssets As String = ExtractJSONfield(sZoneAssetsField, sJSONLine)
        ' Job names follow Name-ID-MonthYear, using the month abbreviation and a two-digit year.
        ' Zone "North/Park" with ID 17 gives "North Park-17-" plus that suffix, so a zone gets at
        ' most one distinct job name per month.
        Dim sJobName As String = mkSafeTaskName(sZoneName) & "-" & sZoneID & "-" & DateTime.Now.ToString("MMMyy")
        If sZoneName = "" Then
            sJobName = sZoneID & "-" & DateTime.Now.ToString("MMMyy")
        End If
        ' Each inspector has a subfolder in the HTTP outbox, and the job is written there as
        ' <JobName>.JFL. Re-running in the same month overwrites the same file.
        Dim sOutbox As String = sRoot & "\TransferQueue\HTTPoutbox" & "\" & sInspector & "\" & sJobName & ".JFL"
        Directory.CreateDirectory(Path.GetDirectoryName(sOutbox))
        Dim sJobHeader As String = mkJobHeader(sJobName, sInspector, sCompany)
        ' The boundary geometry is kept for the area query below but stripped from the line
        ' written to the job, as is any stale job name.
        Dim sLLGEOM As String = ExtractJSONfield("llgeom", sJSONLine)
        sJSONLine = RemoveJSONfield("llgeom", sJSONLine)
        sJSONLine = RemoveJSONfield("jobname", sJSONLine)

        ' Missing values default to a 12-month cycle starting today.
        If sInspectionFreq = "" Then sInspectionFreq = "12"
        If sNextInspection = "" Then sNextInspection = StandardDateNew(Date.Now)

        If sInspectionFreq <> "" And sNextInspection <> "" Then
            Dim ddtNext As Date = ToDate(sNextInspection)
            ' Frequencies such as "6 Months" are reduced to the number, so 6 months are added.
            ' Anything below 3 (including an unparsed value that comes back as 0) is forced to 12.
            Dim iFreq As Integer = ToInt(sInspectionFreq.Replace("Months", "").Trim)
            If iFreq < 3 Then iFreq = 12
            ddtNext = ddtNext.AddMonths(iFreq)

            ' The new due date is written in two places: into the job line in dd-MMM-yyyy form and
            ' into the database in the standard date form. The zone is then no longer overdue on
            ' the next auto-assignment pass.
            sJSONLine = UpdateJSONField(sNextInspectionField, ddtNext.ToString("dd-MMM-yyyy"), sJSONLine)
            UpdateSingleAttribute(sCompany, sFOID, sNextInspectionField, StandardDateNew(ddtNext))
        End If
        UpdateSingleAttribute(sCompany, sFOID, "jobname", sJobName)
        UpdateSingleAttribute(sCompany, sFOID, "zoneStatus", "OnGoing")

        ' The file holds exactly the header line and the zone line at this point. The job defaults
        ' and any asset rows are added afterwards by the helpers below.
        Dim oWriter As New StreamWriter(sOutbox)
        oWriter.WriteLine(sJobHeader)
        oWriter.WriteLine(sJSONLine)
        oWriter.Close()
        ' The JobDefaults entry takes the form "<ZoneIDField>=<ZoneID>", so records created inside
        ' this job inherit the zone ID.
        Dim sDefaults As String = sZoneIDField & "=" & sZoneID
        UpdateJobHeaderComponet(sOutbox, "JobDefaults", sDefaults)
        ' For one specific company, zones with no asset class list default to tree classes.
        If sZoneAssets = "" And sCompany = "SylanixbDC" Then
            sZoneAssets = "Tree,TreeGroup"
        End If
        If sZoneAssets <> "" Then 'find all assets within the zone defined by sLLGEOM and add them to the job file
            ' A shared temp file is cleared before each query, so the merge only adds assets from
            ' this zone.
            Dim sAreaSel As String = sRoot & "\temp\AreaQuery.JFL"
            DeleteFile(sAreaSel)
            QueryAssetsWithinBoundary(sCompany, sAreaSel, sZoneAssets, sLLGEOM)
            MergeJFLs(sOutbox, sAreaSel)
        End If
        WritePortalNotification(sCompany, sPortalUser, "Zone " & sJobName & " assigned to " & sInspector, "", "")
    End Sub

    ''' <summary>
    ''' Builds a spatial query for the chosen asset classes whose geometry lies within the given
    ''' polygon, and writes the matches to sJFL. The standard select is narrowed to the featclass,
    ''' fielduser, project and json columns.
    ''' </summary>
    Private Sub QueryAssetsWithinBoundary(sCompany As String, sJFL As String, sAssetClasses As String, sSelectionLLGEOM As String)

        Dim sSQL As String = BuildSimpleStandardSelect(sCompany) & " And featclass in (<FEATCLASSLIST>) And ST_within(ST_AsText(geom), ST_PolygonFromText('<AREAGEOM>'))"
        sSQL = sSQL.Replace("* from", "featclass,fielduser,project,json from")
        If sAssetClasses <> "" Then
            ' A class list "Tree,TreeGroup" becomes 'Tree','TreeGroup' inside the IN clause.
            ' Quotes in the names are doubled first.
            sSQL = sSQL.Replace("<FEATCLASSLIST>", "'" & QuoteSqlText(sAssetClasses).Replace(",", "','") & "'")
        Else
            sSQL = sSQL.Replace("featclass in (<FEATCLASSLIST>) AND ", "")
        End If

        ' The polygon text is inserted as a quoted SQL literal and passed to ST_PolygonFromText,
        ' so it must be WKT.
        sSQL = sSQL.Replace("<AREAGEOM>", QuoteSqlText(sSelectionLLGEOM))
        BuildSimpleJFL(sCompany, sJFL, sSQL)

    End Sub

    ''' <summary>
    ''' Escapes a value for use inside a single-quoted SQL literal by doubling quotes, so a'b
    ''' becomes a''b. Nothing becomes an empty string.
    ''' </summary>
    Private Function QuoteSqlText(sValue As String) As String

        If sValue Is Nothing Then Return ""
        Return sValue.Replace("'", "''")

    End Function

    ''' <summary>
    ''' Scans the zone export in Temp\IISGEN.JFL and creates an inspection job for each zone whose
    ''' next-inspection date has passed. It sends one completion notice at the end, even when no
    ''' jobs were created.
    ''' </summary>
    Private Sub ProcessAutoAssignments(sAccount As String, sRoot As String, sNextInspectionField As String, sFullPortalUser As String)

        Dim sCompany As String = ReplaceFirst(sAccount, "K-", "")
        Dim sPortalUser = ExtractPortalUserName(sFullPortalUser)
        Dim sJFL As String = sRoot & "\Temp\IISGEN.JFL"
        If Not File.Exists(sJFL) Then Exit Sub
        Dim sLines() As String = File.ReadAllLines(sJFL)
        For Each sLine In sLines
            Dim sNext As String = ExtractJSONfield(sNextInspectionField, sLine)
            ' Lines without the date field are skipped, such as a header or a zone never
            ' scheduled.
            If sNext = "" Then Continue For
            Dim dtNext As Date = ToDate(sNext)
            If Date.Now > dtNext Then 'create new task (plus first asset)
                ' The field names are fixed here. Only the overdue check uses the
                ' sNextInspectionField argument.
                CreateInspectionJob(sCompany, sRoot, sLine, "inspector", "ZoneID", "zoneName", "inspFreq", "NextInspection", "zoneAssets", sPortalUser)
            End If
        Next
        WritePortalNotification(sCompany, sPortalUser, "Zone Assignment Complete", "", "")

    End Sub

    ''' <summary>
    ''' Converts an uploaded file into the company's K-Uploads\Preview.JFL and produces an HTML
    ''' summary page next to it for previewing.
    ''' </summary>
    Private Sub ExAnalUpload(sAccount As String, sUploadFile As String)

        Dim sFullUploadPath As String = GetMyDaldarixFolder() & "\..\dragdrop\" & sUploadFile
        Dim bFullPath As Boolean = False

        ' A path that contains K-Uploads is taken as already complete. Such a file is also renamed
        ' after processing, so it is not picked up again.
        If sUploadFile.Contains("K-Uploads") Then
            sFullUploadPath = sUploadFile
            bFullPath = True
        End If

        If File.Exists(sFullUploadPath) Then
            ' Zip files in the dragdrop area are left alone.
            If sFullUploadPath.Contains("dragdrop") And sFullUploadPath.ToLower.Contains(".zip") Then
                Exit Sub
            End If
            Dim sCompany As String = ReplaceFirst(sAccount, "K-", "")
            Dim sPreview As String = _sPortalConfigFolder & "\" & sCompany & "\K-Uploads\Preview.JFL"
            Dim sJFL As String = sPreview
            Directory.CreateDirectory(Path.GetDirectoryName(sJFL))
            DeleteFile(sJFL)
            ' If the old preview could not be deleted, for example because it is locked, the run
            ' stops instead of converting onto it.
            If File.Exists(sJFL) Then Exit Sub
            ' Shared form state: the conversion below is made to stamp this company into generated
            ' feature IDs.
            _sForceCompanyNameinFOID = sCompany
            If ConvertAnyFileToJFL(sCompany, sFullUploadPath, sJFL, "") Then
                UpdateJobHeader(sJFL, sCompany, "", Path.GetFileNameWithoutExtension(sJFL), "Uploader")
                Dim sLightBoxPage As String = Path.ChangeExtension(sPreview, ".html")
                ConvertJFLToSummary(sJFL, sLightBoxPage)
            End If
        End If
        If bFullPath Then
            Dim sEXT As String = Path.GetExtension(sFullUploadPath).Replace(".", "")
            ' The extension is folded into the new one, so "data.csv" becomes "data.bakcsv".
            ' MkUnique supplies the final unique name.
            Dim sNewName As String = MkUnique(Path.ChangeExtension(sFullUploadPath, ".bak" & sEXT))
            RenameFile(sFullUploadPath, sNewName)
        End If

    End Sub

    ''' <summary>
    ''' Converts an uploaded assignment sheet into the preview JFL and then turns its rows into
    ''' calendar tasks. It uses the same preview path and company stamping as the upload preview.
    ''' </summary>
    Private Sub ExtractAssignments(sAccount As String, sUploadFile As String)

        If File.Exists(sUploadFile) Then
            Dim sCompany As String = ReplaceFirst(sAccount, "K-", "")
            Dim sPreview As String = _sPortalConfigFolder & "\" & sCompany & "\K-Uploads\Preview.JFL"
            Dim sJFL As String = sPreview
            Directory.CreateDirectory(Path.GetDirectoryName(sJFL))
            DeleteFile(sJFL)
            If File.Exists(sJFL) Then Exit Sub
            _sForceCompanyNameinFOID = sCompany
            If ConvertAnyFileToJFL(sCompany, sUploadFile, sJFL, "") Then
                ConvertJFLToAssignments(sCompany, sJFL)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Reads a value from a settings string in the form Key&lt;sep&gt;Value+. One separator
    ''' character is skipped after the key, and the value runs up to the next "+".
    ''' "EndDate=X+Mode=Y+" gives "X" for "EndDate". A missing key or a missing "+" terminator
    ''' returns "".
    ''' </summary>
    Private Function ExtractJobSetting(sFind As String, sSettings As String) As String

        Dim iPos As Integer = sSettings.IndexOf(sFind)
        If iPos = -1 Then Return ""
        ' The match is plain substring, so a key that appears inside another key's name or value
        ' is found at that first position.
        iPos = iPos + sFind.Length + 1
        Dim iEnd As Integer = sSettings.IndexOf("+", iPos)
        If iEnd = -1 Then Return ""
        Return sSettings.Substring(iPos, iEnd - iPos)

    End Function


    ''' <summary>
    ''' Creates or updates a calendar task through the portal tracker endpoint. It is a single GET
    ''' request whose parameters are all in the query string.
    ''' </summary>
    Private Function CreateCalandarTaskAPI(sCompany As String, sTaskName As String, sFieldUser As String, sStartDate As String, sJobSettings As String) As Boolean

        Dim sCallURL As String = "https://portal.example/development-mvclocation/Tracker/CreateOrUpdateTaskSchedule?"

        ' The end date comes from the settings text when present and is normalised to dd-MMM-yyyy.
        ' Otherwise the task is treated as a single-day task ending on its start date.
        Dim sEndDate As String = ExtractJobSetting("EndDate", sJobSettings)
        If sEndDate <> "" Then
            sEndDate = ToDate(sEndDate).ToString("dd-MMM-yyyy")
        Else
            sEndDate = sStartDate
        End If
        sCallURL = sCallURL & "company=" & Uri.EscapeDataString(sCompany)
        sCallURL = sCallURL & "&fieldUser=" & Uri.EscapeDataString(sFieldUser)
        sCallURL = sCallURL & "&taskName=" & Uri.EscapeDataString(sTaskName)
        sCallURL = sCallURL & "&startdate=" & Uri.EscapeDataString(sStartDate)
        sCallURL = sCallURL & "&enddate=" & Uri.EscapeDataString(sEndDate)
        ' "%23" is an escaped "#", so the colour is sent as a hex colour value.
        sCallURL = sCallURL & "&colour=" & "%237bd148"
        sCallURL = sCallURL & "&taskfilter=" & "NA"


        ' The whole settings or description text travels as the comments parameter.
        sCallURL = sCallURL & "&comments=" & Uri.EscapeDataString(sJobSettings)

        LogToFile(sCallURL)
        Dim oCLient As New System.Net.WebClient


        ' WebClient throws on HTTP errors or failed connections, so such failures reach the caller
        ' as exceptions rather than as False.
        Dim sResult As String = oCLient.DownloadString(sCallURL)

        ' Success is judged only by the response looking like a JSON array.
        If Not sResult.StartsWith("[") Then Return False
        Return True


    End Function

    ''' <summary>
    ''' Uses the same endpoint as task creation. A fieldUser of REMOVE turns the call into a delete
    ''' of the tasks named by sTaskNumber.
    ''' </summary>
    Private Function CreateCalandarDeleteTaskAPI(sCompany As String, sTaskNumber As String) As Boolean

        Dim sCallURL As String = "https://portal.example/development-mvclocation/Tracker/CreateOrUpdateTaskSchedule?"

        sCallURL = sCallURL & "company=" & Uri.EscapeDataString(sCompany)
        sCallURL = sCallURL & "&fieldUser=" & "REMOVE"
        sCallURL = sCallURL & "&taskName=" & Uri.EscapeDataString(sTaskNumber)

        LogToFile(sCallURL)
        Dim oCLient As New System.Net.WebClient


        Dim sResult As String = oCLient.DownloadString(sCallURL)

        If Not sResult.StartsWith("[") Then Return False
        Return True

    End Function

    ''' <summary>
    ''' The delete result is not passed on, so callers cannot tell whether removal worked.
    ''' </summary>
    Private Function DeleteOldTasks(sCompany As String, sTaskProjectNum As String)

        CreateCalandarDeleteTaskAPI(sCompany, sTaskProjectNum)

    End Function

    ''' <summary>
    ''' Rebuilds the calendar from an assignment JFL in two passes: first it removes existing tasks
    ''' for the project, then it creates one task per JobStatus row.
    ''' </summary>
    Private Function ConvertJFLToAssignments(sCompany As String, sJFL As String) As Boolean

        Dim sLines() As String = System.IO.File.ReadAllLines(sJFL)
        Dim sTaskProjectNum As String = ""

        For Each sLine In sLines 'delete any old ones
            Dim sTaskName As String = ExtractJSONfield("TaskName", sLine)
            If sTaskName <> "" And sTaskProjectNum = "" Then
                ' The project number is the last hyphen segment of the first task name found,
                ' because the field index equals the hyphen count. "Survey-North-123" gives "123",
                ' and a name without hyphens is used whole.
                sTaskProjectNum = getCSVField(getCharCount(sTaskName, "-"), sTaskName, "-")
            End If
        Next
        ' The delete runs once, before any creation, so re-importing a sheet replaces its tasks
        ' instead of adding duplicates.
        If sTaskProjectNum <> "" Then DeleteOldTasks(sCompany, sTaskProjectNum)

        For Each sLine In sLines
            Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
            Dim sFOID As String = ExtractJSONfield("_FOID", sLine)
            Dim sTaskName As String = ExtractJSONfield("TaskName", sLine)
            Dim sStartDate As String = ExtractJSONfield("StartDate", sLine)
            Dim sJobDetail As String = ExtractJSONfield("JobDesc", sLine)
            Dim sJobSettings As String = ExtractJSONfield("JobSettings", sLine)
            ' Description and settings are joined with a space. ExtractJobSetting later looks for
            ' EndDate in this combined text.
            Dim sCombinedComments As String = sJobDetail & " " & sJobSettings
            Dim sFieldUser As String = ExtractJSONfield("fieldUser", sLine)
            ' Rows need the JobStatus class, a task name and a field user to become tasks. Others
            ' are ignored. Per-task API results are not checked, and the function returns True.
            If sClass = "JobStatus" And sTaskName <> "" And sFieldUser <> "" Then 'setup a task here
                CreateCalandarTaskAPI(sCompany, sTaskName, sFieldUser, sStartDate, sCombinedComments)
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Writes a form definition file for the JFL into the Forms folder beside the JFL's own folder.
    ''' Passing "MULTIPLE" switches the conversion's third flag on.
    ''' </summary>
    Private Sub MakeForm(sAccount As String, sJFL As String, sForm As String)

        Dim oLinky As New JFLtoASCII
        Dim sFormJSON As String = Path.GetDirectoryName(sJFL) & "\..\Forms\" & sForm & ".JSN"
        Dim bMultiple As Boolean = False
        Dim bOK As Boolean = False
        If sForm = "MULTIPLE" Then
            bMultiple = True
            bOK = oLinky.ConvertJFLtoFormDefinition(sJFL, sFormJSON, True, True)
        Else
            bOK = oLinky.ConvertJFLtoFormDefinition(sJFL, sFormJSON, False, True)
        End If
        oLinky = Nothing

    End Sub

    ''' <summary>
    ''' Refreshes assignment files for several field users from a query definition of the form
    ''' "JobName+SQL+user1,user2". It returns how many users' files refreshed successfully. The SQL
    ''' part must not contain "+", since that splits the definition.
    ''' </summary>
    Private Function RefreshJFLS(sAccount As String, sRootFolder As String, sOutbox As String, sQueryDef As String) As Integer

        Dim iResult As Integer = 0

        Dim sJFLName As String = getCSVField(0, sQueryDef, "+")
        Dim sSQL As String = getCSVField(1, sQueryDef, "+")
        Dim sUsers As String = getCSVField(2, sQueryDef, "+")
        Dim sFieldUsers() As String = sUsers.Split(",")

        ' With an outbox such as <root>\TransferQueue\HTTPoutbox, two directory levels up gives
        ' <root>, so forms are read from <root>\Forms. The same root is passed below as
        ' outbox\..\..
        Dim sFormsfolder As String = Path.GetDirectoryName(Path.GetDirectoryName(sOutbox)) & "\Forms"
        SetConfigSetting("DESKTOPFORMSFOLDER", sFormsfolder)

        Dim sCompany = ReplaceFirst(sAccount, "K-", "")

        Dim sSS = ""
        Dim sTemp As String = ""
        Dim sSelClause = "Auto Generated Job"
        Dim sColumns = ""
        Dim sPhotoField = ""
        Dim sEasyStart = ""

        For Each sFieldUser In sFieldUsers
            Dim sJFL As String = sOutbox & "\" & sFieldUser & "\" & sJFLName & ".JFL"
            ' Job names may contain the placeholder XXX, which becomes the company name in each
            ' user's file path.
            sJFL = sJFL.Replace("XXX", sCompany)
            Directory.CreateDirectory(Path.GetDirectoryName(sJFL))
            Dim bOK As Boolean = False

            AddProgress("DB Refresh Assignment:" & sCompany & "," & sSS & "," & sJFL & "," & sTemp & "," & sFieldUser)
            bOK = PerformDBAssignmentRefresh(sOutbox & "\..\..", sCompany, sSQL, sJFL, sTemp, sFieldUser, sColumns, sPhotoField, sEasyStart)

            If bOK Then iResult = iResult + 1

        Next

        Return iResult

    End Function

    ''' <summary>
    ''' Gives the midnight of the Monday starting the current week, with weeks running Monday to
    ''' Sunday. Wednesday (3) steps back 2 days. Sunday (0) gives -1, which is reset to 6, so it
    ''' steps back 6 days to the previous Monday.
    ''' </summary>
    Private Function LastMonday(dtNow As Date) As Date

        Dim iDays As Integer = dtNow.DayOfWeek - 1
        If iDays < 0 Then iDays = 6
        Return dtNow.AddDays((0 - iDays)).Date

    End Function

    ''' <summary>
    ''' Steps back day-1 days, so the 17th moves back 16 days. The result is at midnight.
    ''' </summary>
    Private Function FirstOfMonth(dtNow As Date) As Date

        Dim iDays As Integer = dtNow.Day - 1
        Return dtNow.AddDays((0 - iDays)).Date

    End Function
    ''' <summary>
    ''' Zips the export folder for today's date. It returns "" when that folder does not exist or
    ''' the zip was not created.
    ''' </summary>
    Private Function OLDGenerateDailyExportAttachment(sLocalRoot As String)

        Dim sDate As String = DateTime.Now.ToString("ddMMMyy")
        Dim sExportDir As String = sLocalRoot & "\TransferQueue\exports\" & sDate

        If Not Directory.Exists(sExportDir) Then
            Return ""
        End If

        Dim sZipfile As String = sExportDir & "\" & sDate & ".ZIP"
        DeleteFile(sZipfile)
        ZipFolder(sZipfile, "*.*")
        If Not File.Exists(sZipfile) Then Return ""

        Return sZipfile

    End Function

    ''' <summary>
    ''' Collects today's finished documents into exports\&lt;ddMMMyy&gt;.ZIP. Each *.new file marks
    ''' a document: its .docx and/or .xlsx sibling is added at the zip root, and the marker moves to
    ''' Completed, so the next run does not send it again.
    ''' </summary>
    Private Function GenerateDailyExportAttachment(sLocalRoot As String)

        Dim sDate As String = DateTime.Now.ToString("ddMMMyy")
        Dim sExportDir As String = sLocalRoot & "\TransferQueue\exports\"

        Dim sZipfile As String = sExportDir & "\" & sDate & ".ZIP"
        DeleteFile(sZipfile)
        Dim saNewDocs() As String = Directory.GetFiles(Path.GetDirectoryName(sZipfile), "*.new")
        Dim oZipper As New ZipFile(sZipfile)
        For Each sDOC In saNewDocs
            Dim sDXCX As String = Path.ChangeExtension(sDOC, ".docx")
            If File.Exists(sDXCX) Then
                oZipper.AddFile(sDXCX, "")
            End If
            Dim sXLSX As String = Path.ChangeExtension(sDOC, ".xlsx")
            If File.Exists(sXLSX) Then
                oZipper.AddFile(sXLSX, "")
            End If
            MoveToSubFolder(sDOC, "Completed")
        Next

        ' The zip is saved and its path returned even when no markers were found.
        oZipper.Save()
        oZipper = Nothing

        Return sZipfile

    End Function

    ''' <summary>
    ''' Hands inbox task files to the external application. Each JFL is copied to both inboxExternal
    ''' and pushed before being removed from the inbox. Redirect.txt then tells the application
    ''' which root folder to use, and only then is it started.
    ''' </summary>
    Private Sub RunExternalCommit(sAccount As String, sRootFolder As String) 'works on OLElink

        Dim sExternalInbox = sRootFolder & "\TransferQueue\Inbox"
        Dim sExternalOutbox = sRootFolder & "\TransferQueue\pushed"
        Dim sExternalTransferQueue = sRootFolder & "\TransferQueue\inboxExternal"
        Dim sExtAppFolder = getAppPath() & "\torteRel"

        Directory.CreateDirectory(sExternalInbox)
        Directory.CreateDirectory(sExternalOutbox)
        Directory.CreateDirectory(sExternalTransferQueue)
        Directory.CreateDirectory(sExtAppFolder)

        'first step is to move files from local inbox to inboxExternal
        Dim saTaskFiles() As String = Directory.GetFiles(sExternalInbox, "*.JFL")
        For Each sTaskFile In saTaskFiles
            Dim sTarget As String = sExternalTransferQueue & "\" & Path.GetFileName(sTaskFile)
            Dim sTarget2 As String = sExternalOutbox & "\" & Path.GetFileName(sTaskFile)
            CopyFile(sTaskFile, sTarget)
            CopyFile(sTaskFile, sTarget2)
            DeleteFile(sTaskFile)
        Next
        'create instruction file with the root folder in it
        WriteCompleteFile(sExtAppFolder & "\Redirect.txt", sRootFolder)
        'open torteRel.exe
        StartNewApp(sExtAppFolder & "\torteRel.exe", "", True, True, False)

    End Sub

    ''' <summary>
    ''' Sends scheduled query emails defined in K-emails.txt. EMAILS lists the IDs, and each ID has
    ''' Title, Query, Format, Recip, LastSent, Send (period in hours) and Columns settings. After a
    ''' send, the next due time is written back as LastSent.
    ''' </summary>
    Private Sub GenerateEmails(sAccount As String, sLocalRoot As String)

        Dim sINIfile As String = sLocalRoot & "\K-emails.txt"
        If Not File.Exists(sINIfile) Then Exit Sub
        Dim sSendFolder As String = sLocalRoot & "\TransferQueue\emails"
        Directory.CreateDirectory(sSendFolder)
        Dim sTheseEmails As String = GetSetting("EMAILS", sINIfile, -1)
        Dim sEmailID() As String = sTheseEmails.Split(",")
        Dim dtThisCycle As Date = Date.Now
        For Each sOneID In sEmailID
            Dim sTitle As String = GetSetting(sOneID & "-Title", sINIfile, -1)
            Dim sQuery As String = GetSetting(sOneID & "-Query", sINIfile, -1)
            Dim sFormat As String = GetSetting(sOneID & "-Format", sINIfile, -1)
            Dim sRecip As String = GetSetting(sOneID & "-Recip", sINIfile, -1)
            Dim sLastSent As String = GetSetting(sOneID & "-LastSent", sINIfile, -1)
            Dim sPeriodHours As String = GetSetting(sOneID & "-Send", sINIfile, -1)
            Dim sColumns = GetSetting(sOneID & "-Columns", sINIfile, -1)
            Dim bSend As Boolean = True
            Dim dtLastSent As Date = #1/1/2017#
            ' With no LastSent, the last send is set one full period ago, so the first cycle
            ' always sends.
            If sLastSent = "" Then
                dtLastSent = dtThisCycle.AddHours(-1 * ToDouble(sPeriodHours))
            Else
                dtLastSent = ToDate(sLastSent)
            End If
            ' A period of 0 (or an unparsed value) never blocks sending, so such an entry goes out
            ' on every cycle.
            If dtThisCycle.Subtract(dtLastSent).TotalHours < ToDouble(sPeriodHours) Then bSend = False
            If bSend Then
                Dim sDBCreds As String = sLocalRoot & "\KportalHostedPostGIS.postgisconnection"
                sTitle = sTitle.Replace("{NICEDATE}", VeryReadableTimeAndDate(dtThisCycle))
                ' Placeholders in the query become today's date in two formats, this week's Monday
                ' and the first of the month, all taken from the same cycle time.
                sQuery = sQuery.Replace("{TODAY}", dtThisCycle.ToString("yyyy-MM-dd"))
                sQuery = sQuery.Replace("{TODAY2}", dtThisCycle.ToString("dd/MMM/yyyy"))
                sQuery = sQuery.Replace("{LASTMONDAY}", LastMonday(dtThisCycle).ToString("yyyy-MM-dd"))
                sQuery = sQuery.Replace("{1STOFMONTH}", FirstOfMonth(dtThisCycle).ToString("yyyy-MM-dd"))
                Dim sBody As String = QueryToEmail(sQuery, sDBCreds, sTitle, sColumns, sFormat)
                Dim sAttachment As String = GenerateDailyExportAttachment(sLocalRoot)
                ' Attachments over 15,000,000 bytes are dropped, and the email is sent without
                ' one.
                If sAttachment <> "" AndAlso GetFileLength(sAttachment) > 15000000 Then
                    sAttachment = ""
                End If
                If isMETesting() Then sRecip = "tester@mail.example"
                CreateEmailTask(sRecip, sTitle, sBody, sAttachment)
                'For next cycle
                Dim dtNextTime As Date = dtLastSent.AddHours(ToDouble(sPeriodHours))
                ' The period > 0 guard keeps a zero period from looping forever.
                While ToDouble(sPeriodHours) > 0 And dtThisCycle.Subtract(dtNextTime).TotalHours >= ToDouble(sPeriodHours)
                    dtNextTime = dtNextTime.AddHours(ToDouble(sPeriodHours))
                End While
                ' In testing mode the old value is written back, so the same email fires again on
                ' the next cycle.
                If isMETesting() Then
                    dtNextTime = dtLastSent
                End If
                SetSetting(sOneID & "-LastSent", StandardDate(dtNextTime, True), sINIfile)
            End If

        Next

    End Sub

    Private Sub GenerateIncomingReports(sMastetQueueFolder As String)

    End Sub

    ''' <summary>
    ''' Adds a file to a weekly zip beside it, keyed to the Monday of its last-write week. Saturday
    ''' (6) goes back 6 days to Sunday, then forward 1 to Monday. A Sunday file lands in the
    ''' following Monday's archive. Any failure returns False.
    ''' </summary>
    Private Function AddSingleFileToArchive(sFile As String) As Boolean

        Try
            Dim oFIleInfo As New FileInfo(sFile)
            Dim dtDate As Date = oFIleInfo.LastWriteTime
            Dim iDOW As Integer = dtDate.DayOfWeek
            dtDate = dtDate.AddDays(0 - iDOW)
            dtDate = dtDate.AddDays(1)
            Dim sArchiveFile As String = Path.GetDirectoryName(sFile) & "\" & ShortReadableDate(dtDate) & ".ZIP"
            Dim oZip As New ZipFile(sArchiveFile)
            ' The entry goes into the archive root, and a file of the same name already in the
            ' archive is replaced.
            oZip.UpdateFile(sFile, "\")
            oZip.Save()
            oZip = Nothing
        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Moves text, log, JFL, JPG and PNG files that are at least a week old into weekly zips. A
    ''' file is deleted only after its archive save succeeded.
    ''' </summary>
    Private Sub ArchiveData(sFolder As String)

        If Not Directory.Exists(sFolder) Then Exit Sub
        Dim iMinDays As Integer = 7
        Dim saFiles() As String = Directory.GetFiles(sFolder)
        Dim oListFiles As New List(Of String)
        For Each sFile In saFiles
            Dim sFileExt As String = Path.GetExtension(sFile).ToUpper
            If sFileExt = ".TXT" Or sFileExt = ".LOG" Or sFileExt = ".JFL" Or sFileExt = ".JPG" Or sFileExt = ".PNG" Then
                Dim ofileInfo As New FileInfo(sFile)
                ' Age is rounded up to whole days, so a file 6.1 days old counts as 7 and is
                ' archived.
                Dim iDiff As Integer = Math.Ceiling(Date.Now.Subtract(ofileInfo.LastWriteTime).TotalDays)

                If iDiff >= iMinDays Then
                    oListFiles.Add(sFile)
                End If
            End If
        Next
        If oListFiles.Count <= 0 Then Exit Sub
        For Each ssFile In oListFiles
            If AddSingleFileToArchive(ssFile) Then
                DeleteFile(ssFile)
            End If
        Next

    End Sub

    ''' <summary>
    ''' A JFL counts as new when it has no .mrk marker beside it or was written after its marker, so
    ''' touching the marker marks the current version as handled.
    ''' </summary>
    Private Function isNewFile(sJFL As String) As Boolean

        Dim sMarktoFile As String = Path.ChangeExtension(sJFL, ".mrk")
        If Not File.Exists(sMarktoFile) Then
            Return True
        End If
        Dim ofileInfoJFL As New FileInfo(sJFL)
        Dim ofileMrk As New FileInfo(sMarktoFile)
        If ofileInfoJFL.LastWriteTime > ofileMrk.LastWriteTime Then Return True
        Return False

    End Function

    ''' <summary>
    ''' Chooses spreadsheet output when any .xlsx template exists in Forms\Templates two levels
    ''' above the export folder. Otherwise it uses document output.
    ''' </summary>
    Private Function GuessExportFormat(sExportFolder As String)

        If GetFileCount(sExportFolder & "\..\..\Forms\Templates\", "*.xlsx") > 0 Then
            Return "XLSSHEETS"
        Else
            Return "DOCSHEETS"
        End If

    End Function


    ''' <summary>
    ''' Points the Redirect.TXT in sFolder at this company's folder under the master console data
    ''' area.
    ''' </summary>
    Private Function UpdateRedirect(sFolder As String, sCompany As String)

        WriteCompleteFile(sFolder & "\Redirect.TXT", _sMasterConsoleDataFolder & "\" & sCompany & " DaldaRix")

    End Function

    ''' <summary>
    ''' Old JFLs in the export folder are removed first, so the folder holds only the bundle made
    ''' from this JFL.
    ''' </summary>
    Private Sub CreateHMDBundle(sJFL As String, sExportFolder As String)

        Dim oLinky As New JFLtoASCII

        DeleteFiles(sExportFolder, "*.JFL")
        oLinky.JFLtoHMDBundle(sJFL, sExportFolder)

    End Sub

End Class
