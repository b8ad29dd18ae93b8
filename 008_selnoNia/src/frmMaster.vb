' Drives a Windows Forms console that moves job files, forms, images and post-processing files
' between local folders and a remote server. Each of the five transfer methods creates its own
' transfer object and follows the same sequence. It attaches AddProgress to the object's progress
' and error events, reads settings, calls Configure with the account and then connect(True). It
' then moves files one at a time, and on success calls connect(False) and detaches the handlers.
' AddProgress is the shared sink: it writes to the progress box and a daily log file and removes
' the babysit marker each time. After sending, an outbox file is copied to sent, to HTTPoutbox or
' to failed, with the target path built by swapping the word outbox in its path.
Imports System.IO
Imports System.Environment
Imports selnoNia.clsConstants
Imports Ionic.Zip
Imports pelritoJFLtoIceDOCX
Imports pelritoWorksheetParser.pelritoUtils
Imports System.Threading
Imports Newtonsoft.Json
Imports pelritoOLELink

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmMaster
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reset to 5 whenever the automation checkbox changes.
    ''' </summary>
    Dim _iTimeToAction As Integer
    Dim _bISUK As Boolean = True
    Dim _sSingleCompany As String = ""
    Dim _frmPointCloud As frmPointCloud = Nothing
    Dim _bCloseAfterTask As Boolean = False
    Dim _sMHNUMfield2 As String = "STC25ID"
    Dim _sUPREFfield As String = "UpRef"
    Dim _sDOWNREFfield As String = "DnRef"
    Dim _sPortalConfigFolder As String = "C:\\k-matic\\Docs\\WebData"
    Dim _sMasterConsoleDataFolder As String = "C:\k-matic\MasterConsoleData"
    Dim _sMessageFolder As String = "C:\temp\Messages\Outbox"
    Dim _sDigitiserFolder As String = "C:\k-matic\Digitiser"
    Dim _sPortalURL As String = "https://portal.example"
    Dim _bTransferToKStoreNeeded As Boolean = False
    Dim _sForceCompanyNameinFOID As String = ""
    Dim _sNetworkCheck As String = ""
    Dim _bCleanQueryResults As Boolean = True
    Dim _sExtraTaurusMeasurmentType = "Standard"
    Dim _bIncludekCapDateInQuery As Boolean = False
    Dim _bForceSafeSRID As Boolean = False
    Dim _frmWMSCache As frmGenCache

    Private components As System.ComponentModel.IContainer

    Friend WithEvents lstActions As System.Windows.Forms.ListBox
    Friend WithEvents chkAutomationOn As System.Windows.Forms.CheckBox
    Friend WithEvents txtProgress As System.Windows.Forms.TextBox
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents TimerAutomate As System.Windows.Forms.Timer
    Friend WithEvents lnkExtras As System.Windows.Forms.LinkLabel
    Friend WithEvents lblEditActions As System.Windows.Forms.LinkLabel
    Friend WithEvents lblRefresh As System.Windows.Forms.LinkLabel
    Friend WithEvents lnkPointCloudUtils As System.Windows.Forms.LinkLabel
    Friend WithEvents Button1 As System.Windows.Forms.Button

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Reads all lines into memory before opening the same path for writing, because the
    ''' StreamWriter truncates the file when it opens it; reversing that order would lose the
    ''' content. Each line is then written back as it was read.
    ''' </summary>
    Private Function SampleJFLReader(ByVal sJFL As String) As Boolean
        Dim slines() As String = IO.File.ReadAllLines(sJFL)
        Dim oFile As New System.IO.StreamWriter(sJFL)
        For Each sLine As String In slines
            Dim sFOID As String = ExtractJSONfield("_FOID", sLine)
            oFile.WriteLine(sLine)
        Next
        oFile.Close()
        Return True
    End Function

    ''' <summary>
    ''' AddProgress calls this after every message it logs, so the BabySit.MRK marker in the temp
    ''' folder is removed each time progress is reported.
    ''' </summary>
    Private Sub ResetBabysit()
        Dim sBabySit As String = pelritoUtils.GetTempFolder() & "\BabySit.MRK"
        pelritoUtils.DeleteFile(sBabySit)
    End Sub

    ''' <summary>
    ''' CreateDirectory does nothing when the folder already exists, so callers can use the returned
    ''' Cache path straight away.
    ''' </summary>
    Private Function GetCacheFolder() As String
        Dim sCHE As String = pelritoUtils.GetMyDaldarixFolder() & "\Cache"
        Directory.CreateDirectory(sCHE)
        Return sCHE
    End Function
    ''' <summary>
    ''' Runs the chosen action at once, with the automation timer switched off so a timed action
    ''' cannot start during it. Afterwards the timer's state follows chkAutomationOn, so it ends up
    ''' on exactly when the checkbox is checked.
    ''' </summary>
    Private Sub lstActions_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim iIndex As Integer = lstActions.SelectedIndex
        ' With no selection SelectedIndex is -1 and nothing runs.
        If iIndex < 0 Then Exit Sub

        Dim sAction As String = lstActions.Items(iIndex).ToString.Trim
        Dim bWasRunning As Boolean
        If TimerAutomate.Enabled Then
            bWasRunning = True
            TimerAutomate.Enabled = False
        End If
        PerformSingleAction(sAction)

        If chkAutomationOn.Checked Then
            TimerAutomate.Enabled = True
        End If
    End Sub

    Private Sub lstActions_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Toggling automation switches the timer directly and resets _iTimeToAction to 5.
    ''' </summary>
    Private Sub chkAutomationOn_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        TimerAutomate.Enabled = chkAutomationOn.Checked
        _iTimeToAction = 5
    End Sub

    ''' <summary>
    ''' A message beginning with * clears the progress box before it is appended, which starts a
    ''' fresh display. The log goes to MasterConsoleLogs under the server log folder when
    ''' CheckForServerLogFolder returns text, otherwise under the app config folder. There is one
    ''' file per day, named from ShortReadableDate, and each line is prefixed with HH:mm:ss.
    ''' </summary>
    Private Sub AddProgress(ByVal sMsg As String)

        If sMsg.StartsWith("*") Then txtProgress.Text = ""
        txtProgress.AppendText(sMsg & Environment.NewLine)
        Dim sLogFolder As String = pelritoUtils.CheckForServerLogFolder()
        If sLogFolder = "" Then
            sLogFolder = getAppConfigFolder()
        End If
        sLogFolder &= "\MasterConsoleLogs"
        If Not Directory.Exists(sLogFolder) Then Directory.CreateDirectory(sLogFolder)
        Dim dNow As DateTime = DateTime.Now
        sLogFolder &= "\" & pelritoUtils.ShortReadableDate(dNow) & ".TXT"
        Dim sTime As String = dNow.ToString("HH:mm:ss")

        ' If the append fails, for example because another process holds the file, the message is
        ' shown as an error instead of being thrown, so a logging failure does not abort the
        ' caller's transfer.
        Try
            File.AppendAllText(sLogFolder, sTime & " " & sMsg & Environment.NewLine)
        Catch ex As Exception
            pelritoUtils.ShowError("locked Log:" & sTime & " " & sMsg & Environment.NewLine)
        End Try
        ResetBabysit()
        pelritoUtils.pauseForSecs(0.01)
    End Sub


    ''' <summary>
    ''' Extracts only entries whose upper-cased name contains .JPG, so any case matches, into the
    ''' ZIP's own folder, overwriting files that exist. Returns the number extracted, or -1 if the
    ''' ZIP is missing or cannot be opened. A single bad entry is reported and skipped without
    ''' stopping the rest. Example: a.jpg, b.JPG and notes.txt give 2.
    ''' </summary>
    Private Function ExplodePhotoGroup(ByVal sZIP As String) As Integer
        If Not File.Exists(sZIP) Then Return -1
        AddProgress("Unpacking images:" & System.IO.Path.GetFileName(sZIP))

        Dim sFolder As String = Path.GetDirectoryName(sZIP)
        Try
            Dim objZip As New ZipFile(sZIP)
            Dim iCount As Integer = 0
            For Each entry As ZipEntry In objZip.Entries
                Try
                    If entry.FileName.ToUpper.Contains(".JPG") Then
                        ' An entry whose resolved path would fall outside sFolder, such as a name
                        ' with ..\ segments or a rooted name, is reported and not extracted.
                        If Not IsEntryInsideFolder(sFolder, entry.FileName) Then
                            pelritoUtils.ShowError("Problem extracting Photo:" & entry.FileName.ToUpper)
                            Continue For
                        End If
                        entry.Extract(sFolder, ExtractExistingFileAction.OverwriteSilently)
                        iCount += 1
                    End If

                Catch

                    pelritoUtils.ShowError("Problem extracting Photo:" & entry.FileName.ToUpper)
                End Try
            Next
            objZip.Dispose()
            Return iCount
        Catch

            pelritoUtils.ShowError("Invalid Photo Package:" & sZIP)
        End Try
        Return -1

    End Function

    ''' <summary>
    ''' Resolves the base and the combined target to full paths and requires the target to begin
    ''' with the base plus a separator, ignoring case. Example: base C:\Photos\ with entry
    ''' ..\PhotosX\a.jpg resolves to C:\PhotosX\a.jpg, which does not start with C:\Photos\, so the
    ''' result is False. An empty folder means the current directory.
    ''' </summary>
    Private Function IsEntryInsideFolder(ByVal sFolder As String, ByVal sEntryName As String) As Boolean
        Dim sRoot As String = If(String.IsNullOrEmpty(sFolder), ".", sFolder)
        ' Trimming and then re-adding one separator makes C:\Photos and C:\Photos\ the same base,
        ' and the trailing separator stops a sibling such as C:\PhotosX from matching on prefix.
        Dim sBase As String = Path.GetFullPath(sRoot).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim sTarget As String = Path.GetFullPath(Path.Combine(sBase, sEntryName))
        Return sTarget.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Copies a JFL file to the target line by line. On lines that carry a _CLASS value, unquoted
    ''' field names containing a space or hyphen get quotes; all other lines pass through unchanged.
    ''' The target is deleted first, so when the source is missing the target is left absent and
    ''' False is returned. Example: ,Pipe Size:150 becomes ,"Pipe Size":150.
    ''' </summary>
    Private Function mkKmobileXSafe(ByVal sSourceJFL As String, ByVal sTargetJFL As String) As Boolean

        pelritoUtils.DeleteFile(sTargetJFL)
        If Not File.Exists(sSourceJFL) Then Return False

        Dim slines() As String = IO.File.ReadAllLines(sSourceJFL)
        Dim oFile As New System.IO.StreamWriter(sTargetJFL)
        For Each sRawLine As String In slines
            Dim sClass As String = ExtractJSONfield("_CLASS", sRawLine)
            If Not sClass = "" Then
                Dim sFields As List(Of String) = ExtractJSONFieldNames(sRawLine)
                For Each sFieldName As String In sFields
                    If Not sFieldName.StartsWith("""") And (sFieldName.Contains(" ") Or sFieldName.Contains("-")) Then  'field needs protecting from stupid weekday conversion
                        ' The match needs a leading comma and a trailing colon, and Replace
                        ' rewrites every such occurrence on the line.
                        Dim sOldField As String = "," & sFieldName & ":" 'global replace - morally dubious whilst watching the world cup
                        Dim sNewField As String = ",""" & sFieldName & """:"
                        sRawLine = sRawLine.Replace(sOldField, sNewField)
                    End If
                Next
            End If
            oFile.WriteLine(sRawLine)
        Next
        oFile.Close()

        Return True
    End Function

    ''' <summary>
    ''' Turns Outbox into outbox, requires outbox to be in the path, then swaps it for HTTPoutbox to
    ''' build a mirrored target and creates the target's folder. JFL files go through mkKmobileXSafe
    ''' and other files are copied as they are. Example: C:\temp\Messages\Outbox\Jobs\a.JFL maps to
    ''' C:\temp\Messages\HTTPoutbox\Jobs\a.JFL. Replace changes every occurrence in the path, not
    ''' just the first.
    ''' </summary>
    Private Function CopyToHttpOutbox(ByVal sFile As String) As Boolean
        Dim sSource As String = sFile : sFile = sFile.Replace("Outbox", "outbox")
        If Not sFile.Contains("outbox") Then Return False
        Dim sTarget As String = sFile.Replace("outbox", "HTTPoutbox")
        Directory.CreateDirectory(Path.GetDirectoryName(sTarget))
        If System.IO.Path.GetExtension(sFile).ToUpper = ".JFL" Then
            mkKmobileXSafe(sSource, sTarget)
        Else
            pelritoUtils.CopyFile(sSource, sTarget)
        End If

    End Function

    ''' <summary>
    ''' Sends every file in sLocalFolder to sRemoteFolder. Returns the number sent, 0 when the
    ''' folder is missing or empty, or -1 on any connection or send failure. The per-account
    ''' SKIPFTPSEND and SKIPHTTPSEND settings, compared as lower-case true, disable each route.
    ''' </summary>
    Private Function UploadFolder(ByVal sAccount As String, ByVal sLocalFolder As String, ByVal sRemoteFolder As String, ByVal bCopyToSent As Boolean) As Integer
        Dim bByPassFTP As Boolean = False
        Dim bByPassHTTP As Boolean = False
        ' Strips the first K- to get the settings key, for example K-North becomes North.
        Dim sShortAcct As String = ReplaceFirst(sAccount, "K-", "")
        If Not IO.Directory.Exists(sLocalFolder) Then Return 0
        Dim sOutboxFilesForUpload() As String = IO.Directory.GetFiles(sLocalFolder, "*.*")
        If sOutboxFilesForUpload.Count = 0 Then Return 0
        AddProgress(sOutboxFilesForUpload.Count.ToString & " Files to upload")
        Dim ooIFTP As New Rebex.Daldarix.pelritoIFTP
        AddHandler ooIFTP.eProgressMessage, AddressOf AddProgress
        AddHandler ooIFTP.eErrorMessage, AddressOf AddProgress

        If GetConfigSettingMasterConsole(sShortAcct, "SKIPFTPSEND").ToLower = "true" Then bByPassFTP = True
        If GetConfigSettingMasterConsole(sShortAcct, "SKIPHTTPSEND").ToLower = "true" Then bByPassHTTP = True

        ooIFTP.ReadConfigFromSettings()
        ooIFTP.Configure("", sAccount, "", 0)
        Dim bDoHTTPcopy As Boolean = bCopyToSent
        ' When FTP is skipped or connecting fails, nothing is sent. If bCopyToSent is set and HTTP
        ' is not skipped, each file is copied to HTTPoutbox and to failed, then deleted from the
        ' outbox. Otherwise the files stay for a later run. Either way -1 is returned.
        If bByPassFTP OrElse Not ooIFTP.connect(True) Then
            If bDoHTTPcopy And Not bByPassHTTP Then
                For Each sLocalFile As String In sOutboxFilesForUpload
                    CopyToHttpOutbox(sLocalFile)
                    CopyToFailed(sLocalFile)
                    pelritoUtils.DeleteFile(sLocalFile)
                Next

            End If

            Return -1
        End If


        Dim iCountUploaded As Integer = 0

        ' A file is deleted only after it has been sent and copied to sent and HTTPoutbox. A
        ' failure partway therefore leaves the failing file and the rest in place for a retry,
        ' while those already sent are gone.
        For Each sLocalFile As String In sOutboxFilesForUpload

            Dim sRemoteFile As String = sRemoteFolder & "/" & Path.GetFileName(sLocalFile)

            If Not ooIFTP.SendToFTP(sLocalFile, sRemoteFile, False) Then
                ooIFTP.connect(False)
                Return -1
            End If
            iCountUploaded += 1
            If bCopyToSent Then
                CopyToSent(sLocalFile)
                If Not bByPassHTTP Then CopyToHttpOutbox(sLocalFile)
            End If
            pelritoUtils.DeleteFile(sLocalFile)
            AddProgress("Uploaded " & iCountUploaded.ToString & "/" & sOutboxFilesForUpload.Count.ToString)
        Next
        ooIFTP.connect(False)
        RemoveHandler ooIFTP.eProgressMessage, AddressOf AddProgress
        RemoveHandler ooIFTP.eErrorMessage, AddressOf AddProgress

        Return iCountUploaded
    End Function

    ''' <summary>
    ''' Uses the same connect, send and disconnect sequence as UploadFolder for one file, but with
    ''' no SKIP settings and no sent or HTTP copies, and the local file is kept. Returns 1 on
    ''' success, 0 if the file is missing, or -1 on failure.
    ''' </summary>
    Private Function UploadSingleFile(ByVal sAccount As String, ByVal sLocalFile As String, ByVal sRemoteFolder As String) As Integer
        If Not File.Exists(sLocalFile) Then Return 0
        AddProgress("Single File upload")

        Dim ooIFTP As New Rebex.Daldarix.pelritoIFTP
        AddHandler ooIFTP.eProgressMessage, AddressOf AddProgress
        AddHandler ooIFTP.eErrorMessage, AddressOf AddProgress

        ooIFTP.ReadConfigFromSettings()
        ooIFTP.Configure("", sAccount, "", 0)
        If Not ooIFTP.connect(True) Then
            Return -1
        End If


        Dim sRemoteFile As String = sRemoteFolder & "/" & Path.GetFileName(sLocalFile)

        If Not ooIFTP.SendToFTP(sLocalFile, sRemoteFile, False) Then
            ooIFTP.connect(False)
            Return -1
        End If
        AddProgress("Uploaded OK")
        ooIFTP.connect(False)
        RemoveHandler ooIFTP.eProgressMessage, AddressOf AddProgress
        RemoveHandler ooIFTP.eErrorMessage, AddressOf AddProgress

        Return 1
    End Function

    ''' <summary>
    ''' Mirrors the outbox path with sent in place of outbox. Returns False when the source is
    ''' missing or the path has no Outbox or outbox, otherwise CopyFile's result.
    ''' </summary>
    Private Function CopyToSent(ByVal sFile As String)
        If Not File.Exists(sFile) Then Return False
        Dim sSource As String = sFile : sFile = sFile.Replace("Outbox", "outbox")
        If Not sFile.Contains("outbox") Then Return False
        Dim sTarget As String = sFile.Replace("outbox", "sent")
        Directory.CreateDirectory(Path.GetDirectoryName(sTarget))
        Return pelritoUtils.CopyFile(sSource, sTarget)
    End Function

    ''' <summary>
    ''' Same mapping with failed in place of outbox; UploadFolder calls it when sending was bypassed
    ''' or the connection failed.
    ''' </summary>
    Private Function CopyToFailed(ByVal sFile As String)
        If Not File.Exists(sFile) Then Return False
        Dim sSource As String = sFile : sFile = sFile.Replace("Outbox", "outbox")
        If Not sFile.Contains("outbox") Then Return False
        Dim sTarget As String = sFile.Replace("outbox", "failed")
        Directory.CreateDirectory(Path.GetDirectoryName(sTarget))
        Return pelritoUtils.CopyFile(sSource, sTarget)
    End Function
    ''' <summary>
    ''' Each immediate subfolder of the outbox root is uploaded to a remote folder with the same
    ''' name, with sent and HTTP copies on. Per-folder results, including -1, are not checked, so
    ''' one failing folder does not stop the others.
    ''' </summary>
    Private Sub UploadOutbox(ByVal sAccount As String, ByVal sOutboxRoot As String)
        Dim sFolders() As String = Directory.GetDirectories(sOutboxRoot)
        For Each sFolder As String In sFolders
            Dim sRemoteFolder As String = Path.GetFileName(sFolder)
            UploadFolder(sAccount, sFolder, sRemoteFolder, True)
        Next


    End Sub

    ''' <summary>
    ''' Uploads the forms folder to /Forms, either file by file or, with bZip, as a single
    ''' FormPackage.ZSN, then records iCheckSum as the audit. Returns 0 when the folder is missing,
    ''' empty or SKIPFTPSEND is true, -1 on failure, or otherwise the number sent.
    ''' </summary>
    Private Function UploadAllFormsNow(ByVal sAccount As String, ByVal sFormFolder As String, ByVal iCheckSum As Long,
                                       ByVal bZip As Boolean) As Integer
        Dim sShortAcct As String = ReplaceFirst(sAccount, "K-", "")
        If Not IO.Directory.Exists(sFormFolder) Then Return 0
        If GetConfigSettingMasterConsole(sShortAcct, "SKIPFTPSEND").ToLower = "true" Then Return 0

        Dim lFormsFilesForUpload As List(Of String) = Directory.GetFiles(sFormFolder, "*.*").ToList
        Dim sRemoteFolder As String = "/Forms"
        If lFormsFilesForUpload.Count = 0 Then Return 0
        If bZip Then
            ' Audit.txt is removed before zipping so the old checksum is not packed with the
            ' forms.
            pelritoUtils.DeleteFile(sFormFolder & "\Audit.txt")
            Dim sPackageZSN As String = sFormFolder & "\FormPackage.ZSN"
            pelritoUtils.DeleteFile(sPackageZSN)
            ' ZipFolder changes the extension to .ZIP and zips the folder's files; the result is
            ' then renamed to .ZSN.
            Dim sTempZip As String = ZipFolder(sPackageZSN, "*.*")
            If sTempZip = "" Then Return 0
            pelritoUtils.RenameFile(sTempZip, sPackageZSN)
            lFormsFilesForUpload.Clear()
            lFormsFilesForUpload.Add(sPackageZSN)
        End If

        AddProgress(lFormsFilesForUpload.Count.ToString & " Forms to upload")

        Dim ooIFTP As New Rebex.Daldarix.pelritoIFTP
        AddHandler ooIFTP.eProgressMessage, AddressOf AddProgress
        AddHandler ooIFTP.eErrorMessage, AddressOf AddProgress

        ooIFTP.ReadConfigFromSettings()
        ooIFTP.Configure("", sAccount, "", 0)
        If Not ooIFTP.connect(True) Then
            Return -1
        End If


        Dim iCountUploaded As Integer = 0

        For Each sLocalFile As String In lFormsFilesForUpload

            Dim sRemoteFile As String = sRemoteFolder & "/" & Path.GetFileName(sLocalFile)

            If Not ooIFTP.SendToFTP(sLocalFile, sRemoteFile, False) Then
                ooIFTP.connect(False)
                Return -1
            End If
            iCountUploaded += 1
            AddProgress("Uploaded " & iCountUploaded.ToString & "/" & lFormsFilesForUpload.Count.ToString)
        Next
        ' The checksum is sent as /Forms/Audit.TXT only after every form has gone, and the local
        ' Audit.TXT is written only once that send succeeds. UploadFormsIfNeeded compares against
        ' this local copy, so a partial upload keeps the old value and causes a retry next time.
        WriteCompleteFile(sFormFolder & "\Audit.TMP", iCheckSum.ToString)
        If Not ooIFTP.SendToFTP(sFormFolder & "\Audit.TMP", "/Forms/Audit.TXT", True) Then ooIFTP.connect(False) : Return -1
        WriteCompleteFile(sFormFolder & "\Audit.TXT", iCheckSum.ToString)
        ooIFTP.connect(False)
        RemoveHandler ooIFTP.eProgressMessage, AddressOf AddProgress
        RemoveHandler ooIFTP.eErrorMessage, AddressOf AddProgress

        Return iCountUploaded

    End Function

    ''' <summary>
    ''' Picks the most recently written .JSN file, the first after sorting by LastWriteTime
    ''' descending, and passes it to CreateCSSEntry. The target is the portal folder plus the
    ''' account without its K- prefix. At least one .JSN must exist, since First is used with no
    ''' fallback.
    ''' </summary>
    Private Sub RebuildLatestCSS(ByVal sAccount As String, ByVal sFormFolder As String, ByVal sPortalFolder As String)
        If Not Directory.Exists(sFormFolder) Then Exit Sub
        Dim oFI As New IO.DirectoryInfo(sFormFolder)
        Dim olstFiles() As IO.FileInfo
        olstFiles = oFI.GetFiles("*.JSN")
        Dim sLatestCSSName As String = (From f In olstFiles Order By f.LastWriteTime Descending).First.FullName

        Dim sCSSTarget As String = sPortalFolder & "\" & ReplaceFirst(sAccount, "K-", "")
        Dim ooCusto As New pelrito.Portal.clsCustomisations
        ooCusto.CreateCSSEntry(sLatestCSSName, sCSSTarget, False)
    End Sub

    ''' <summary>
    ''' Sums GetFileCheckSum over the .JSN files and compares the total with the number stored in
    ''' the local Audit.TXT. Example: checksums 120 and 75 give 195; if Audit.TXT holds 195, nothing
    ''' is sent. Otherwise every file in the folder is uploaded unzipped along with the new sum.
    ''' </summary>
    Private Sub UploadFormsIfNeeded(ByVal sAccount As String, ByVal sFormFolder As String)
        Dim lstJSNFormsFiles() As String = Directory.GetFiles(sFormFolder, "*.JSN")
        AddProgress("Validating Forms: " & lstJSNFormsFiles.Count())
        Dim iGroupCheckSum As Long
        For Each sFile As String In lstJSNFormsFiles
            iGroupCheckSum += GetFileCheckSum(sFile)
        Next

        Dim sAuditOnPort As String = sFormFolder & "\Audit.TXT"
        Dim sPortFormsCS As String = ReadCompleteFile(sAuditOnPort)
        If ToLong(sPortFormsCS) = iGroupCheckSum Then
            AddProgress("Forms OK")
            Exit Sub
        End If

        UploadAllFormsNow(sAccount, sFormFolder, iGroupCheckSum, False)
        Exit Sub
    End Sub
    ''' <summary>
    ''' Changes the extension to .ZIP and deletes any old archive there. It then adds every file
    ''' matching sWild from that archive's folder at the archive root, since the entry path is
    ''' empty. Example: FormPackage.ZSN becomes FormPackage.ZIP in the same folder.
    ''' </summary>
    Private Function ZipFolder(ByVal sZIP As String, Optional sWild As String = "*.*") As String
        sZIP = Path.ChangeExtension(sZIP, ".ZIP")
        pelritoUtils.DeleteFile(sZIP)
        Dim sFiles() As String = Directory.GetFiles(Path.GetDirectoryName(sZIP), sWild)
        Dim oZIP As New ZipFile(sZIP)
        For Each sFile As String In sFiles
            oZIP.AddFile(sFile, "")
        Next
        oZIP.Save()
        oZIP = Nothing
        Return sZIP
    End Function

    ''' <summary>
    ''' Adds files matching sWild from sFolder flat at the archive root. With bDelAfterAdd the
    ''' originals are deleted only after Save, so a save that throws leaves them in place.
    ''' </summary>
    Private Function ZipSpecificFiles(ByVal sFolder As String, ByVal sWild As String, ByVal sZip As String, ByVal bDelAfterAdd As Boolean) As String
        Directory.CreateDirectory(Path.GetDirectoryName(sZip))
        pelritoUtils.DeleteFile(sZip)
        Dim sFiles() As String = Directory.GetFiles(sFolder, sWild)
        Dim oZIP As New Ionic.Zip.ZipFile(sZip)
        For Each sFile As String In sFiles
            oZIP.AddFile(sFile, "")
        Next
        oZIP.Save()
        oZIP = Nothing
        If bDelAfterAdd Then
            For Each sFile As String In sFiles
                pelritoUtils.DeleteFile(sFile)
            Next
        End If
        Return sZip
    End Function

    ''' <summary>
    ''' For each .SHP in sSHPFolder, zips every file in sStagingArea sharing its base name into one
    ''' archive, with spaces turned to underscores, and deletes the packed files. Example: Main
    ''' Line.SHP packs Main Line.SHP, .DBF, .SHX and .PRJ into Main_Line.ZIP.
    ''' </summary>
    Private Function ZipSHPSeparateSHPFiles(ByVal sSHPFolder As String, ByVal sStagingArea As String) As Boolean

        Dim sSHPs() As String = Directory.GetFiles(sSHPFolder, "*.SHP")
        For Each sSHP As String In sSHPs
            ZipSpecificFiles(sStagingArea, Path.GetFileNameWithoutExtension(sSHP) & ".*", sStagingArea & "\" & Path.GetFileNameWithoutExtension(sSHP).Replace(" ", "_") & ".ZIP", True)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Renames within the same folder and keeps the extension. Any existing file with the new name
    ''' is deleted first so the rename can go ahead.
    ''' </summary>
    Private Function RenameIndividualSHPCompent(ByVal sSHP As String, ByVal sNewName As String)
        Dim sNewSHP As String = Path.GetDirectoryName(sSHP) & "\" & sNewName & Path.GetExtension(sSHP)
        pelritoUtils.DeleteFile(sNewSHP)
        pelritoUtils.RenameFile(sSHP, sNewSHP)
    End Function

    ''' <summary>
    ''' Appends sSuffix to the base name of each shapefile's .SHP, .DBF, .SHX and .PRJ. Example:
    ''' roads.SHP with _v2 gives roads_v2.SHP, roads_v2.DBF and so on. The companion paths are
    ''' derived from the original .SHP path, so renaming the .SHP first does not affect them.
    ''' </summary>
    Private Function RenameSHPCompoents(ByVal sStagingArea As String, ByVal sSuffix As String) As Boolean
        Dim sSHPs() As String = Directory.GetFiles(sStagingArea, "*.SHP")
        For Each sSHP As String In sSHPs
            Dim sNewName As String = Path.GetFileNameWithoutExtension(sSHP) & sSuffix
            RenameIndividualSHPCompent(sSHP, sNewName)
            RenameIndividualSHPCompent(Path.ChangeExtension(sSHP, ".DBF"), sNewName)
            RenameIndividualSHPCompent(Path.ChangeExtension(sSHP, ".SHX"), sNewName)
            RenameIndividualSHPCompent(Path.ChangeExtension(sSHP, ".PRJ"), sNewName)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Lists the remote folder, \MobileSends unless another is given, and keeps only .JPG and .ZIP
    ''' names. Each file is downloaded into sFinalFolder, and ZIPs are unpacked there through
    ''' ExplodePhotoGroup. Returns the number downloaded, or -1 on a connect, listing or transfer
    ''' failure.
    ''' </summary>
    Private Function DownloadImages(ByVal sAccounts As String, ByVal Instruction As String, ByVal sFinalFolder As String,
                                    Optional ByVal sSpecificRemoteFolder As String = "") As Integer
        Dim ooIFTP As New Rebex.Daldarix.pelritoIFTP

        Dim sRemoteFolder As String = "\MobileSends"
        If sSpecificRemoteFolder <> "" Then
            sRemoteFolder = sSpecificRemoteFolder
        End If
        AddHandler ooIFTP.eProgressMessage, AddressOf AddProgress
        AddHandler ooIFTP.eErrorMessage, AddressOf AddProgress
        ooIFTP.ReadConfigFromSettings()
        ooIFTP.Configure("", sAccounts, "", 0)
        If Not ooIFTP.connect(True) Then
            Return -1
        End If
        Dim lstFiles As List(Of String)
        lstFiles = ooIFTP.GetFileList(sRemoteFolder)
        If lstFiles Is Nothing Then ooIFTP.connect(False) : Return -1
        'filter to image types
        Dim j As Integer = 0
        ' Removing an item shifts later ones down, so j is stepped back to re-examine the same
        ' index. Example: for a.JPG, b.txt, c.zip, b.txt is removed at j=1, j returns to 1, and
        ' c.zip, now at index 1, is checked and kept.
        Do While j < lstFiles.Count
            Dim sFile As String = lstFiles.Item(j)
            Dim sExt As String = Path.GetExtension(sFile).ToUpper
            If Not (sExt = ".JPG" Or sExt = ".ZIP") Then
                lstFiles.RemoveAt(j)
                j -= 1
            End If
            j += 1
        Loop

        Dim iCountRemote As Integer = lstFiles.Count()
        AddProgress(iCountRemote.ToString & " Files to download")

        Dim iCount As Integer = 0
        For Each sRemoteFile As String In lstFiles

            Dim sLocalFile As String = sFinalFolder & "\" & System.IO.Path.GetFileName(sRemoteFile)

            If Not ooIFTP.RetrieveFromFTP(sRemoteFile, sLocalFile, True) Then
                ooIFTP.connect(False)
                Return -1
            End If
            If System.IO.Path.GetExtension(sLocalFile).ToUpper = ".ZIP" Then
                ExplodePhotoGroup(sLocalFile)
            End If
            pauseForSecs(0.1)
            iCount += 1
            AddProgress("Downloaded " & iCount & "/" & iCountRemote)
        Next
        ooIFTP.connect(False)
        RemoveHandler ooIFTP.eProgressMessage, AddressOf AddProgress
        RemoveHandler ooIFTP.eErrorMessage, AddressOf AddProgress
        Return iCount
    End Function

    ''' <summary>
    ''' Makes two passes over one listing of \MobilePPSends: first .SSF files go into
    ''' PostProLibrary, then .PPJFL files go into inbox renamed to .JFL. Library files therefore
    ''' arrive before job files. iCountRemote counts every listed file, so progress can finish below
    ''' the total, for example 3/5, when other types are listed.
    ''' </summary>
    Private Function DownloadPostPro(ByVal sAccounts As String, ByVal Instruction As String,
                                     ByVal sFinalDesktopDataFolder As String) As Integer
        Dim ooIFTP As New Rebex.Daldarix.pelritoIFTP
        AddHandler ooIFTP.eProgressMessage, AddressOf AddProgress
        AddHandler ooIFTP.eErrorMessage, AddressOf AddProgress
        ooIFTP.ReadConfigFromSettings()
        ooIFTP.Configure("", sAccounts, "", 0)
        If Not ooIFTP.connect(True) Then
            Return -1
        End If
        Dim lstFiles As List(Of String)
        lstFiles = ooIFTP.GetFileList("\MobilePPSends")
        If lstFiles Is Nothing Then ooIFTP.connect(False) : Return -1
        Dim iCountRemote As Integer = lstFiles.Count()
        AddProgress(iCountRemote.ToString & " Files to download")
        Dim iCount As Integer = 0
        For Each sRemoteFile As String In lstFiles
            If System.IO.Path.GetExtension(sRemoteFile).ToUpper = ".SSF" Then
                Dim sLocalFile As String = sFinalDesktopDataFolder & "\PostProLibrary\" & System.IO.Path.GetFileName(sRemoteFile)
                If Not ooIFTP.RetrieveFromFTP(sRemoteFile, sLocalFile, True) Then
                    ooIFTP.connect(False)
                    Return -1
                End If
                pauseForSecs(0.1)
                iCount += 1
                AddProgress("Downloaded " & iCount & "/" & iCountRemote)
            End If
        Next
        For Each sRemoteFile As String In lstFiles
            If System.IO.Path.GetExtension(sRemoteFile).ToUpper = ".PPJFL" Then
                Dim sLocalFile As String = sFinalDesktopDataFolder & "\inbox" _
                & "\" & System.IO.Path.GetFileNameWithoutExtension(sRemoteFile) & ".JFL"

                If Not ooIFTP.RetrieveFromFTP(sRemoteFile, sLocalFile, True) Then
                    ooIFTP.connect(False)
                    Return -1
                End If
                pauseForSecs(0.1)
                iCount += 1
                AddProgress("Downloaded " & iCount & "/" & iCountRemote)
            End If
        Next
        ooIFTP.connect(False)
        RemoveHandler ooIFTP.eProgressMessage, AddressOf AddProgress
        RemoveHandler ooIFTP.eErrorMessage, AddressOf AddProgress
        Return iCount
    End Function

    Private Sub Pause(ByVal sSecs As String)
        pauseForSecs(ToDouble(sSecs))
    End Sub

    ''' <summary>
    ''' Only headers containing NAME: are handled, and a ClientPortal value overrides the requested
    ''' company. If the result differs from the Company field, the first line gets COMPANY set to
    ''' the new value and OLDCOMPANY set to the previous one. Example: Company A, ClientPortal B and
    ''' request C give COMPANY B and OLDCOMPANY A.
    ''' </summary>
    Private Sub ValidateCompanyHeader(ByVal sJFL As String, ByVal sCompany As String)
        Dim sHeader As String = pelritoUtils.GetJobHeaderLine(sJFL)
        If Not sHeader.ToUpper.Contains("NAME:") Then Exit Sub
        Dim sExistingCompany As String = pelritoUtils.ExtractJSONfield("Company", sHeader)
        Dim sForceCompanyinJFL As String = pelritoUtils.ExtractJSONfield("ClientPortal", sHeader)

        If Not sForceCompanyinJFL = "" Then
            sCompany = sForceCompanyinJFL
        End If

        If sExistingCompany = sCompany Then Exit Sub
        Dim lInbox As List(Of String) = File.ReadAllLines(sJFL).ToList
        lInbox(0) = pelritoUtils.ReplaceJSONfield("COMPANY", sCompany, lInbox(0))
        lInbox(0) = pelritoUtils.ReplaceJSONfield("OLDCOMPANY", sExistingCompany, lInbox(0))
        File.WriteAllLines(sJFL, lInbox.ToArray)

    End Sub


End Class
