Option Strict Off
Option Explicit On

Partial Public Class frmMaster
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes a two-line summary of a job file into the queue folder under the same file name,
    ''' replacing any file already there: the job header line, then one JSON object for a
    ''' JobAssignment record built from the class counts and the job centre.
    ''' </summary>
    Private Sub SummeriseJFL(ByVal sJFL As String)

        Dim sJFLq As String

        sJFLq = "C:\k-matic\Digitiser\JFLqueue"

        Dim sQJFL As String = sJFLq & "\" & System.IO.Path.GetFileName(sJFL)


        AddProgress("Copying in inbox " & sQJFL)

        ' The header line is taken from the source file before anything is written, so the queued
        ' copy starts with the same header.
        Dim sJobHeader As String = pelritoUtils.GetJobHeaderLine(sJFL)

        Dim xHelper As New ExportHelper
        Dim oClassList As List(Of ExportHelper.ClassSummaryType)
        oClassList = xHelper.ExtractClassList(sJFL)

        Dim sSummary As String = ""

        ' Each class contributes "count name ," to the summary. For example, classes Gully (3) and
        ' Drain (2) give "3 Gully ,2 Drain ,".
        For Each CLS As ExportHelper.ClassSummaryType In oClassList

            ' Classes whose names contain any of these four markers are left out of the summary,
            ' so they do not appear in the counts.
            If (CLS.sClass.Contains("_Condition") Or CLS.sClass.Contains("_Defect") Or CLS.sClass.Contains("MarkerPost") Or CLS.sClass.Contains("HAPMS_ROUTE")) Then
                ' Do Nothing Here
                Continue For
            End If

            sSummary = sSummary & CLS.iCount.ToString & " " & CLS.sClass & " ,"

        Next

        Dim lltc As pelritoMaths.dPT3d = CalcJobCentre(sJFL)

        ' The trailing " ," is cut only when the summary is longer than 10 characters. "3 Gully ,2
        ' Drain ," becomes "3 Gully ,2 Drain", but a lone "3 Gully ," (9 characters) keeps its
        ' trailing separator, and an empty summary stays empty.
        If (sSummary.Length > 10) Then sSummary = sSummary.Substring(0, sSummary.Length - 2)

        Dim sFOID As String = System.IO.Path.GetFileNameWithoutExtension(sJFL)
        Dim sA As String = "{"
        sA = sA & pelritoUtils.mkJSONpair("_CLASS", "JobAssignment") & ","
        sA = sA & pelritoUtils.mkJSONpair("_GEOM", lltc.asWKT) & ","
        ' The feature ID is the job file name with today's date appended as yyyyMMdd, so the same
        ' job summarised on different days gets different IDs.
        sA = sA & pelritoUtils.mkJSONpair("_FOID", sFOID & (DateTime.Now.ToString("yyyyMMdd"))) & ","
        ' The object line ends in "}," rather than "}".
        sA = sA & pelritoUtils.mkJSONpair("Summary", sSummary) & "},"

        Dim SW As New System.IO.StreamWriter(sQJFL)
        SW.WriteLine(sJobHeader)
        SW.WriteLine(sA)
        SW.Close()

    End Sub


    ''' <summary>
    ''' Builds a "Field=Value+Field=Value" string for the fields listed in the account's
    ''' JOBDEFAULTFIELDS setting. A field is included only when every line of the job file that has
    ''' it carries the same non-empty value. With no configured fields, the file is not read and ""
    ''' is returned.
    ''' </summary>
    Private Function ExtractJobDefaults(ByVal sCompany As String, ByVal sJFL As String) As String

        Dim sFieldList = pelritoUtils.GetConfigSettingMasterConsole(sCompany, "JOBDEFAULTFIELDS")

        If sFieldList = "" Then
            Return ""
        End If

        Dim sJFLLines() As String = IO.File.ReadAllLines(sJFL)

        ' The configured list is comma separated, and each name is looked up as a JSON field on
        ' every line.
        Dim sFields() As String = sFieldList.Split(",")


        Dim sJobDefLine As String = ""

        For Each sField As String In sFields

            Dim sVal As String = ""

            For Each sLine As String In sJFLLines

                Dim sThisVal As String = pelritoUtils.ExtractJSONfield(sField, sLine)

                ' Lines without the field are ignored, so they neither set nor break the
                ' single-value rule.
                If sThisVal = "" Then
                    Continue For
                End If

                ' The first non-empty value seen becomes the candidate. Any later value that
                ' differs switches it to NOSINGLEVALUE, which no later value can match.
                If sVal = "" Then
                    sVal = sThisVal
                End If

                If (sVal = "") = False And (sVal = sThisVal) = False Then
                    sVal = "NOSINGLEVALUE"
                End If

            Next

            ' Example: Road is "A1" on every line, giving "Road=A1+". Zone is "N" on one line and
            ' "S" on another, so it is dropped, as is a field found on no line.
            If (sVal = "") = False And (sVal = "NOSINGLEVALUE") = False Then

                sJobDefLine = sJobDefLine & sField & "=" & sVal & "+"

            End If

        Next

        ' Trimming "+" removes the separator left after the last field, so the result is "" when
        ' no field qualified.
        Return sJobDefLine.Trim("+")

    End Function

    ''' <summary>
    ''' Splits a comment at the JOBDEFAULTS marker. The caller's comment (ByRef) is cut to the text
    ''' before the marker, and the text after it is returned. With no marker, both are left alone
    ''' and "" is returned.
    ''' </summary>
    Private Function ExtractJobDefaultsFromComment(ByRef sComment As String) As String

        Dim iJobDefPos As Integer = sComment.IndexOf("JOBDEFAULTS")
        If (iJobDefPos < 0) Then Return ""

        ' The offset skips the 11-character marker plus one separator character. "Fix
        ' JOBDEFAULTS=Road=A1" returns "Road=A1" and leaves the comment as "Fix ".
        Dim sJD As String = sComment.Substring(iJobDefPos + 12)

        sComment = sComment.Substring(0, iJobDefPos)

        Return sJD

    End Function

    ''' <summary>
    ''' Looks for an uploaded file matching sWild in the company's K-Uploads folder for the task. It
    ''' returns "taskname\filename" relative to K-Uploads, using the first file found, or "" if
    ''' nothing matches.
    ''' </summary>
    Private Function FindaUploadedResource(ByVal sRootFolder As String, ByVal sCompany As String, ByVal sTaskName As String, ByVal sWild As String)

        ' Anything after the last "-" is dropped first, so "Main St 12-3" looks in the folder
        ' "Main St 12".
        Dim iPos As Integer = sTaskName.LastIndexOf("-")
        If (iPos > -1) Then
            sTaskName = sTaskName.Substring(0, iPos)
        End If

        Dim sUploadFolder = _sPortalConfigFolder & "\" & sCompany & "\K-Uploads\" & sTaskName
        If IO.Directory.Exists(sUploadFolder) = False Then

            ' If that folder is missing, one more try is made with the text after the last space
            ' removed ("Main St 12" becomes "Main St"). A name with no space gives "" at once.
            iPos = sTaskName.LastIndexOf(" ")
            If (iPos > -1) Then

                sTaskName = sTaskName.Substring(0, iPos)
                sUploadFolder = _sPortalConfigFolder & "\" & sCompany & "\K-Uploads\" & sTaskName

                If IO.Directory.Exists(sUploadFolder) = False Then

                    Return ""

                End If

            Else

                Return ""

            End If

        End If

        Dim sFiles() As String = IO.Directory.GetFiles(sUploadFolder, sWild)

        If (sFiles.Length = 0) Then Return ""

        ' The returned task name is the trimmed one actually found, not the name passed in.
        Return sTaskName & "\" & IO.Path.GetFileName(sFiles.First)

    End Function

    ''' <summary>
    ''' Rewrites a job file in place. Features marked Cleaned=Yes get the Purple,2 style. When the
    ''' filter starts with "zone", features whose gully_status is NPC, PRI or SC are dropped. The
    ''' function always returns True.
    ''' </summary>
    Private Function RecolorGullies(ByVal sJFL As String, ByVal sFilter As String)

        ' All lines are read before the writer opens, because opening the StreamWriter on the same
        ' path truncates the file.
        Dim sJFLLines() As String = IO.File.ReadAllLines(sJFL)

        Dim SW As New IO.StreamWriter(sJFL)

        For Each sL0 As String In sJFLLines

            ' color sL0
            ' if cleaned=yes THEN purple
            Dim sCL As String = pelritoUtils.ExtractJSONfield("Cleaned", sL0)
            If (sCL = "Yes") Then
                sL0 = pelritoUtils.UpdateJSONField("_STYLE", "Purple,2", sL0)
            End If

            ' hide status
            Dim sGubStatus As String = pelritoUtils.ExtractJSONfield("gully_status", sL0)

            ' The status check runs on the already restyled line, so a cleaned feature with a
            ' hidden status is still dropped.
            If (sGubStatus = "NPC" Or sGubStatus = "PRI" Or sGubStatus = "SC") And (sFilter.StartsWith("zone")) Then

                sL0 = ""

            End If

            ' Dropped features and lines that were already blank are both left out of the
            ' rewritten file.
            If (sL0 = "") Then Continue For

            SW.WriteLine(sL0)

        Next

        SW.Close()

        Return True

    End Function

    ''' <summary>
    ''' Renames field names that contain an ampersand by rewriting the whole file text.
    ''' </summary>
    Private Sub ValidateFieldNames(ByVal sJFL As String)

        ' Muck about with some of Veltatec farm field names

        Dim sJFLText As String = IO.File.ReadAllText(sJFL)

        ' Files without any "&" are not rewritten at all.
        If (sJFLText.Contains("&") = False) Then Return


        ' "_&_" is removed before "Date&Time" is replaced. Both replacements apply anywhere in the
        ' text, values included.
        sJFLText = sJFLText.Replace("_&_", "")
        sJFLText = sJFLText.Replace("Date&Time", "DateTime")
        IO.File.WriteAllText(sJFL, sJFLText)

    End Sub


    ''' <summary>
    ''' Processes every .TSK request in the Cache folder. ASSIGNMENTBYQUERY builds and sends a job
    ''' assignment, and ANALUPLOAD converts an uploaded file for analysis. It returns the number of
    ''' assignments that succeeded, or -999 as soon as an upload is split into sub-tasks. A missing
    ''' Cache folder returns 0.
    ''' </summary>
    Private Function PeformWebRequestTasks(ByVal sAccount As String, ByVal sRootFolder As String, ByVal sOutbox As String, ByVal sPortalUser As String) As Integer
        ' Parse all the request in the "Cache" and you can assume that they are from the web

        Dim iCount As Integer = 0

        If System.IO.Directory.Exists(sRootFolder & "\Cache") = False Then Return 0

        Dim sTaskFiles() As String = System.IO.Directory.GetFiles(sRootFolder & "\Cache", "*.TSK")

        ' The Forms folder is taken as a sibling of the outbox's parent folder and stored in
        ' config before any task runs.
        Dim sFormsFolder As String = System.IO.Path.GetDirectoryName(System.IO.Path.GetDirectoryName(sOutbox)) & "\Forms"
        pelritoUtils.SetConfigSetting("DESKTOPFORMSFOLDER", sFormsFolder)

        For Each sTaskFile As String In sTaskFiles

            ' A task file can disappear between listing and processing, and such files are
            ' skipped.
            If IO.File.Exists(sTaskFile) = False Then
                Continue For
            End If

            Dim sReq As String = pelritoUtils.ReadCompleteFile(sTaskFile)


            AddProgress("Task:" & IO.Path.GetFileName(sTaskFile))

            ' The task is moved to InProgress before work starts. Later moves use "..\Completed"
            ' relative to that folder, and a task that fails or is skipped stays in InProgress.
            sTaskFile = MoveToSubFolder(sTaskFile, "InProgress")

            If sReq.StartsWith("ASSIGNMENTBYQUERY") Then

                ' Requests with more than 10 commas have each ",,," collapsed to ",,", which
                ' removes one empty field from that run and shifts the later field positions.
                If pelritoUtils.getCharCount(sReq, ",") > 10 Then

                    sReq = sReq.Replace(",,,", ",,")

                End If


                ' The account type is the account name with its first "K-" removed. Field 2 of the
                ' request may override it.
                Dim sAccType As String = pelritoUtils.ReplaceFirst(sAccount, "K-", "")
                Dim sAssignList As String = ""

                Dim sQuery1 As String = pelritoUtils.getCSVField(2, sReq, ",")

                Dim sSubTaskId As String = ""

                ' Field 2 may be "first/project/subtask". If the first part starts with jobname|
                ' or project|, it becomes the assignment list. Otherwise it replaces the account
                ' type. For example, "X/Roads/7" gives account type X, project Roads and sub-task
                ' 7.
                Dim sCompanyProject As String = pelritoUtils.getCSVField(2, sReq, ",")
                Dim sProjectOnly As String = ""

                If (sCompanyProject.Contains("/")) Then

                    Dim sCP1 = pelritoUtils.getCSVField(0, sCompanyProject, "/")

                    sProjectOnly = pelritoUtils.getCSVField(1, sCompanyProject, "/")
                    sSubTaskId = pelritoUtils.getCSVField(2, sCompanyProject, "/")

                    If sCP1.StartsWith("jobname|") Then
                        sAssignList = sCP1
                    ElseIf sCP1.StartsWith("project|") Then
                        sAssignList = sCP1
                    Else
                        sAccType = sCP1
                    End If

                Else

                    sProjectOnly = sCompanyProject

                End If

                ' Request fields by position: 1 job name, 3 filter, 4 field group, 5 comment, 6
                ' zip-to-mobile, 7 push name, 8 upload name, 9 raw data zip, 10 cut-off.
                Dim sFilter As String = pelritoUtils.getCSVField(3, sReq, ",")
                Dim sGroup As String = pelritoUtils.getCSVField(4, sReq, ",")
                Dim sComment As String = pelritoUtils.getCSVField(5, sReq, ",").Trim("|").Trim
                Dim sZipToMobile As String = pelritoUtils.getCSVField(6, sReq, ",")
                Dim sPushJFLName As String = pelritoUtils.getCSVField(7, sReq, ",")
                Dim sDiggerName As String = pelritoUtils.getCSVField(8, sReq, ",")
                Dim sRawDataZip As String = pelritoUtils.getCSVField(9, sReq, ",")
                Dim sCutOff As String = pelritoUtils.getCSVField(10, sReq, ",")

                Dim oFieldUsers As New List(Of String)

                ' A project| assignment list supplies the cut-off from its second pipe field,
                ' replacing field 10.
                If sAssignList.StartsWith("project|") Then
                    sCutOff = pelritoUtils.getCSVField(1, sAssignList, "|")
                End If

                ' An upload name containing "|" is treated as an assignment list instead, and the
                ' upload name is cleared.
                If sDiggerName.Contains("|") Then
                    sAssignList = sDiggerName.Trim("|").Trim
                    sDiggerName = ""
                End If

                ' A group "a|b|c" makes "a" the primary user. The full list is kept so the job can
                ' be copied to the others further down.
                If sGroup.Contains("|") Then

                    oFieldUsers = sGroup.Split("|").ToList
                    sGroup = oFieldUsers.First

                End If


                Dim sQuery2 As String = pelritoUtils.getCSVField(1, sReq, ",")

                ' The job file path is outbox\group\jobname.JFL, with any "XXX" in it replaced by
                ' the account type.
                Dim sThisJFL As String = sOutbox & "\" & sGroup & "\" & sQuery2 & ".JFL"
                sThisJFL = sThisJFL.Replace("XXX", sAccType)

                ' The resolved path must stay under the outbox. Otherwise the task is skipped
                ' before any folder is created.
                If Not IsWithinFolder(sOutbox, sThisJFL) Then
                    AddProgress("Invalid assignment path:" & sThisJFL)
                    Continue For
                End If


                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sThisJFL))

                Dim sDesiredComment As String = ""
                Dim bRes As Boolean = False

                ' The upload name is checked against the dragdrop folder. An empty name resolves
                ' to that folder itself and passes.
                If Not IsWithinFolder(pelritoUtils.GetMyDaldarixFolder & "\..\dragdrop", pelritoUtils.GetMyDaldarixFolder & "\..\dragdrop\" & sDiggerName) Then
                    AddProgress("Invalid upload path:" & sDiggerName)
                    Continue For
                End If

                If (sDiggerName <> "") Then
                    ' With SendZIPtoMobile set to "true", a zip upload is only copied for the
                    ' mobile and then cleared, so it is not split into sub-tasks or uploaded
                    ' below.
                    If (System.IO.Path.GetExtension(sDiggerName).ToUpper = ".ZIP") Then
                        If pelritoUtils.GetConfigSettingMasterConsole(sAccType, "SendZIPtoMobile") = "true" Then
                            CopyBackgroundMapSyncToSendFolder(sDiggerName, sThisJFL)
                            sDiggerName = ""
                        End If
                    End If
                End If


                ' For the PDFs project with no upload named, the first PDF found in the task's
                ' upload folder is used.
                If (sProjectOnly = "PDFs") And (sDiggerName = "") Then

                    sDiggerName = FindaUploadedResource(sRootFolder, sAccType, sQuery2, "*.pdf")

                End If

                If sDiggerName <> "" Then

                    AddProgress("Upload:" & sDiggerName)

                    ' Must be a kml or a pdf or something

                    If System.IO.Path.GetExtension(sDiggerName).ToUpper = ".ZIP" Then

                        ' When a zip or PDF yields sub-tasks, the request is completed and the
                        ' method returns -999 at once, leaving the remaining task files for a
                        ' later pass.
                        If ExplodeZipintoSubTasks(sTaskFile, sDiggerName) > 0 Then

                            MoveToSubFolder(sTaskFile, "..\Completed")

                            Return -999 ' Stop processing new assignments to make sure that deleted tasks get processed

                        End If

                    End If

                    If System.IO.Path.GetExtension(sDiggerName).ToUpper = ".PDF" Then

                        If ExplodePlanPDFintoSubTasks(sTaskFile, sDiggerName, sAccType, sProjectOnly) > 0 Then

                            MoveToSubFolder(sTaskFile, "..\Completed")

                            Return -999 ' Stop processing new assignments to make sure that soon to be deleted tasks get processed

                        End If


                    End If

                    Dim sSpecialComment = ""

                    ' The last matching tag wins: Pregnancy over TB plus Johnes over Johnes. With
                    ' no tag, the value is Standard.
                    _sExtraTaurusMeasurmentType = "Standard"
                    If sComment.Contains("[JOHNES]") Then _sExtraTaurusMeasurmentType = "Johnes"
                    If sComment.Contains("[TB+JOHNES]") Then _sExtraTaurusMeasurmentType = "TB plus Johnes"
                    If sComment.Contains("[PREGNANCYTESTS]") Then _sExtraTaurusMeasurmentType = "Pregnancy"

                    bRes = PerformUploadAssignment(sThisJFL, sAccType, sGroup, sDiggerName, sCutOff, sRawDataZip, sSpecialComment)

                    ' A special comment of the form "A|B" appends A to the job description and
                    ' makes B the job defaults, with a +Tests entry added for each test tag.
                    ' Without a pipe, the whole text is appended to the description.
                    If (sSpecialComment <> "") Then

                        If sSpecialComment.Contains("|") Then

                            sComment = (sComment & " " & pelritoUtils.getCSVField(0, sSpecialComment, "|")).Trim
                            sDesiredComment = pelritoUtils.getCSVField(1, sSpecialComment, "|")

                            If sComment.Contains("[JOHNES]") Then sDesiredComment = sDesiredComment & "+Tests=JOHNESONLY"
                            If sComment.Contains("[TB+JOHNES]") Then sDesiredComment = sDesiredComment & "+Tests=PLUSJOHNES"
                            If sComment.Contains("[PREGNANCYTESTS]") Then sDesiredComment = sDesiredComment & "+Tests=PREGNANCYTESTS"

                        Else

                            sComment = (sComment & " " & sSpecialComment).Trim

                        End If

                    End If

                    ' For the PORTAL group, the job file is moved into the queue folder and
                    ' sThisJFL follows it, so all later header edits apply to the moved file.
                    If (sGroup.ToUpper = "PORTAL") Then
                        pelritoUtils.MoveFile(sThisJFL, "C:\k-matic\Digitiser\JFLqueue")
                        sThisJFL = "C:\k-matic\Digitiser\JFLqueue\" & System.IO.Path.GetFileName(sThisJFL)
                    End If

                ElseIf sFilter.StartsWith("LL|") Then

                    AddProgress("LL:" & sFilter)
                    ' Pipes are trimmed from both ends, and the first four characters of what
                    ' remains are skipped before the rest is passed on.
                    sFilter = sFilter.Trim("|")
                    bRes = CreateLocationAssignment(sThisJFL, sAccType, sGroup, sFilter.Substring(4))

                Else

                    AddProgress("DB Assignment:" & sAccType & "," & sProjectOnly & "," & sThisJFL & "," & sFilter & "," & sGroup)

                    ' The data root passed on is two levels above the outbox. A sub-task ID from
                    ' field 2 selects the geometry-based assignment.
                    If (sSubTaskId = "") Then

                        bRes = PerformDBAssignment(sOutbox & "\..\..", sAccType, sProjectOnly, sThisJFL, sFilter, sGroup, sZipToMobile, sPushJFLName, sAssignList, sCutOff, sRawDataZip)

                    Else

                        bRes = PerformDBGeomteryAssignment(sOutbox & "\..\..", sAccType, sProjectOnly, sThisJFL, sFilter, sGroup, sZipToMobile, sPushJFLName, sAssignList, sCutOff, sRawDataZip, sSubTaskId)

                    End If

                End If

                ' Defaults from the job file are used only when the upload gave none. A
                ' JOBDEFAULTS marker in the comment overrides both.
                If (sDesiredComment = "") Then
                    sDesiredComment = ExtractJobDefaults(sAccType, sThisJFL)
                End If

                If (sComment.Contains("JOBDEFAULTS")) Then
                    ' will strip this out the comment - should not be taked as part of the full name
                    sDesiredComment = ExtractJobDefaultsFromComment(sComment)

                End If
                ' This runs after the marker has been stripped, so the stored description never
                ' contains the JOBDEFAULTS text.
                UpdateJobHeaderComponet(sThisJFL, "JobDesc", sComment)

                If (sDesiredComment <> "") Then
                    ' The " BARCHAR " token is turned into a pipe before the defaults are stored
                    ' in the header.
                    sDesiredComment = sDesiredComment.Replace(" BARCHAR ", "|")
                    UpdateJobHeaderComponet(sThisJFL, "JobDefaults", sDesiredComment)
                End If

                ' With no cut-off, or one starting with "Default", the header Project is set from
                ' the project guessed from the file, but only when a guess is found.
                If (sCutOff = "") Or sCutOff.StartsWith("Default") Then
                    Dim sPrj As String = GuessProjectFromJFL(sThisJFL)
                    If sPrj <> "" Then
                        UpdateJobHeaderComponet(sThisJFL, "Project", sPrj)
                    End If
                End If

                ' These per-account steps are chosen by the literal account-type strings shown and
                ' apply to no other account.
                If (sAccType = "PriberenNI") Then
                    ApplyTaskAssignmentField(sThisJFL, "AssetType", "<CLASS>")
                    ApplyTaskAssignmentField(sThisJFL, "AssetID", "<FOID>")
                End If

                If (sAccType = "OnSite") Then
                    RecolorGullies(sThisJFL, sFilter)
                End If

                ' Hack to muck about with Veltatec field names
                ' when having problems with an and

                If (sAccType = "VeltatecFarm") Then
                    ValidateFieldNames(sThisJFL)
                End If

                ' Job names are removed from features unless MAINTAINJOBNAME is "true"
                ' (case-insensitive). A missing setting therefore removes them.
                If pelritoUtils.GetConfigSettingMasterConsole(sAccType, "MAINTAINJOBNAME").ToLower <> "true" Then
                    RemoveJobnameFromFeatures(sThisJFL)
                End If

                If pelritoUtils.GetConfigSettingMasterConsole(sAccType, "SINGLEMOBILEJOB").ToLower = "true" Then

                    RenameJobToLive(sThisJFL)

                End If

                If pelritoUtils.GetConfigSettingMasterConsole(sAccType, "PUSHASSIGNTOINBOX").ToLower = "true" Then

                    Dim sFieldName As String = pelritoUtils.GetConfigSettingMasterConsole(sAccType, "PUSHASSIGNSTATUSFIELDNAME")
                    If (sFieldName = "") Then sFieldName = "TaskStatus"

                    ' The job is queued only if at least one feature's status field was set to
                    ' Assigned. The field name defaults to TaskStatus.
                    Dim iCnt As Integer = UpdateTaskAssignmentField(sAccType, sThisJFL, sFieldName, "Assigned")

                    If iCnt > 0 Then
                        CopyToJFLQueue(sThisJFL)
                    End If

                End If

                If pelritoUtils.GetConfigSettingMasterConsole(sAccType, "PUSHTASKSUMMARYTOINBOX").ToLower = "true" Then

                    CreateSummaryJobStatus(sAccType, sThisJFL)


                End If

                If (sAccType = "PriberenNI") Then
                    IncludeOpenDefects(sOutbox & "\..\..", sAccType, sThisJFL, "GeneralDefect", "DefectStatus", "Open")
                End If
                If (sAccType = "NRInnovation") Then
                    IncludeSchemeAssets(sOutbox & "\..\..", sAccType, sThisJFL, "'NRasset'")
                End If

                AddJobBasedPDFsFromLibrary(sAccType, sGroup, sThisJFL)

                If pelritoUtils.GetConfigSettingMasterConsole(sAccType, "RECORDJOBASSIGNMENT").ToLower = "true" Then

                    SummeriseJFL(sThisJFL)

                End If

                ' Extra users are copied only when the group listed more than one. Users whose
                ' copy path would leave the outbox are filtered out first.
                If oFieldUsers.Count > 1 Then

                    oFieldUsers = oFieldUsers.Where(Function(sUser) IsWithinFolder(sOutbox, IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(sThisJFL)) & "\" & sUser & "\" & IO.Path.GetFileName(sThisJFL))).ToList

                    DuplicateAssignment(sAccType, sThisJFL, oFieldUsers, sGroup, sComment)

                End If


                ' Only a successful assignment is counted, completed and announced by device
                ' message and portal notification. The post-processing above runs either way.
                If bRes Then

                    iCount = iCount + 1

                    MoveToSubFolder(sTaskFile, "..\Completed")

                    CreateDeviceMessage(sAccType, sGroup, "Task Assignment " & System.IO.Path.GetFileNameWithoutExtension(sThisJFL) & " - " & sComment)

                    WritePortalNotification(sAccType, sPortalUser, System.IO.Path.GetFileNameWithoutExtension(sThisJFL) & " Assignment Queued", "", "")

                End If

            End If


            ' Checked separately from ASSIGNMENTBYQUERY. An upload that fails the path check or no
            ' longer exists is skipped, and its task stays in InProgress.
            If (sReq.StartsWith("ANALUPLOAD")) Then

                Dim fName As String = pelritoUtils.getCSVField(1, sReq, ",")
                Dim sUploadFile As String = pelritoUtils.GetMyDaldarixFolder & "\..\dragdrop\" & fName

                If Not IsWithinFolder(pelritoUtils.GetMyDaldarixFolder & "\..\dragdrop", sUploadFile) Then
                    AddProgress("Invalid upload path:" & sUploadFile)
                    Continue For
                End If

                If (IO.File.Exists(sUploadFile) = False) Then Continue For


                Dim sAccType As String = pelritoUtils.ReplaceFirst(sAccount, "K-", "")
                ' The analysis output goes to outbox\Analyser under the upload's base name, and a
                ' .TXT summary is written beside it only if conversion succeeds.
                Dim sJFL As String = sOutbox & "\Analyser\" & System.IO.Path.GetFileNameWithoutExtension(sUploadFile) & ".JFL"

                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sJFL))

                If ConvertAnyFileToJFL(sAccType, sUploadFile, sJFL, "") Then

                    Dim sSummaryFile As String = System.IO.Path.ChangeExtension(sJFL, ".TXT")
                    ConvertJFLToSummary(sJFL, sSummaryFile)

                End If
            End If

        Next


        Return iCount


    End Function

    ''' <summary>
    ''' Both paths are made absolute, and the base gets exactly one trailing separator, so "C:\Out"
    ''' does not match "C:\Outbox\a". Example: base "C:\k\Out" and path "C:\k\Out\..\x.JFL" resolve
    ''' to "C:\k\x.JFL", giving False. An empty base means the root of the current drive.
    ''' </summary>
    Private Function IsWithinFolder(ByVal sBase As String, ByVal sPath As String) As Boolean
        Dim sFullBase As String = IO.Path.GetFullPath(If(sBase = "", "\", sBase)).TrimEnd("\"c, IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        Dim sFullPath As String = IO.Path.GetFullPath(sPath)
        Return sFullPath.StartsWith(sFullBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Looks for the nested folder K-Uploads\name\name, dropping the last "-part" after each miss.
    ''' "Job-2-1" tries Job-2-1, Job-2, then Job, and returns "" once no dash is left.
    ''' </summary>
    Private Function FindInitialUploadFolder(ByVal sCompany As String, ByVal sTaskName As String) As String


        Do
            Dim sUploadFolder As String = _sPortalConfigFolder & "\" & sCompany & "\K-Uploads\" & sTaskName & "\" & sTaskName
            If IO.Directory.Exists(sUploadFolder) Then Return sUploadFolder


            Dim iPos As Integer = sTaskName.LastIndexOf("-")

            ' same company - don't look to far !
            If iPos = -1 Then Return ""

            sTaskName = sTaskName.Substring(0, iPos)

        Loop While sTaskName <> ""


        ' Reached only when trimming empties the name (a name starting with "-"). In VB, Nothing
        ' compares equal to "", so callers testing for "" treat it as not found.
        Return Nothing

    End Function

    ''' <summary>
    ''' Copies every PDF from the job's initial upload folder next to the job file, named
    ''' LIBRARY~job~original, so the documents travel with the assignment.
    ''' </summary>
    Private Sub AddJobBasedPDFsFromLibrary(ByVal sCompany As String, ByVal sFieldUser As String, ByVal sJFL As String)

        Dim sJFLDir As String = IO.Path.GetDirectoryName(sJFL)
        Dim sJobName As String = IO.Path.GetFileNameWithoutExtension(sJFL)

        ' can use similar to plan extractor to make sure that it works even after renaming!
        Dim sUploadFolder As String = FindInitialUploadFolder(sCompany, sJobName)
        If sUploadFolder = "" Then Return

        If IO.Directory.Exists(sUploadFolder) = False Then Return


        Dim sPDFFiles() As String = IO.Directory.GetFiles(sUploadFolder, "*.PDF")

        If sPDFFiles.Length = 0 Then Return

        For Each sPDF As String In sPDFFiles

            Dim sDestFile As String = sJFLDir & "\" & "LIBRARY~" & sJobName & "~" & IO.Path.GetFileName(sPDF)
            pelritoUtils.CopyFile(sPDF, sDestFile)

        Next

    End Sub

    ''' <summary>
    ''' Gives each extra field user a copy of the job in a sibling user folder under the same
    ''' parent. The copy's header User is set to that user, and a device message is sent. The
    ''' primary user is skipped, so it is not copied twice.
    ''' </summary>
    Private Sub DuplicateAssignment(ByVal sCompany As String, ByVal sJFL As String, ByVal sFieldUsers As List(Of String), ByVal sPrimaryFieldUser As String, ByVal scomment As String)


        For Each sFieldUser As String In sFieldUsers

            If (sFieldUser = sPrimaryFieldUser) Then Continue For

            Dim sModJFL As String = sJFL

            sModJFL = IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(sModJFL)) & "\" & sFieldUser & "\" & IO.Path.GetFileName(sModJFL)


            System.IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sModJFL))
            pelritoUtils.CopyFile(sJFL, sModJFL)

            UpdateJobHeaderComponet(sModJFL, "User", sFieldUser)

            CreateDeviceMessage(sCompany, sFieldUser, "Task Assignment " & System.IO.Path.GetFileNameWithoutExtension(sModJFL) & " - " & scomment)


        Next

    End Sub

    ''' <summary>
    ''' Runs the external query runner for a report format and returns the path where its output is
    ''' expected. The data root is written to Redirect.TXT beside the runner before it starts.
    ''' </summary>
    Private Function CallExternalQueryRunner(ByVal sRoot As String, ByVal sReportFormat As String, ByVal sReportExt As String) As String


        Dim sQueryApp As String = "C:\k-matic\reportapp\pelritoExternalQueryRunner.exe"
        Dim sOutputFile As String

        Dim sRESPONSE_EXTENSION = sReportExt

        ' SHP output arrives as a single ZIP, so the expected file uses the ZIP extension while
        ' the runner still receives SHP.
        If (sRESPONSE_EXTENSION = "SHP") Then

            ' This is a special case !!! Extension and extracted in one file.

            sRESPONSE_EXTENSION = "ZIP"

        End If

        pelritoUtils.WriteCompleteFile(System.IO.Path.GetDirectoryName(sQueryApp) & "\Redirect.TXT", sRoot)

        Dim sParams As String = "MASTERCONSOLE|" & sReportFormat & "|" & sReportExt

        pelritoUtils.AppendToFile(System.IO.Path.GetDirectoryName(sQueryApp) & "\Shell.log", sParams)


        sOutputFile = "C:\k-matic\reportapp\reports\" & sReportFormat & "." & sRESPONSE_EXTENSION


        ' When a C:\k-maticLOCAL folder exists, the expected output path is moved under it.
        If (System.IO.Directory.Exists("C:\k-maticLOCAL")) Then
            sOutputFile = sOutputFile.Replace("C:\k-matic", "C:\k-maticLOCAL")
        End If

        ' Any old output is deleted first so a stale file cannot be mistaken for the new report.
        ' JFL output is not deleted here.
        If sRESPONSE_EXTENSION <> "JFL" Then
            ' Note: ModReportRun.GetAutoReportJFL does the special delete earlier.
            pelritoUtils.DeleteFile(sOutputFile)
        End If

        pelritoUtils.StartNewApp(sQueryApp, sParams, True, True, False)
        pelritoUtils.AppendToFile(System.IO.Path.GetDirectoryName(sQueryApp) & "\Shell.log", "Looking for:" & sOutputFile)

        Return sOutputFile

    End Function

    ''' <summary>
    ''' Same as the runner call above, but with the fixed "IIS" argument. The caller supplies the
    ''' exact report path, which is deleted first and returned.
    ''' </summary>
    Private Function CallExternalQueryRunner2(ByVal sRoot As String, ByVal sReportFile As String) As String

        Dim sQueryApp As String = "C:\k-matic\reportapp\pelritoExternalQueryRunner.exe"
        pelritoUtils.WriteCompleteFile(System.IO.Path.GetDirectoryName(sQueryApp) & "\Redirect.TXT", sRoot)


        pelritoUtils.DeleteFile(sReportFile)

        pelritoUtils.AppendToFile(System.IO.Path.GetDirectoryName(sQueryApp) & "\Shell.log", "About to Generate " & sReportFile)

        pelritoUtils.StartNewApp(sQueryApp, "IIS", True, True, False)
        pelritoUtils.AppendToFile(System.IO.Path.GetDirectoryName(sQueryApp) & "\Shell.log", "Looking for:" & sReportFile)

        Return sReportFile
    End Function

    ''' <summary>
    ''' Writes a portal notification file named user~ticks.txt in the company's WebData
    ''' Notifications folder. Nothing is written if the company or user is empty or the company
    ''' folder is missing.
    ''' </summary>
    Private Sub WritePortalNotification(ByVal sCompany As String, ByVal sPortalUser As String, ByVal sMessage As String, ByVal sLink As String, ByVal sTimeOut As String)

        If sCompany = "" Then Return
        If sPortalUser = "" Then Return

        Dim sWebDataFolder As String = "C:\k-matic\Docs\WebData\" & sCompany
        If Not System.IO.Directory.Exists(sWebDataFolder) Then Return

        Dim sMsgFolder As String = sWebDataFolder & "\Notifications"
        System.IO.Directory.CreateDirectory(sMsgFolder)

        Dim sMsgFile As String = sMsgFolder & "\" & sPortalUser & "~" & DateTime.Now.Ticks.ToString & ".txt"

        ' Without a link, the message is plain text. A timeout is appended as "~TIMEOUT:value" in
        ' both forms.
        If sLink = "" Then
            If sTimeOut <> "" Then sMessage = sMessage & "~TIMEOUT:" & sTimeOut
            pelritoUtils.WriteCompleteFile(sMsgFile, sMessage)
            Return
        End If


        ' With a link, the message becomes the text of an anchor built from this template.
        Dim sLinkTemplate As String = "<a href="" {LINK}"" target=""_blank"">{SMESSAGE}<a>"
        sLinkTemplate = sLinkTemplate.Replace("{LINK}", sLink)
        sLinkTemplate = sLinkTemplate.Replace("{SMESSAGE}", sMessage)
        If sTimeOut <> "" Then sLinkTemplate = sLinkTemplate & "~TIMEOUT:" & sTimeOut

        pelritoUtils.WriteCompleteFile(sMsgFile, sLinkTemplate)

    End Sub

    ''' <summary>
    ''' Reads the EMAIL setting from the user's file under K-Users, or returns "" when the file is
    ''' missing.
    ''' </summary>
    Private Function GetPortalUsersEmail(ByVal sCompany As String, ByVal sPortalUser As String) As String
        Dim sUserFile As String = _sPortalConfigFolder & "\" & sCompany & "\K-Users\" & sPortalUser & ".TXT"
        If Not IO.File.Exists(sUserFile) Then Return ""
        Return pelritoUtils.GetSetting("EMAIL", sUserFile, -1)
    End Function

    ''' <summary>
    ''' Returns "-" plus the contents of the .INFO file beside the report, or "". For example, R.tmp
    ''' with R.INFO holding Job7 gives "-Job7".
    ''' </summary>
    Private Function getSingleJobReportName(ByVal sTempReport As String)

        Dim sTempReportInfo As String = System.IO.Path.ChangeExtension(sTempReport, ".INFO")

        If Not IO.File.Exists(sTempReportInfo) Then Return ""

        Return "-" & pelritoUtils.ReadCompleteFile(sTempReportInfo)

    End Function


    ''' <summary>
    ''' Replaces the whole job file with one line: the last ShiftStart feature, retyped as
    ''' PARAGRAPH, with SECTIONCONTENT naming the output file. Without a ShiftStart line, it returns
    ''' False and leaves the file untouched.
    ''' </summary>
    Private Function RewriteJFLasParagraphContainer(ByVal sJFL As String, ByVal sOutputTXT As String) As Boolean

        ' Assume Project TS - needs a ShiftStart class line
        Dim sJFLLines() As String = IO.File.ReadAllLines(sJFL)


        Dim sContainerLine As String = ""

        For Each sL0 As String In sJFLLines

            Dim sCLASS As String = pelritoUtils.ExtractJSONfield("_CLASS", sL0)

            If sCLASS = "ShiftStart" Then
                sContainerLine = sL0
            End If

        Next

        If sContainerLine = "" Then Return False

        sContainerLine = pelritoUtils.UpdateJSONField("_CLASS", "PARAGRAPH", sContainerLine)
        sContainerLine = pelritoUtils.UpdateJSONField("SECTIONCONTENT", IO.Path.GetFileName(sOutputTXT), sContainerLine)

        pelritoUtils.WriteCompleteFile(sJFL, sContainerLine)

        Return True

    End Function

    ''' <summary>
    ''' Turns a POINT geometry into a lat/long view point. The Y value is offset before conversion,
    ''' and the input Z is kept. Non-point geometry returns the fixed default point.
    ''' </summary>
    Private Function GeomToViewPoint(ByVal sGEOM As String) As pelritoMaths.dPT3d

        Dim dRes As New pelritoMaths.dPT3d
        dRes.X = -6.5
        dRes.Y = 52.5
        dRes.Z = 50

        Dim JTA As New JFLtoASCII
        Dim dRes2 = JTA.quickLatLngtoEN(dRes)

        If sGEOM.StartsWith("POINT") = False Then Return dRes
        Dim dPt1 As New pelritoMaths.dPT3d(sGEOM)

        Dim dPt2 As New pelritoMaths.dPT3d(dPt1.X, dPt1.Y - 31.9182365739252, dPt1.Z)

        dRes = JTA.quickENtoLatLng(dPt2)
        dRes.Z = dPt1.Z

        ' Converts back and prints the difference from the input to debug output. The returned
        ' value is not affected.
        dRes2 = JTA.quickLatLngtoEN(dRes)

        Debug.Print(CStr(dRes2.X - dPt1.X) & "," & (dRes2.Y - dPt1.Y))


        Return dRes

    End Function

    ''' <summary>
    ''' Builds the viewer URL from the EXPORTCOMPANY and COMPANYTOKEN config values, with
    ''' coordinates to six decimals and a fixed distance of 100.
    ''' </summary>
    Private Function BuildEXURLfromLL(ByVal dLat As Double, ByVal dLng As Double) As String

        Dim sRes As String

        sRes = "https://portal.example/Dev/MXviewer2.html?"
        sRes = sRes & "company=" & pelritoUtils.GetConfigSetting("EXPORTCOMPANY")
        sRes = sRes & "&token=" & pelritoUtils.GetConfigSetting("COMPANYTOKEN")

        sRes = sRes & "&lat=" & dLat.ToString("0.000000")
        sRes = sRes & "&lng=" & dLng.ToString("0.000000")
        sRes = sRes & "&dist=100"

        Return sRes

    End Function

    ''' <summary>
    ''' Rewrites a job file in place, setting exURL on each line that has an llcentre value. Y is
    ''' passed as latitude and X as longitude.
    ''' </summary>
    Private Function ExURlPrep(ByVal sJFL As String)

        Dim sJFLLines() As String = IO.File.ReadAllLines(sJFL)

        Dim SW As New IO.StreamWriter(sJFL)

        For Each sL0 As String In sJFLLines


            Dim sLL As String = pelritoUtils.ExtractJSONfield("llcentre", sL0)

            If sLL <> "" Then

                Dim dLL As New pelritoMaths.dPT3d(sLL)

                Dim sExURL As String = BuildEXURLfromLL(dLL.Y, dLL.X)

                sL0 = pelritoUtils.ReplaceJSONfield("exURL", sExURL, sL0)

            End If

            SW.WriteLine(sL0)
        Next

        SW.Close()

    End Function

    ''' <summary>
    ''' Copies the portal's SRID into the console config and sets the projection and
    ''' coordinate-system names for the SRIDs it knows. It then rewrites the query file so every
    ''' ",27700)", ",2157)" and ",29903)" uses the current SRID. With no SRID, nothing changes.
    ''' </summary>
    Private Sub ValidateCoordinateSystems(ByVal sAccount As String, ByVal sMasterRoot As String)

        ' Check if the portal has set the SRID 
        ' and updated the grid reference settings

        Dim sAccType As String = pelritoUtils.ReplaceFirst(sAccount, "K-", "")
        Dim sSRID As String = GetPortalConfigSetting(sAccType, "SRID")

        If sSRID = "" Then Return

        pelritoUtils.SetConfigSettingMasterConsole(sAccType, "SRID", sSRID)

        Dim sProjection As String = ""

        If sSRID = "29903" Then
            sProjection = "IrishGrid1965"
        End If

        If sSRID = "2157" Then
            sProjection = "Ireland ITM"

        End If

        If sSRID = "27700" Then
            sProjection = "OSGB"

        End If

        If sProjection <> "" Then
            pelritoUtils.SetConfigSettingMasterConsole(sAccType, "GPSPROJECTION", sProjection)
        End If

        Dim sCoordSys As String = ""

        ' A coordinate-system name is set only for these two SRIDs. For 29903, the existing value
        ' is kept.
        If sSRID = "27700" Then sCoordSys = "Integrated OSTN"
        If sSRID = "2157" Then sCoordSys = "Integrated Ireland ITM"
        If sCoordSys <> "" Then
            pelritoUtils.SetConfigSettingMasterConsole(sAccType, "GPSCOORDSYS", sCoordSys)
        End If

        ' special inclusion into the K-Queries.txt
        Dim sQueriesFile As String = sMasterRoot & "\K-Queries.txt"
        Dim sQuerieText As String = pelritoUtils.ReadCompleteFile(sQueriesFile)

        Dim sSpatFilter As String = "," & sSRID & ")"

        ' Running this again with the same SRID leaves the file unchanged. Switching SRID rewrites
        ' the values set by the previous run.
        sQuerieText = sQuerieText.Replace(",27700)", sSpatFilter)
        sQuerieText = sQuerieText.Replace(",2157)", sSpatFilter)
        sQuerieText = sQuerieText.Replace(",29903)", sSpatFilter)
        pelritoUtils.WriteCompleteFile(sQueriesFile, sQuerieText)

    End Sub

    ''' <summary>
    ''' Takes the name from "PortalUser = 'abc'": the first 10 characters are skipped, quotes
    ''' removed, then a leading "=" and spaces, giving "abc". Input without the prefix returns "".
    ''' </summary>
    Private Function ExtractPortalUserName(ByVal sPortalUser As String) As String
        Dim sUserName As String = ""
        If sPortalUser.StartsWith("PortalUser") Then
            sUserName = sPortalUser.Substring(10).Replace("'", "").Trim
            If sUserName.StartsWith("=") Then sUserName = sUserName.Substring(1).Trim
        End If
        Return sUserName
    End Function

End Class
