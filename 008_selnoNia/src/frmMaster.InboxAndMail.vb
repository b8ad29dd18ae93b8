' Runs the queue work of the master console form: it scans folders under a local root for JFL job
' files, .email files and .wmsreq requests, and sends each to a company folder, a PostGIS table,
' SMTP or the WMS cache form. JFL records are one JSON object per line, read with
' pelritoUtils.ExtractJSONfield. Several routines rewrite a JFL in place: they read every line
' first, then reopen the same path for writing, and keep or edit each record. Progress goes
' through AddProgress. CheckOLEForNewJobs fixes the batch order: clear wmscache, generate JFLs,
' then handle each user's WMS requests and zip that user's packages into outbox.
Imports System.IO
Imports pelritoJFLtoIceDOCX
Imports fenveNia

Imports pelritoOLELink

Imports pelrito

Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json


Partial Public Class frmMaster
    Inherits Form

    ''' <summary>
    ''' Reads the inbox JFLs in the order GetOrderedList gives and reads each file's job header.
    ''' Files whose header lacks COMPANY or USER are left untouched. The rest go to
    ''' CopyToCorrectCompany with the header's JobExportFormat. The &amp; operator turns the Object
    ''' root into a string path.
    ''' </summary>
    Private Function ProcessAllNewFiles(sLocalRoot As Object) As Boolean
        Dim sJFLfolder As String = sLocalRoot & "\TransferQueue\Inbox"
        ' Creates the inbox on first run, so the file listing below always has a folder to read.
        Directory.CreateDirectory(sJFLfolder)

        Dim JFLs As List(Of String) = GetOrderedList(sJFLfolder, "*.JFL")
        If JFLs.Count = 0 Then Return True

        AddProgress(JFLs.Count & " new JFLS")

        For Each sJFL As String In JFLs
            Dim sfullheader As String = GetSpecifedJobHeader(sJFL)

            Dim sCompany As String = pelritoUtils.ExtractJSONfield("COMPANY", sfullheader)
            Dim sUser As String = pelritoUtils.ExtractJSONfield("USER", sfullheader)
            Dim sJobExportFormat As String = pelritoUtils.ExtractJSONfield("JobExportFormat", sfullheader)
            If sCompany = "" Or sUser = "" Then
                Continue For

            End If

            CopyToCorrectCompany(sJFL, sCompany, sUser, sJobExportFormat, sLocalRoot)

        Next

    End Function

    ''' <summary>
    ''' Returns False after logging any exception from building or sending the message, and True
    ''' once SmtpClient.Send returns.
    ''' </summary>
    Private Function SendEmailNow(sToList As String, stitle As String, sBody As String, sAttach As String) As Boolean

        Try

            ' Turns the two-character text \n into real line breaks, so a body stored on one line
            ' of an .email file can still hold several lines.
            sBody = sBody.Replace("\n", Environment.NewLine)

            Dim Mail As System.Net.Mail.MailMessage
            Mail = New System.Net.Mail.MailMessage("console.alert@tracking.example", sToList)
            Mail.Subject = stitle
            Mail.Body = sBody & vbCrLf & vbCrLf & "_____________________________________________________" & vbCrLf & "This message has be sent from the asset tracking service"
            Mail.IsBodyHtml = False
            ' HTML mode is chosen from the start of the caller's body, not the footered Mail.Body.
            ' Every line break, the footer's included, then becomes <br>. QueryToEmail output
            ' begins with <img or <table, so it is sent as HTML.
            If sBody.StartsWith("<img") Or sBody.StartsWith("<table") Then
                Mail.IsBodyHtml = True
                Mail.Body = Mail.Body.Replace(Environment.NewLine, "<br>")
            End If

            ' An empty path means no attachment. Any other value is opened as a file by the
            ' Attachment constructor, and a missing file fails the whole send.
            If sAttach <> "" Then
                Dim attachment As System.Net.Mail.Attachment
                attachment = New System.Net.Mail.Attachment(sAttach)
                Mail.Attachments.Add(attachment)
            End If

            ' Port 587 with EnableSsl makes SmtpClient upgrade the connection with STARTTLS before
            ' authenticating.
            Dim SMTP As New System.Net.Mail.SmtpClient("mail.tracking.example", 587)
            SMTP.EnableSsl = True

            SMTP.UseDefaultCredentials = False
            ' The password is read from configuration on every send, so a changed setting takes
            ' effect without a restart.
            SMTP.Credentials = New Net.NetworkCredential("info@tracking.example", GetConfigSetting("SMTPPASSWORD"))
            SMTP.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.Network

            SMTP.Send(Mail)


        Catch ex As Exception
            AddProgress("Failed " & ex.Message)
            Debug.Print(ex.Message)
            Return False
        End Try

        Return True


    End Function

    ''' <summary>
    ''' Each .email file holds four lines: recipients, subject, body and attachment path, where an
    ''' empty fourth line means no attachment. A file is deleted only after a successful send, so
    ''' failed messages are tried again on the next pass.
    ''' </summary>
    Private Function SendAllEmails(sLocalRoot As Object) As Boolean
        Dim semailfolder As String = sLocalRoot & "\TransferQueue\emails"
        Directory.CreateDirectory(semailfolder)

        Dim sEmails As String() = Directory.GetFiles(semailfolder, "*.email")
        If sEmails.Count = 0 Then Return True

        AddProgress(sEmails.Count & " emails to send")

        For Each sEmail As String In sEmails
            Dim email As String() = File.ReadAllLines(sEmail)
            Dim sbody As String = email(2)
            AddProgress("Sending email to " & email(0))
            If SendEmailNow(email(0), email(1), sbody, email(3)) = True Then
                pelritoUtils.DeleteFile(sEmail)
            End If
        Next

    End Function


    ''' <summary>
    ''' Loads one JFL into the kglobal.tblasset table for the given company and field user. The
    ''' company's SRID setting is applied only when it is not blank; otherwise the class keeps its
    ''' own setting.
    ''' </summary>
    Private Function PushJFLtoPostGIS(sJFL As String, sConnectionSettings As String, sCompany As String, sFieldUser As String) As Boolean


        Dim myJFLtoPOSTGIS As New clsJFLtoPOSTGIS

        Dim sSRID As String = pelritoUtils.GetConfigSettingMasterConsole(sCompany, "SRID")

        If sSRID <> "" Then
            myJFLtoPOSTGIS.SetSRID(sSRID)
        End If


        Dim nrecs As Integer = myJFLtoPOSTGIS.clsJFLtoGlobalPOSTGIS(sCompany, sFieldUser, sJFL, sConnectionSettings, "kglobal.tblasset")

        ' Only a negative record count counts as failure, so a file that loads zero records still
        ' succeeds and gets moved on by the caller.
        If nrecs < 0 Then
            Return False
        End If

        Return True

    End Function


    ''' <summary>
    ''' Builds one HTML table string: a title row spanning nine columns, a header row from the
    ''' comma-separated names, then one row per tab-separated line.
    ''' </summary>
    Private Function TABtoTable(sTAB As String, stitle As String, sFieldNames As String) As String

        Dim sLines As String() = sTAB.Split(Environment.NewLine)
        Dim smailcontents As String = "<table border=""1"" cellpadding=""2"">"
        smailcontents = smailcontents & "<tr>"
        smailcontents = smailcontents & "<td colspan=""9"" align=""center"">" & stitle & "</td>"
        smailcontents = smailcontents & "</tr>"

        ' Strips the column-index prefixes used by the List format, so "0.USER,2.size" becomes
        ' "USER,size". The prefix text is removed wherever it appears, and a name like "10.x"
        ' becomes "1x".
        sFieldNames = sFieldNames.Replace("0.", "").Replace("1.", "").Replace("2.", "")
        Dim headers As String() = sFieldNames.Split(",")
        smailcontents = smailcontents & "<tr>"
        For Each header As String In headers
            smailcontents = smailcontents & "<th>" & header & "</th>"
        Next
        smailcontents = smailcontents & "</tr>"
        For Each sline As String In sLines

            sline = sline.Trim()
            ' After trimming, lines shorter than four characters are skipped. Trim also removes
            ' the trailing tab that QueryToEmail leaves on each row, so no empty last cell is
            ' produced.
            If sline.Length < 4 Then
                Continue For
            End If
            Dim sfields As String() = sline.Split(vbTab)
            smailcontents = smailcontents & "<tr>"
            For Each sfield As String In sfields
                smailcontents = smailcontents & "<td>" & sfield & "</td>"
            Next
            smailcontents = smailcontents & "</tr>"
        Next

        smailcontents = smailcontents & "</table>"
        Return smailcontents

    End Function

    ''' <summary>
    ''' Runs the SQL through clsJFLtoPOSTGIS.Query and shapes the reply by sFormat. "BarChart"
    ''' returns an &lt;img&gt; tag for a chart image service. A format starting with "List" returns
    ''' a one-line HTML table. Any other format returns the raw query reply.
    ''' </summary>
    Private Function QueryToEmail(sSQL As String, sConnectionSettings As String, sTitle As String, sColumnTitles As String, sFormat As String) As String
        Dim myJFLtoPOSTGIS As New clsJFLtoPOSTGIS
        ' Turns a backslash followed by two single quotes into a double quote, so SQL stored in
        ' escaped form reaches the database with real double quotes.
        sSQL = sSQL.Replace("\" & "''", """")
        Dim sreply As String = myJFLtoPOSTGIS.Query(sConnectionSettings, "kglobal.tblasset", sSQL, "|")

        Dim sLines As String() = sreply.Split(Environment.NewLine)


        If sFormat = "BarChart" Then
            Dim sHeader As String = "<img src=""https://image-charts.com/chart?cht=bhs&chd=t%3A{VALUES}&chds=a&chof=.png&chs=700x190&chdls=000000&chco=FFC6A5%7CFFFF42%7CDEF3BD%7C00A5C6%7CDEBDDE&chtt={TITLE}&chxt=y%2Cx&chxl=1%3A%7C{LABELS}&chdlp=b&chf=bg%2Cs%2CFFFFFF&chbh=10&icwt=false"">"
            Dim sValues As String = ""
            Dim sLabels As String = ""
            For Each sline As String In sLines
                If sline.Length < 4 Then
                    Continue For
                End If
                ' Each reply line has tab-separated fields, and each field splits on "|". The
                ' label is piece 1 of the first field and the value is piece 1 of the second
                ' field.
                Dim sKeyFields As String = getCSVField(0, sline, vbTab)
                Dim sLabel As String = getCSVField(1, sKeyFields, "|")
                Dim svalueFields As String = getCSVField(1, sline, vbTab)
                Dim sValue As String = getCSVField(1, svalueFields, "|")

                sValues = sValues & sValue & ","
                sLabels = sLabels & sLabel & "|"

            Next
            ' The loop leaves a trailing comma and pipe, so a closing 0 value and a blank label
            ' are added to keep the counts equal. For rows A=5 and B=7, values become "5,7,0" and
            ' labels "A|B| ".
            sValues = sValues & "0"
            sLabels = sLabels & " "
            ' Only spaces, commas and pipes are percent-encoded for the chart URL; all other
            ' characters go in unchanged.
            sTitle = sTitle.Replace(" ", "%20")
            sValues = sValues.Replace(",", "%2C")
            sLabels = sLabels.Replace("|", "%7C")
            sLabels = sLabels.Replace(" ", "%20")
            sreply = sHeader.Replace("{VALUES}", sValues)
            sreply = sreply.Replace("{TITLE}", sTitle)
            sreply = sreply.Replace("{LABELS}", sLabels)


        ElseIf sFormat.StartsWith("List") Then

            ' For a format such as "List|0.USER,3", the part after "|" is a comma list of column
            ' specs.
            Dim sFieldsRequired As String = pelritoUtils.getCSVField(1, sFormat, "|")

            Dim fieldsRequired As String() = sFieldsRequired.Split(",")


            sreply = ""


            For Each sline As String In sLines
                If sline.Length < 4 Then
                    Continue For
                End If

                For Each fieldRequired As String In fieldsRequired
                    ' Spec "2.USER" reads tab column 2 and extracts its USER JSON field. Spec "3"
                    ' has no JSON part, so it takes piece 1 of column 3 split on "|".
                    Dim nField As Integer = getCSVFieldN(0, fieldRequired, ".")
                    Dim sJSONField As String = getCSVField(1, fieldRequired, ".")
                    Dim sJFLdataField As String = getCSVField(nField, sline, vbTab)
                    Dim sFieldData As String = ""
                    If sJSONField <> "" Then
                        sFieldData = ExtractJSONfield(sJSONField, sJFLdataField)
                    Else
                        sFieldData = sJFLdataField
                        sFieldData = getCSVField(1, sFieldData, "|")
                    End If
                    sreply = sreply & sFieldData & vbTab
                Next
                sreply = sreply & Environment.NewLine

            Next
            ' convert the whole string into a table

            If sColumnTitles = "" Then
                ' With no titles given, the specs themselves become the headers, and TABtoTable
                ' strips their index prefixes.
                sColumnTitles = sFieldsRequired
            End If


            sreply = TABtoTable(sreply, sTitle, sColumnTitles)
            ' Line breaks are removed so the table is one line that starts with <table, which
            ' SendEmailNow detects as HTML.
            sreply = sreply.Replace(Environment.NewLine, "")

        End If
        Return sreply
    End Function

    ''' <summary>
    ''' Pushes every inbox JFL through the PostGIS connection file under the root and moves each
    ''' success to TransferQueue\pushed. The first failed push returns False at once, and that file
    ''' and all later ones stay in the inbox.
    ''' </summary>
    Private Function PushAllAllNewFilesIntoPostGIS(sCompany As String, sRootFolder As String) As Boolean
        Dim sinboxFolder As String = sRootFolder & "\TransferQueue\Inbox"
        Dim soutboxFolder As String = sRootFolder & "\TransferQueue\pushed"
        Dim sJFLS As String() = Directory.GetFiles(sinboxFolder, "*.JFL")

        If sJFLS.Count = 0 Then
            Return True
        End If

        Dim sConnectionfullPath As String = sRootFolder & "\" & "KportalHostedPostGIS" & ".postgisconnection"

        Dim bTestData As Boolean = False

        AddProgress(sJFLS.Count & " new JFLS")
        ' The "K-" prefix is removed before the test-data check, so "K-XXX" also counts as test
        ' data.
        sCompany = sCompany.Replace("K-", "")

        If sCompany = "XXX" Then ' special company name for test data
            bTestData = True
        End If

        For Each sJFL As String In sJFLS
            AddProgress("Processing " & Path.GetFileName(sJFL))
            Dim sheader As String = GetSpecifedJobHeader(sJFL)
            Dim sFieldUser As String = pelritoUtils.ExtractJSONfield("USER", sheader)
            If sFieldUser = "" Then
                sFieldUser = "Unknown"
            End If
            ' After the first test-data file, sCompany holds a real company name. bTestData is
            ' what keeps each later file reading COMPANY from its own header.
            If bTestData = True Or sCompany = "XXX" Then
                sCompany = pelritoUtils.ExtractJSONfield("COMPANY", sheader)
            End If

            If PushJFLtoPostGIS(sJFL, sConnectionfullPath, sCompany, sFieldUser) = False Then
                Return False
            End If

            AddProgress("Single JFL Complete")
            pelritoUtils.MoveFile(sJFL, soutboxFolder)

        Next

        Return True


    End Function

    ''' <summary>
    ''' Uses one frmGenCache instance held in _frmWMSCache for every request in the folder. For each
    ''' request it initialises the form, shows it, waits one second, runs the full download and then
    ''' deletes the request file. The form is hidden when the batch ends.
    ''' </summary>
    Private Sub RequestALLWMS(sRequestFolder As String)
        Dim sRequests As String() = System.IO.Directory.GetFiles(sRequestFolder, "*.wmsreq")

        If sRequests.Length = 0 Then Exit Sub

        If _frmWMSCache Is Nothing Then
            _frmWMSCache = New frmGenCache
        End If

        For Each sRequest As String In sRequests
            AddProgress("Requesting " & Path.GetFileNameWithoutExtension(sRequest))
            _frmWMSCache.myInit(sRequest)
            If _frmWMSCache.Visible = False Then _frmWMSCache.Show()
            pauseForSecs(1)
            _frmWMSCache.PerformFullDownload()
            pelritoUtils.DeleteFile(sRequest)
        Next

        _frmWMSCache.Visible = False

    End Sub

    Private Sub ZipAndMovePackages(sPackageFolder As String)

        ' zip it
        Dim sZipFile As String = sPackageFolder & ".ZMP"
        ' Removes any archive left from an earlier run before a new one is built at the same path.
        pelritoUtils.DeleteFile(sZipFile)
        Dim myZip As New Ionic.Zip.ZipFile(sZipFile)
        myZip.AddDirectory(sPackageFolder, "\")
        myZip.Save()
        myZip = Nothing

        Dim sSaveFile As String = sZipFile.Replace("/", "\").Replace("\wmscache\", "\outbox\")
        pelritoUtils.CopyFile(sZipFile, sSaveFile)
        pelritoUtils.DeleteFile(sZipFile)

        ' The local zip is already deleted, so clearing the package folder leaves only the outbox
        ' copy.
        RecursiveFolderClear(sPackageFolder)

    End Sub
    ''' <summary>
    ''' Treats every subfolder of a user folder as one package to zip.
    ''' </summary>
    Private Sub ZipAndMoveAllPackages(sUserFolder As String)

        Dim sPackageFolders As String() = System.IO.Directory.GetDirectories(sUserFolder)

        For Each sPackageFolder As String In sPackageFolders
            ZipAndMovePackages(sPackageFolder)
        Next

    End Sub
    ''' <summary>
    ''' The cache folder holds one folder per user. Each user's WMS requests are run before that
    ''' user's packages are zipped and moved.
    ''' </summary>
    Private Sub RequestALLWMSFromUsers(sCacheFolder As String)

        ' look in each user's folder
        If Directory.Exists(sCacheFolder) = False Then
            Exit Sub
        End If

        Dim sUserFolders As String() = System.IO.Directory.GetDirectories(sCacheFolder)

        For Each sUserfolder As String In sUserFolders
            RequestALLWMS(sUserfolder)
            ZipAndMoveAllPackages(sUserfolder)
        Next

    End Sub

    ''' <summary>
    ''' Handler for clsJFLtoOLE.eProgress; it forwards each message to the progress display.
    ''' </summary>
    Private Sub eOLEProgress(sMsg As String)
        AddProgress(sMsg)
    End Sub

    ''' <summary>
    ''' Deletes depth-first, emptying subfolders before their parent. If a file cannot be deleted,
    ''' the later Directory.Delete fails, the error is swallowed, and the folder is left in place.
    ''' </summary>
    Private Sub RecursiveFolderClear(sFolder As String)
        If Directory.Exists(sFolder) = False Then
            Exit Sub
        End If

        For Each sSubFolder As String In Directory.GetDirectories(sFolder)
            RecursiveFolderClear(sSubFolder)
        Next

        For Each sFile As String In Directory.GetFiles(sFolder)
            pelritoUtils.DeleteFile(sFile)
        Next

        Try
            Directory.Delete(sFolder)
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Order matters here: the old cache is cleared before GenerateBatchJFLS writes new jobs, and
    ''' WMS requests are read only after generation has created them.
    ''' </summary>
    Private Sub CheckOLEForNewJobs(sRootFolder As String, sFullDefFileName As String)

        Dim myJFLtoOLE As New clsJFLtoOLE
        AddHandler myJFLtoOLE.eProgress, AddressOf eOLEProgress

        ' delete and recreate the wmscache folder
        RecursiveFolderClear(sRootFolder & "\wmscache")

        myJFLtoOLE.GenerateBatchJFLS(sRootFolder, sFullDefFileName)

        ' now, if any of these jobs request a wms, get it
        RequestALLWMSFromUsers(sRootFolder & "\wmscache")

    End Sub


    ''' <summary>
    ''' Makes sure the folder exists, then removes only the four shapefile part types; other files
    ''' stay.
    ''' </summary>
    Private Sub ClearFolder(sFolder As String)

        Directory.CreateDirectory(sFolder)

        DeleteFiles(sFolder, "*.SHP")
        DeleteFiles(sFolder, "*.SHX")
        DeleteFiles(sFolder, "*.PRJ")
        DeleteFiles(sFolder, "*.DBF")


    End Sub

    ''' <summary>
    ''' Checks run in this order. A missing company root returns "". A project starting "NCT"
    ''' returns "NCTech". An empty cloud ID returns "NO PC". Otherwise the result depends on whether
    ''' a subfolder named by the cloud ID exists in the fixed root.
    ''' </summary>
    Private Function FindPointCloudStatus(sCompany As String, sCloudID As String, sProject As String) As String
        Dim sRoot As String = "C:\Temp\MXmockFolders\MXmockFolders\" & sCompany & "-pc"

        ' does the root folder exist?
        If Not Directory.Exists(sRoot) Then
            Return ""
        End If

        If sProject.StartsWith("NCT") Then
            Return "NCTech"
        End If

        If sCloudID = "" Then
            Return "NO PC"
        End If


        ' does the cloudID exist ? = it is ready
        If Not Directory.Exists(sRoot & "\" & sCloudID) Then
            Return "PC NOT READY"
        End If

        Return "PC READY"
    End Function
    ''' <summary>
    ''' Sets PCStatus on every record of class MX, rewriting the file in place, and writes other
    ''' records back unchanged.
    ''' </summary>
    Private Sub ValidatePointClouds(sJFL As String)
        ' process this JFL, updating the point cloud status of each record
        Dim sInJFLray() As String = File.ReadAllLines(sJFL)

        ' The whole file is already in memory, so truncating it by opening the writer on the same
        ' path loses nothing.
        Dim outStream As New StreamWriter(sJFL)

        Dim sLastCloudID As String = ""
        Dim sLastStatus As String = ""

        For Each sInLine As String In sInJFLray

            Dim bbadRecord As Boolean = False

            ' extract a few key bits of information
            Dim sclass As String = pelritoUtils.ExtractJSONfield("_CLASS", sInLine)
            Dim scompany As String = pelritoUtils.ExtractJSONfield("company", sInLine)
            Dim sproject As String = pelritoUtils.ExtractJSONfield("PROJECT", sInLine)

            If sclass = "MX" Then
                Dim scloudID As String = pelritoUtils.ExtractJSONfield("CloudID", sInLine)
                Dim sStatus As String = ""
                ' The last lookup is reused when consecutive records share a cloud ID, so IDs A,
                ' A, B need only two folder checks.
                If scloudID = sLastCloudID Then
                    sStatus = sLastStatus
                Else
                    sStatus = FindPointCloudStatus(scompany, scloudID, sproject)
                End If
                sInLine = pelritoUtils.UpdateJSONField("PCStatus", sStatus, sInLine)
                sLastCloudID = scloudID
                sLastStatus = sStatus

            End If

            outStream.WriteLine(sInLine)

        Next

        outStream.Close()

    End Sub
    ''' <summary>
    ''' Rewrites the JFL, keeping only records that pass the geometry and delete-flag checks. Any
    ''' path containing "5Deep" is left untouched.
    ''' </summary>
    Private Sub RemoveShit(sJFL As String)

        If sJFL.Contains("5Deep") Then
            Exit Sub
        End If


        ' process this JFL, removing all bad records
        Dim sInJFLray() As String = File.ReadAllLines(sJFL)

        Dim outStream As New StreamWriter(sJFL)

        Dim bFindtheEasting As Boolean = False

        For Each sInLine As String In sInJFLray

            Dim bbadRecord As Boolean = False

            ' extract a few key bits of information
            Dim sGeom As String = pelritoUtils.ExtractJSONfield("_GEOM", sInLine)

            ' Exponent notation in the geometry rejects the record straight away, and clearing
            ' sGeom skips the coordinate checks.
            If sGeom.Contains("e+") Or sGeom.Contains("e-") Then
                sGeom = ""
                bbadRecord = True
            End If

            If sGeom <> "" Then
                ' now check to make sure the coordinates are valid
                Dim dpt As New dPT3d(sGeom)
                If dpt.Y > 8000000 Then
                    bbadRecord = True
                End If
                If dpt.Y = 0 Then
                    bbadRecord = True
                End If
                ' Once any record has Y above 1000, bFindtheEasting stays True for the rest of the
                ' file, including the record that set it. From then on, a record is dropped if |Y|
                ' < 360, X < 25000 or Y < 0. So with Y=500 first, that record passes; after a
                ' record with Y=150000, a later one with Y=300 is dropped.
                If dpt.Y > 1000 Then
                    bFindtheEasting = True
                End If
                If bFindtheEasting Then

                    If Math.Abs(dpt.Y) < 360 Or dpt.X < 25000 Then
                        bbadRecord = True
                    End If

                    If dpt.Y < 0 Then
                        bbadRecord = True
                    End If

                End If
            Else
                bbadRecord = True
            End If

            ' what about clients setting the delete flag
            Dim sdeleteFlag As String = pelritoUtils.ExtractJSONfield("deleteflag", sInLine)
            ' Only the exact, case-sensitive values "True", "Yes" and "1" mark a record for
            ' removal.
            If sdeleteFlag <> "" Then

                If sdeleteFlag = "True" Then
                    bbadRecord = True

                End If

                If sdeleteFlag = "Yes" Then
                    bbadRecord = True

                End If
                If sdeleteFlag = "1" Then
                    bbadRecord = True

                End If

            End If


            If bbadRecord = False Then
                outStream.WriteLine(sInLine)
            End If
        Next

        outStream.Close()


    End Sub
    ''' <summary>
    ''' Checks every DOCX or XLSX export, in any letter case, against its &lt;name&gt;-CartoMap.PNG
    ''' in the image library. An export with no image is deleted. An image under 20000 bytes is
    ''' deleted together with its export.
    ''' </summary>
    Private Sub RemoveDudReports(sImageLib As String, sExportFolder As String)

        If Directory.Exists(sExportFolder) = False Then
            Exit Sub
        End If

        Dim sExports As String() = Directory.GetFiles(sExportFolder, "*.*")

        For Each sExport As String In sExports

            Dim sextension As String = Path.GetExtension(sExport).ToUpper
            If sextension = ".DOCX" Or sextension = ".XLSX" Then

                Dim sCoreName As String = Path.GetFileNameWithoutExtension(sExport)


                ' find its image file
                Dim sImageFile As String = sImageLib & "\" & sCoreName & "-CartoMap.PNG"

                If File.Exists(sImageFile) = False Then
                    DeleteFile(sExport)
                    Continue For
                End If

                Dim nlen As Long = GetFileLength(sImageFile)
                If nlen < 20000 Then
                    DeleteFile(sImageFile)
                    DeleteFile(sExport)
                    Continue For
                End If

            End If

        Next

    End Sub


    ''' <summary>
    ''' Rewrites the JFL, dropping records that would be exported again. A record is dropped only if
    ''' it has geometry, class and FOID, a template named after its class exists under the forms
    ''' Templates folder, and the export folder already holds a file named after its FOID.
    ''' </summary>
    Private Sub RemovePreExported(sJFL As String, sFormsFolder As String, sExportFolder As String)
        Dim sInLines() As String = File.ReadAllLines(sJFL)
        Dim sOutStream As New StreamWriter(sJFL)
        For Each sInline As String In sInLines

            Dim bBadRecord As Boolean = False

            Dim sGeom As String = pelritoUtils.ExtractJSONfield("_GEOM", sInline)
            Dim sFoid As String = pelritoUtils.ExtractJSONfield("_FOID", sInline)
            Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sInline)
            If sGeom <> "" And sClass <> "" And sFoid <> "" Then
                ' does this class have a form definiton form ?
                Dim nforms As Integer = pelritoUtils.GetFileCount(pelritoUtils.GetMyDaldarixFormsFolder & "\Templates", sClass & ".*")
                If nforms > 0 Then
                    ' check the export folder for the foid
                    Dim nexports As Integer = pelritoUtils.GetFileCount(sExportFolder, sFoid & ".*")
                    If nexports > 0 Then
                        ' if the form exists in the oupt folder = ignore this jfl for export
                        bBadRecord = True
                    End If

                End If

            End If

            If bBadRecord = False Then
                sOutStream.WriteLine(sInline)
            End If


        Next
        sOutStream.Close()

    End Sub


    ''' <summary>
    ''' Searches the STCMH records for the one nearest the point in X/Y, as long as it is closer
    ''' than 0.5, and returns its manhole-number field. The limit shrinks to each match, so for
    ''' distances 0.4, 0.2 and 0.3 the 0.2 record wins. The result is "" when nothing is within 0.5.
    ''' </summary>
    Private Function GetMhRef(dPt As dPT3d, sLines As List(Of String)) As String

        Dim sReply As String = ""
        Dim nfound As Integer = 0
        Dim dbestDist As Double = 0.5
        For Each line As String In sLines

            Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", line)
            If sClass = "STCMH" Then
                Dim sGeom As String = pelritoUtils.ExtractJSONfield("_GEOM", line)
                Dim dMHpt As New dPT3d(sGeom)
                If pelritoMaths.GetDist(dPt.X, dPt.Y, dMHpt.X, dMHpt.Y) < dbestDist Then
                    sReply = pelritoUtils.ExtractJSONfield(_sMHNUMfield2, line)
                    dbestDist = pelritoMaths.GetDist(dPt.X, dPt.Y, dMHpt.X, dMHpt.Y)
                    nfound += 1
                End If
            End If

        Next

        If nfound = 1 Then Return sReply
        If nfound > 1 Then Return sReply

        Return ""


    End Function

    ''' <summary>
    ''' Returns the coverlev of the first line whose manhole-number field equals sMHref, or 0 if
    ''' there is none. Callers treat 0 as "no level".
    ''' </summary>
    Private Function GetCoverlevel(sMHref As String, sLines As List(Of String)) As Double
        ' loop through the file and get the coverlevel for where the mhref = sMH
        For Each line As String In sLines
            Dim sMHnumber As String = pelritoUtils.ExtractJSONfield(_sMHNUMfield2, line)


            If sMHnumber = sMHref Then
                Dim sCoverlevel As String = pelritoUtils.ExtractJSONfield("coverlev", line)
                Return pelritoUtils.ToDouble(sCoverlevel)
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Finds the manholes at the pipe's first and last vertex. For each end with a reference and a
    ''' positive cover level, it writes invert = cover level − depth. For example, cover 12.500 and
    ''' updepth 1.750 give upinv 10.750, written to three decimals. Any end reference still blank
    ''' afterwards is set to "Unknown".
    ''' </summary>
    Private Function FixSTC25Pipe(sChildLine As String, sLines As List(Of String)) As String

        ' comnvert the gemo into a line
        Dim sGeom As String = pelritoUtils.ExtractJSONfield("_GEOM", sChildLine)
        Dim oPts As New List(Of dPT3d)
        pelritoMaths.WKTtoPTS(sGeom, oPts)

        Dim smhUp As String = GetMhRef(oPts.First, sLines)
        Dim sMhDown As String = GetMhRef(oPts.Last, sLines)

        Dim dlevelUp As Double = GetCoverlevel(smhUp, sLines)
        Dim dLevelDown As Double = GetCoverlevel(sMhDown, sLines)


        If dlevelUp > 0 And smhUp <> "" Then
            Dim dsUPDPTH As Double = pelritoUtils.ToDouble(pelritoUtils.ExtractJSONfield("updepth", sChildLine))
            Dim dupInvert As Double = dlevelUp - dsUPDPTH
            sChildLine = pelritoUtils.ReplaceJSONfield("upinv", dupInvert.ToString("0.000"), sChildLine)
            sChildLine = pelritoUtils.ReplaceJSONfield("upcovlev", dlevelUp.ToString("0.000"), sChildLine)
            sChildLine = pelritoUtils.ReplaceJSONfield(_sUPREFfield, smhUp, sChildLine)

        End If

        If dLevelDown > 0 And sMhDown <> "" Then
            Dim dsDNDPTH As Double = pelritoUtils.ToDouble(pelritoUtils.ExtractJSONfield("dndepth", sChildLine))
            Dim ddownInvert As Double = dLevelDown - dsDNDPTH
            sChildLine = pelritoUtils.ReplaceJSONfield("dninv", ddownInvert.ToString("0.000"), sChildLine)
            sChildLine = pelritoUtils.ReplaceJSONfield("dncovlev", dLevelDown.ToString("0.000"), sChildLine)
            sChildLine = pelritoUtils.ReplaceJSONfield(_sDOWNREFfield, sMhDown, sChildLine)

        End If


        Dim supRef As String = pelritoUtils.ExtractJSONfield(_sUPREFfield, sChildLine)
        If supRef = "" Then sChildLine = pelritoUtils.ReplaceJSONfield(_sUPREFfield, "Unknown", sChildLine)
        Dim sdownREf As String = pelritoUtils.ExtractJSONfield(_sDOWNREFfield, sChildLine)
        If sdownREf = "" Then sChildLine = pelritoUtils.ReplaceJSONfield(_sDOWNREFfield, "Unknown", sChildLine)

        Return sChildLine

    End Function

    ''' <summary>
    ''' Each STCPipe line is fixed against the original, unmodified line list, so manhole lookups
    ''' never see edits made earlier in the loop. Every pipe scans the whole file twice per end, so
    ''' cost grows with pipes times lines.
    ''' </summary>
    Private Sub FixSTC25Links(sJFL As String)
        Dim sInlines As List(Of String) = File.ReadAllLines(sJFL).ToList

        Dim sOutlines As New List(Of String)

        For Each sInline As String In sInlines
            Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sInline)
            If sClass = "STCPipe" Then
                sInline = FixSTC25Pipe(sInline, sInlines)
            End If
            sOutlines.Add(sInline)
        Next
        File.WriteAllLines(sJFL, sOutlines.ToArray)


    End Sub

    ''' <summary>
    ''' Reads a setting from the company's K-Config-&lt;company&gt;.txt in the miniconfigs folder
    ''' under the app path. Returns "" when that file is missing.
    ''' </summary>
    Private Function GetMiniConfigSetting(sCompany As String, sSetting As String) As String

        Dim sCompanyMiniFile As String = pelritoUtils.getAppPath() & "\miniconfigs" & "\K-Config-" & sCompany & ".txt"
        If File.Exists(sCompanyMiniFile) = False Then
            Return ""
        End If

        Return pelritoUtils.GetSetting(sSetting, sCompanyMiniFile)


    End Function

    ''' <summary>
    ''' Finds the first case-insensitive match of class:"&lt;name&gt; in k-sources.txt and cuts the
    ''' text up to the next "}", without the brace. Line breaks are removed and the setting is read
    ''' from that slice. A class name matches by prefix, so the first entry that starts with it is
    ''' the one used.
    ''' </summary>
    Private Function GetDirectConnectionSetting(sCompany As String, sClass As String, sSetting As String) As String

        Dim sFullSourcesFile As String = pelritoUtils.GetMyMasterConsoleRootFolder(sCompany) & "\DesktopData\k-sources.txt"

        If File.Exists(sFullSourcesFile) = False Then
            Return ""
        End If
        Dim sSourcesTxt As String = File.ReadAllText(sFullSourcesFile)

        Dim niPos0 As Integer = sSourcesTxt.ToLower.IndexOf("class:""" & sClass.ToLower)
        If niPos0 < 0 Then
            Return ""
        End If
        Dim niposEnd As Integer = sSourcesTxt.IndexOf("}", niPos0 + 1)
        If niposEnd < 0 Then
            Return ""
        End If

        Dim sConnectionLine As String = sSourcesTxt.Substring(niPos0, niposEnd - niPos0).Replace(Environment.NewLine, "")

        Return pelritoUtils.ExtractJSONfield(sSetting, sConnectionLine)

    End Function

    ''' <summary>
    ''' Works the same way as GetDirectConnectionSetting, but matches name:"&lt;query&gt; in
    ''' k-queries.txt at the company root folder.
    ''' </summary>
    Private Function GetDirectQuerySetting(sCompany As String, sQueryName As String, sSetting As String) As String
        Dim sFullSourcesFile As String = pelritoUtils.GetMyMasterConsoleRootFolder(sCompany) & "\k-queries.txt"

        If File.Exists(sFullSourcesFile) = False Then
            Return ""
        End If
        Dim sSourcesTxt As String = File.ReadAllText(sFullSourcesFile)

        Dim niPos0 As Integer = sSourcesTxt.ToLower.IndexOf("name:""" & sQueryName.ToLower)
        If niPos0 < 0 Then
            Return ""
        End If
        Dim niposEnd As Integer = sSourcesTxt.IndexOf("}", niPos0 + 1)
        If niposEnd < 0 Then
            Return ""
        End If

        Dim sConnectionLine As String = sSourcesTxt.Substring(niPos0, niposEnd - niPos0).Replace(Environment.NewLine, "")

        Return pelritoUtils.ExtractJSONfield(sSetting, sConnectionLine)

    End Function

    ''' <summary>
    ''' Uses file size as the only change signal, kept in a sidecar .history file. A missing history
    ''' counts as changed, but nothing is written then. The new size is saved only when an existing
    ''' history differs, and a same-size edit returns False.
    ''' </summary>
    Private Function FileChanged(sJFL As String) As Boolean

        Dim ssaveFullPath As String = Path.ChangeExtension(sJFL, ".history")

        If File.Exists(ssaveFullPath) = False Then
            Return True
        End If

        Dim sLastSize As String = ReadCompleteFile(ssaveFullPath)

        Dim nlastsize As Long = pelritoUtils.ToLong(sLastSize)

        Dim nnewsize As Long = GetFileLength(sJFL)

        If nlastsize = nnewsize Then
            Return False
        Else
            WriteCompleteFile(ssaveFullPath, nnewsize.ToString)
            Return True
        End If

    End Function

    ''' <summary>
    ''' Turns each line that has a FieldName into a text field definition of width 100. A missing
    ''' form file gives an empty list.
    ''' </summary>
    Private Function ReadFormDefinition(sFORM As String) As List(Of ExportHelper.FieldDefEntry)

        Dim sReply As New List(Of ExportHelper.FieldDefEntry)
        If File.Exists(sFORM) = False Then
            Return sReply
        End If
        Dim sFields() As String = File.ReadAllLines(sFORM)

        For Each sField As String In sFields

            Dim sfieldName As String = pelritoUtils.ExtractJSONfield("FieldName", sField)
            If sfieldName <> "" Then
                sReply.Add(New ExportHelper.FieldDefEntry(sfieldName, "Text", "100", 0))
            End If

        Next

        Return sReply


    End Function

End Class
