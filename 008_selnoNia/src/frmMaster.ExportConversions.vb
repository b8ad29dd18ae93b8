Imports fenveNia
Imports System.IO
Imports Ionic.Zip

Partial Public Class frmMaster
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' A command line with a space is split into exe (field 0) and argument (field 1), and that
    ''' argument replaces sParam. Only the second space-separated token is kept. A name without a
    ''' backslash is resolved against the app folder, e.g. "conv.exe job.jfl" runs
    ''' &lt;appPath&gt;\conv.exe with "job.jfl".
    ''' </summary>
    Private Sub Execute(ByVal sApp As String, ByVal sParam As String)
        If sApp.Contains(" ") Then
            sParam = getCSVField(1, sApp, " ")
            sApp = getCSVField(0, sApp, " ")
        End If
        If Not sApp.Contains("\") Then
            sApp = getAppPath() & "\" & sApp
        End If
        StartNewApp(sApp, sParam, True, True, False)
    End Sub

    ''' <summary>
    ''' Downloads everything under the FTP MobileSends folder into the local root, or into its
    ''' TransferQueue\Inbox when the root is not already an inbox or JFL queue folder. Each file
    ''' lands under a .ftp name first and is renamed only after empty files are dropped and JFL
    ''' headers are checked. Returns False on a failed connect, listing or retrieve, and True
    ''' otherwise, including when nothing matched.
    ''' </summary>
    Private Function FullDownload(sAccount As String, sLocalRoot As String, sFilter As String) As Boolean
        Dim oFTP As New pelritoIFTP
        Dim sKRoot As String = "\MobileSends"
        Dim bINBOX As Boolean = True
        ' "\Inbox" is matched case-sensitively, while "\jflqueue" is matched ignoring case.
        If sLocalRoot.Contains("\Inbox") Then
            bINBOX = False
        End If
        If sLocalRoot.ToLower.Contains("\jflqueue") Then
            bINBOX = False
        End If
        Dim sLocalFolder As String = sLocalRoot
        If bINBOX Then
            sLocalFolder = sLocalFolder & "\TransferQueue\Inbox"
        End If
        Directory.CreateDirectory(sLocalFolder)
        AddHandler oFTP.eProgressMessage, AddressOf AddProgress
        AddHandler oFTP.eErrorMessage, AddressOf AddProgress
        oFTP.ReadConfigFromSettings()
        oFTP.Configure("", sAccount, "", 0)
        If oFTP.connect(True) = False Then Return False
        Dim sFiles As List(Of String) = oFTP.GetFileList(sKRoot)
        If sFiles Is Nothing Then
            oFTP.connect(False)
            Return False
        End If
        Dim sJFLfn As String = ReplaceFirst(sAccount, "K-", "")
        Dim i As Integer = 0
        'precheck filter
        While i < sFiles.Count
            Dim sFile As String = sFiles(i)
            If Path.GetExtension(sFile).ToUpper = ".TMP" Then
                sFiles.RemoveAt(i)
                i = i - 1
            Else
                If Not sFilter = "" Then
                    ' The file name is upper-cased but the filter is not, so only an upper-case
                    ' filter can match.
                    If Not sFile.ToUpper.Contains(sFilter) Then
                        sFiles.RemoveAt(i)
                        i = i - 1
                    End If
                End If
            End If
            i = i + 1
        End While

        Dim iCount As Integer = sFiles.Count
        If iCount = 0 Then
            AddProgress("No Data to download")
            oFTP.connect(False)
            Return True
        End If
        AddProgress(iCount.ToString & " Files to download")
        Dim iNow As Integer = 0
        For Each sFile In sFiles
            Dim sLocalName = sLocalFolder & "\" & Path.GetFileName(sFile)
            ' Downloading to a .ftp name means a partly written or unchecked file never carries
            ' its final name.
            Dim sFTPfn As String = Path.ChangeExtension(sLocalName, ".ftp")

            If oFTP.RetrieveFromFTP(sFile, sFTPfn, True) = False Then
                oFTP.connect(False)
                Return False
            End If
            pauseForSecs(0.1)
            ' A zero-length download is deleted, so the rename below is skipped for it.
            If GetFileLength(sFTPfn) = 0 Then
                DeleteFile(sFTPfn)
            Else
                If Path.GetExtension(sLocalName).ToUpper = ".JFL" Then
                    ' The header is checked against the company name with "K-" removed.
                    ValidateCompanyHeader(sFTPfn, sJFLfn)
                End If
            End If
            If File.Exists(sFTPfn) = True Then
                RenameFile(sFTPfn, sLocalName)
            End If
            iNow = iNow + 1
            AddProgress("Downloaded " & iNow & "/" & iCount)
        Next
        oFTP.connect(False)
        RemoveHandler oFTP.eProgressMessage, AddressOf AddProgress
        RemoveHandler oFTP.eErrorMessage, AddressOf AddProgress
        Return True
    End Function

    Private Function TransferOutbox(sAccount As String, sLocalRoot As String) As Boolean
        Dim oFTP As New pelritoIFTP
        Dim sKRoot As String = "\"
        Dim sLocalFolder As String = sLocalRoot & "\TransferQueue\HTTPoutbox"
        Directory.CreateDirectory(sLocalFolder)

        AddHandler oFTP.eProgressMessage, AddressOf AddProgress
        AddHandler oFTP.eErrorMessage, AddressOf AddProgress
        oFTP.ReadConfigFromSettings()
        oFTP.Configure("", sAccount, "", 0)
        If oFTP.connect(True) = False Then Return False
        Dim sFiles As New List(Of String)
        If Not oFTP.GetRecursiveFileList(sKRoot, sFiles) Then
            oFTP.connect(False)
            Return False
        End If
        Dim iCount As Integer = 0
        Dim iNow As Integer = 0
        Dim iTotal As Integer = sFiles.Count
        For Each sFile In sFiles
            Dim bIGNORE As Boolean = False
            If sFile.Contains("globalsync") Or sFile.Contains("MobileSends") Or sFile.Contains("Forms") Then
                bIGNORE = True
            End If
            If Not sFile.ToUpper.Contains(".JFL") Then
                bIGNORE = True
            End If

            If Not bIGNORE Then
                ' List entries can carry extra text after "=". Only the part before the first "="
                ' is used as the remote path.
                sFile = getCSVField(0, sFile, "=")
                Dim sUser As String = getCSVField(0, sFile.Trim("\"), "\")
                Dim sName As String = Path.GetFileName(sFile)
                Dim sLocalName = sLocalFolder & "\" & sUser & "\" & Path.GetFileName(sName)
                Directory.CreateDirectory(sLocalFolder & "\" & sUser)

                If oFTP.RetrieveFromFTP(sFile, sLocalName, True) = False Then
                    oFTP.connect(False)
                    Return False
                End If
                pauseForSecs(0.1)
                If GetFileLength(sLocalName) = 0 Then
                    DeleteFile(sLocalName)
                End If
                iNow = iNow + 1
            End If

            ' Progress reports downloaded files against every listed entry, so it reaches the
            ' total only when every entry was a wanted JFL.
            AddProgress("Downloaded " & iNow & "/" & iTotal)
        Next
        oFTP.connect(False)
        RemoveHandler oFTP.eProgressMessage, AddressOf AddProgress
        RemoveHandler oFTP.eErrorMessage, AddressOf AddProgress
        Return True
    End Function

    ''' <summary>
    ''' Creates the target folder, sets the converter's EXPORTTOFORMSPEC option, and returns the
    ''' converter's success flag. The error text is not passed back.
    ''' </summary>
    Private Function ConvertJFLtoCSV(sJFL As String, sCSV As String) As Boolean
        Dim oConvert As New JFLtoASCII
        Dim sError As String = ""
        Directory.CreateDirectory(Path.GetDirectoryName(sCSV))
        oConvert.SetConversionSetting("EXPORTTOFORMSPEC", "True")
        Return oConvert.ConvertJFLtoCSV(sJFL, sCSV, False, False, False, sError)
    End Function

    Private Function UpdateDownloadsInfoFile(sKDownloadsTXT As String, sJobName As String, sCSV As String) As String
        Dim sOld() As String = IO.File.ReadAllLines(sKDownloadsTXT)
        Dim oSW As New StreamWriter(sKDownloadsTXT)
        oSW.WriteLine("{")
        Dim sBaseURL As String = GetConfigSetting("PORTALDOWNLOADLINK")
        If sBaseURL = "" Then
            sBaseURL = "https://downloads.example/Reports"
        End If
        Dim sURL As String = sBaseURL & "/" & Path.GetFileName(sCSV)
        Dim sKey As String = sJobName & " @" & pelritoUtils.StandardDate(DateTime.Now, True)
        Dim sLine As String = pelritoUtils.mkJSONpair("""" & sKey & """", sURL) & ","
        oSW.WriteLine(sLine)
        For Each sz As String In sOld
            If sz.Length > 10 Then
                oSW.WriteLine(sz)
            End If
        Next
        oSW.WriteLine("}")
        oSW.Close()
        Return sURL
    End Function

    ''' <summary>
    ''' Converts each new inbox JFL to "&lt;company&gt;-&lt;job&gt;.CSV" in the download location.
    ''' Each success is recorded in the company's K-Downloads.TXT and marked with a .mrk file. A
    ''' failed conversion leaves no mark.
    ''' </summary>
    Private Function FullConvert(sAccount As String, sLocalRootFolder As String, sDownloadLocation As String)
        Dim sJFLfn As String = ReplaceFirst(sAccount, "K-", "")
        Dim sInbox As String = sLocalRootFolder & "\TransferQueue\Inbox"
        Dim sRespFolder As String = sLocalRootFolder & "\Forms"
        SetConfigSetting("DESKTOPFORMSFOLDER", sRespFolder)
        Dim sQRY As String = "*.JFL"
        Dim sAllJFL() As String = Directory.GetFiles(sInbox, sQRY)
        For Each sJFL As String In sAllJFL
            Dim sMARK = Path.ChangeExtension(sJFL, ".mrk")
            If Not isNewFile(sJFL) Then
                Continue For
            End If

            Dim sOutputFile = sDownloadLocation & "\" & sJFLfn & "-" & Path.GetFileNameWithoutExtension(sJFL) & ".CSV"
            If ConvertJFLtoCSV(sJFL, sOutputFile) Then
                UpdateDownloadsInfoFile(_sPortalConfigFolder & "\" & sJFLfn & "\K-Downloads.TXT", Path.GetFileNameWithoutExtension(sJFL), sOutputFile)
                WriteCompleteFile(sMARK, "Converted at " & StandardDate(DateTime.Now, True))
            End If
        Next
    End Function
    ''' <summary>
    ''' Returns every field value containing .JPG or .PNG. Each line is upper-cased first, so both
    ''' the field names and the returned file names are upper case. A single value can hold several
    ''' names separated by ";", which CopyListOfFiles splits.
    ''' </summary>
    Private Function ExtractAllPhotoNamesFromJFL(sJFL As String) As List(Of String)
        Dim sJPGS As New List(Of String)
        'load records from JFL
        Dim sRECs As String() = File.ReadAllLines(sJFL)
        For Each sREC As String In sRECs
            Dim bPHOTO As Boolean = False
            sREC = sREC.ToUpper
            If sREC.Contains(".JPG") Or sREC.Contains(".PNG") Then
                bPHOTO = True
            End If
            If bPHOTO = True Then
                Dim sRecFields As List(Of String) = ExtractJSONFieldNames(sREC)
                For Each sField As String In sRecFields
                    Dim sValue As String = ExtractJSONfield(sField, sREC)
                    'are these media fields?
                    If sValue.Contains(".JPG") Or sValue.Contains(".PNG") Then
                        sJPGS.Add(sValue)
                    End If
                Next
            End If
        Next
        Return sJPGS

    End Function
    ''' <summary>
    ''' The base is normalised to end in exactly one separator, so "C:\A" does not accept "C:\AB\x".
    ''' Paths are resolved before the case-insensitive prefix test, e.g. "C:\Data\..\Other\f.jpg"
    ''' under "C:\Data" gives False. Any path error also gives False.
    ''' </summary>
    Private Shared Function IsInsideFolder(sBase As String, sPath As String) As Boolean
        Try
            Dim sFullBase As String = Path.GetFullPath(sBase & "\").TrimEnd("\"c, Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim sFull As String = Path.GetFullPath(sPath)
            Return sFull.StartsWith(sFullBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function
    Private Sub CopyToFolder(sSourceFolder As String, sTargetFolder As String, sfile As String, bDeleteAfterCopy As Boolean)
        Dim sSource As String = sSourceFolder & "\" & sfile
        Dim sTarget As String = sTargetFolder & "\" & sfile
        ' The copy is skipped when the file name would take either side outside its folder, such
        ' as a name containing "..".
        If Not IsInsideFolder(sSourceFolder, sSource) OrElse Not IsInsideFolder(sTargetFolder, sTarget) Then
            Return
        End If
        ' The source is deleted only when CopyFile reports success.
        If CopyFile(sSource, sTarget) Then
            If bDeleteAfterCopy Then
                DeleteFile(sSource)
            End If
        End If

    End Sub
    Private Sub CopyListOfFiles(sSourceFolder As String, sFiles As List(Of String), sTargetFolder As String, bDeleteAfterCopy As String)
        Directory.CreateDirectory(sTargetFolder)
        ' The count is of list entries, before any ";" splitting.
        AddProgress(sFiles.Count & " JPGs to move")
        For Each sfile As String In sFiles
            'check fileaname for multi files
            If sfile.Contains(";") Then
                Dim sSubFiles() As String = sfile.Split(";")
                For Each sSFile As String In sSubFiles
                    sSFile = sSFile.Trim
                    CopyToFolder(sSourceFolder, sTargetFolder, sSFile, bDeleteAfterCopy)
                Next
            Else
                CopyToFolder(sSourceFolder, sTargetFolder, sfile, bDeleteAfterCopy)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns ZipFolder's result for the CSV, or "" when conversion fails.
    ''' </summary>
    Private Function ConvertToZippedCSV(sJFL As String, sExportFolder As String) As String
        Dim sCSV As String = sExportFolder & "\" & Path.GetFileNameWithoutExtension(sJFL) & ".CSV"
        'actual convert 
        Dim oConvert As New JFLtoASCII
        Dim sError As String = ""
        If oConvert.ConvertJFLtoCSV(sJFL, sCSV, False, False, False, sError) = False Then
            Return ""
        End If
        'zip export folder
        Return ZipFolder(sCSV, "*.*")
    End Function

    ''' <summary>
    ''' The projection comes from the company setting, or else OSGB when _bISUK is set and ITM when
    ''' it is not. It is stored in GPSPROJECTION before conversion. Zero or fewer features give "".
    ''' Otherwise the zipped shapefile path is returned.
    ''' </summary>
    Private Function ConvertToZippedSHP(sCompany As String, sJFL As String, sExportFolder As String) As String
        Dim sProj As String = GetConfigSettingMasterConsole(sCompany, "GPSPROJECTION")
        If sProj = "" Then
            If _bISUK Then
                sProj = "OSGB"
            Else
                sProj = "ITM"
            End If
        End If
        SetConfigSetting("GPSPROJECTION", sProj)
        Directory.CreateDirectory(sExportFolder)
        Dim sSHP As String = sExportFolder & "\" & Path.GetFileNameWithoutExtension(sJFL) & ".SHP"
        'actual convert 
        Dim oConvert As New JFLtoSHP
        Dim sError As String = ""
        Dim iFeats As Integer = oConvert.ConvertJFLtoSHP(sJFL, sExportFolder, True)
        If iFeats <= 0 Then
            Return ""
        End If
        'zip export folder
        Return ZipFolder(sSHP, "*.*")
    End Function
    Private Function ConvertToZippedMidMif(sJFL As String, sExportFolder As String) As String
        Dim sMID As String = sExportFolder & "\" & Path.GetFileNameWithoutExtension(sJFL) & ".MID"
        'actual convert 
        Dim oConvert As New JFLtoASCII
        Dim sError As String = ""
        If oConvert.ConvertJFLtoMIDMIF(sJFL, sExportFolder, sError) = False Then
            Return ""
        End If
        'zip export folder
        Return ZipFolder(sMID, "*.*")
    End Function

    ''' <summary>
    ''' The coordinate system depends on _bISUK, which ExportSingleFile sets per job. The KMZ path
    ''' is returned unzipped.
    ''' </summary>
    Private Function ConvertToKMZ(sJFL As String, sExportFolder As String) As String
        If _bISUK Then
            SetConfigSetting("GPSCOORDSYS", "Integrated UK OSTN02")
        Else
            SetConfigSetting("GPSCOORDSYS", "Integrated Ireland ITM")
        End If
        Dim sKMZ As String = sExportFolder & "\" & Path.GetFileNameWithoutExtension(sJFL) & ".KMZ"
        'actual convert 
        Dim oConvert As New JFLtoASCII
        Dim sError As String = ""
        If oConvert.ConvertJFLtoKML(sJFL, sKMZ, sError) = False Then
            Return ""
        End If
        Return sKMZ
    End Function

    Private Function ConvertToZippedDXF(sJFL As String, sExportFolder As String) As String
        Dim sDXF As String = sExportFolder & "\" & Path.GetFileNameWithoutExtension(sJFL) & ".DXF"
        'actual convert 
        Dim oConvert As New JFLtoASCII
        Dim sError As String = ""
        If oConvert.ConvertJFLtoDXF(sJFL, sDXF, sError) = False Then
            Return ""
        End If
        'zip export folder
        Return ZipFolder(sDXF, "*.*")
    End Function
    ''' <summary>
    ''' Deletes the file when it is under 1000 bytes or its first byte is not 0xFF, the first byte
    ''' of a JPEG start marker. A read error leaves the file in place.
    ''' </summary>
    Private Sub ValidateJPG(sLocalFile As String)
        Dim bBAD As Boolean = False
        If GetFileLength(sLocalFile) < 1000 Then
            bBAD = True
        Else
            Try
                Dim fs As New BinaryReader(File.Open(sLocalFile, FileMode.Open, FileAccess.Read))
                Dim Buffer As Byte = fs.ReadByte
                If Not Buffer = 255 Then
                    bBAD = True
                End If
                fs.Close()
            Catch ex As Exception
            End Try
        End If

        If bBAD Then
            DeleteFile(sLocalFile)
        End If
    End Sub
    ''' <summary>
    ''' Draws aqua lines through the image centre, e.g. x=500 and y=500 on a 1000x1000 image, and
    ''' saves over the same path as JPEG.
    ''' </summary>
    Private Sub MarkCentreWithPin(sJPG As String)
        Dim oImg As Image
        oImg = LoadImageFromFileNoLocking(sJPG)
        Dim oGraphic As Graphics = Graphics.FromImage(oImg)

        oGraphic.DrawLine(New Pen(Color.Aqua), Convert.ToInt32(oImg.Width / 2), 0, Convert.ToInt32(oImg.Width / 2), oImg.Height)
        oGraphic.DrawLine(New Pen(Color.Aqua), 0, Convert.ToInt32(oImg.Height / 2), oImg.Width, Convert.ToInt32(oImg.Height / 2))

        oGraphic.Dispose()
        oImg.Save(Path.GetFullPath(sJPG), System.Drawing.Imaging.ImageFormat.Jpeg)

    End Sub
    ''' <summary>
    ''' Fetches a 1000x1000 WMS map around a point into sJPG, unless the file already exists. The UK
    ''' uses EPSG:27700, with a second layer above scale 5. Otherwise EPSG:2157 is used. The centre
    ''' mark is drawn even when an existing file was reused.
    ''' </summary>
    Private Sub eRequestMap(sGEOM As String, iScale As Integer, sJPG As String)
        Dim sURL As String = ""
        Dim sServer As String = GetConfigSetting("WMSSERVER")
        If sServer = "" Then sServer = "http://203.0.113.10:8080"
        If _bISUK Then
            sURL = sServer & "/geoserver/ows/wms?&version=1.1.0&request=GetMap&layers=mmtopo_bd&styles="
            If iScale > 5 Then
                sURL = sServer & "/geoserver/ows/wms?&version=1.1.0&request=GetMap&layers=opendata&styles="
            End If
            sURL = sURL & "&srs=EPSG:27700"
        Else
            Dim sEPSG As String = "2157"
            sURL = sServer & "/geoserver/ows/wms?&version=1.1.0&request=GetMap&layers=osm_ie&styles="
            sURL = sURL & "&srs=EPSG:" & sEPSG
        End If
        sURL = sURL & "&bbox="
        Dim oPT As New pelritoMaths.dPT3d(sGEOM)
        Dim dOffset As Double = 20
        ' The half-width doubles iScale+1 times from 20: scale 0 gives 40 and scale 2 gives 160.
        ' Point (1000,2000) at scale 0 gives the bbox 960,1960,1040,2040.
        For i As Integer = 0 To iScale
            dOffset *= 2
        Next
        Dim sBox As String = oPT.X - dOffset & "," & oPT.Y - dOffset & "," & oPT.X + dOffset & "," & oPT.Y + dOffset
        Dim sREQ As String = sURL & sBox & "&width=1000&height=1000&format=image%2Fjpeg"
        Try
            Dim oWeb As New Net.WebClient()
            AddProgress(sREQ)
            If Not File.Exists(sJPG) Then
                Console.WriteLine("req " & sJPG)
                oWeb.DownloadFile(sREQ, sJPG)
                ValidateJPG(sJPG)
            End If

        Catch ex As Exception
            ValidateJPG(sJPG)
        End Try
        If Not File.Exists(sJPG) Then Return
        'mark a pin on centre
        MarkCentreWithPin(sJPG)

    End Sub
    Private Function ConvertToDOCX(sJFL As String, sExportFolder As String, sImageLibrary As String) As String
        SetConfigSetting("DESKTOPIMAGEFOLDER", sImageLibrary)
        Dim sDOCX As String = sExportFolder & "\" & Path.GetFileNameWithoutExtension(sJFL) & ".docx"
        Dim sZIPF As String = sExportFolder & "\" & Path.GetFileNameWithoutExtension(sJFL) & "_Files\" & Path.GetFileNameWithoutExtension(sJFL) & ".zip"

        Dim oCon As New pelrito.clsJFLtoIceDOCX
        ' The converter raises eRequestMap when it needs a map image, so maps are fetched during
        ' conversion.
        AddHandler oCon.eRequestMap, AddressOf eRequestMap
        Dim sError As String = oCon.ConvertJFLtoDOCX(sJFL, sDOCX)
        'zip export folder
        sZIPF = ZipFolder(sZIPF, "*.*")
        Return sZIPF
    End Function
    Private Function ConvertToXLSX(sJFL As String, sExportFolder As String, sImageLibrary As String) As String
        SetConfigSetting("DESKTOPIMAGEFOLDER", sImageLibrary)
        ' The helper receives a copy of the JFL placed in the export folder. The returned XLSX
        ' path is the expected output and is not checked.
        Dim sCopyJFL As String = sExportFolder & "\" & Path.GetFileName(sJFL)

        Dim sXLS As String = sExportFolder & "\" & Path.GetFileNameWithoutExtension(sJFL) & ".XLSX"

        Dim sCON As String = getAppPath() & "\synoTec.exe"

        CopyFile(sJFL, sCopyJFL)
        StartNewApp(sCON, sCopyJFL, True, True, False)
        Return sXLS
    End Function

    ''' <summary>
    ''' Launches the HighStone importer with the quoted JFL path and returns "" in every case, so
    ''' ExportSingleFile never emails for this style. Files of 32 bytes or less are skipped. When
    ''' running from a Debug folder, a fixed development folder is used instead.
    ''' </summary>
    Private Function ConvertToHighStone(sJFL As String, sExportFolder As String, sImageLibrary As String) As String
        'just pass straight off to highstone 
        Dim sAPP As String = getAppPath()
        Dim sHighStone As String
        If GetFileLength(sJFL) <= 32 Then
            Return ""
        End If
        If sAPP.Contains("\Debug") Then
            sAPP = "D:\GitProjects\HighStone\HighStone\bin\Debug"
        End If
        sHighStone = sAPP & "\pelritoHighStone.exe"
        AddProgress("Spawning Import Now:" & sJFL)
        StartNewApp(sHighStone, """" & sJFL & """", True, True, False)
        Return ""
    End Function
    Private Sub CheckForHighStoneAssignments(sDBsettingFile As String)
        AddProgress("Spawning Highstone:")
        Dim sAPP As String = getAppPath()
        If sAPP.Contains("\Debug") Then
            sAPP = "D:\GitProjects\HighStone\HighStone\bin\Debug"
        End If
        Dim sHighStone As String = sAPP & "\pelritoHighStone.exe"
        pelritoUtils.StartNewApp(sHighStone, sDBsettingFile.ToUpper(), True, True, False)
    End Sub

    ''' <summary>
    ''' Queues an email as "&lt;ticks&gt;.email" in TransferQueue\emails, holding four lines:
    ''' recipient, title, body and attachment path.
    ''' </summary>
    Private Sub CreateEmailMessage(sLocalROOT As String, sTo As String, sTitle As String, sBody As String, sAttachment As String)
        Dim sUnqiue As String = DateTime.Now.Ticks.ToString
        Dim sEmailFolder As String = sLocalROOT & "\TransferQueue\emails"
        Directory.CreateDirectory(sEmailFolder)
        sEmailFolder = sEmailFolder & "\" & sUnqiue & ".email"
        WriteCompleteFile(sEmailFolder, sTo & Environment.NewLine & sTitle & Environment.NewLine & sBody & Environment.NewLine & sAttachment & Environment.NewLine)
    End Sub

    ''' <summary>
    ''' Writes a JSON email task named by tick count. The body is flagged HTML when it starts with
    ''' "&lt;", its double quotes are escaped and CRLFs become \n. Recipients switch from ";" to
    ''' ",". An existing attachment is copied as "&lt;ticks&gt;&lt;ext&gt;" into the Attachments
    ''' folder. Paths already containing "attachments" are not copied and leave the attachment field
    ''' empty.
    ''' </summary>
    Private Sub CreateEmailTask(sTo As String, sTitle As String, sBody As String, sAttachment As String)
        Dim sTemplate As String = "{""EmailId"":""<ID>"",""IsBodyHtml"":<ISHTML>,""Sender"":""noreply@mailer.example"",""Recipients"":""<RECIP>"",""Subject"":""<SUBJECT>"",""Body"":""<BODY>"",""AttachmentsFolder"":null,""Attachments"" : ""<FILE>""}"
        Dim sID As String = DateTime.Now.Ticks.ToString
        Dim sQueue As String = "C:\daldarix\Digitiser\EmailQueue"
        Dim sAttachFN As String = ""
        Directory.CreateDirectory(sQueue)
        sQueue = sQueue & "\" & sID & ".email"
        Dim sISHTML As String = "false"
        If sBody.StartsWith("<") Then
            sISHTML = "true"
        End If
        sBody = sBody.Replace("""", "\""")
        sBody = sBody.Replace(vbCrLf, "\n")

        'build attachment folder & filename
        If File.Exists(sAttachment) And Not sAttachment.ToLower.Contains("attachments") Then
            Dim sattTARG As String = _sDigitiserFolder & "\EmailQueue\Attachments\" & sID & Path.GetExtension(sAttachment)
            CopyFile(sAttachment, sattTARG)
            sAttachFN = Path.GetFileName(sattTARG)

        End If

        sTemplate = sTemplate.Replace("<ID>", sID)
        sTemplate = sTemplate.Replace("<ISHTML>", sISHTML)
        sTemplate = sTemplate.Replace("<RECIP>", sTo.Replace(";", ","))
        sTemplate = sTemplate.Replace("<SUBJECT>", sTitle)
        sTemplate = sTemplate.Replace("<BODY>", sBody)
        sTemplate = sTemplate.Replace("<FILE>", sAttachFN)
        WriteCompleteFile(sQueue, sTemplate)

    End Sub


    ''' <summary>
    ''' Sends the email through a GET request with escaped query values. The response is discarded
    ''' and exceptions reach the caller.
    ''' </summary>
    Private Sub SendEmailViaPortal(sTo As String, sTitle As String, sBody As String)
        Dim sGUID As String = DateTime.Now.Ticks.ToString
        Dim sEmailRequest As String = _sPortalURL & "/Tracker/kmobileEmail?msgId=" & sGUID & "&sRecipient=" & Uri.EscapeDataString(sTo) & "&sTitle=" & Uri.EscapeDataString(sTitle) & "&sBody=" & Uri.EscapeDataString(sBody)
        Dim oWeb As New Net.WebClient()
        oWeb.DownloadString(sEmailRequest)
    End Sub
    ''' <summary>
    ''' Exports one JFL using its header line's JobExportFormat, User, emailto and company. Folders
    ''' are resolved under "&lt;root&gt;\&lt;company&gt; DaldaRix". A company name that would leave
    ''' the root stops the export. Photos are copied, not moved, into a per-job export folder. The
    ''' style is matched by substring in fixed order, so the first matching keyword wins.
    ''' </summary>
    Private Sub ExportSingleFile(sJFL As String, sExportFolder As String, sLocalROOT As String)
        Dim sHead As String = GetSpecifedJobHeader(sJFL)
        Dim sStyle As String = ExtractJSONfield("JobExportFormat", sHead)
        Dim sUser As String = ExtractJSONfield("User", sHead)
        Dim sEmail As String = ExtractJSONfield("emailto", sHead)
        Dim sCompany As String = ExtractJSONfield("company", sHead)
        Dim sTransfer As String = ""
        'file specific settings
        Dim sImageLibrary As String = sLocalROOT & "\" & sCompany & " DaldaRix\DesktopData\ImageLibrary"

        Dim sResponses As String = sLocalROOT & "\" & sCompany & " DaldaRix\Forms"
        If Not IsInsideFolder(sLocalROOT, sImageLibrary) OrElse Not IsInsideFolder(sLocalROOT, sResponses) Then
            Return
        End If
        ' Defaults to UK and switches off when the company name, or its GPSCOORDSYS setting,
        ' contains "Ireland". Later conversions in this call read this value.
        _bISUK = True
        If sCompany.Contains("Ireland") Then
            _bISUK = False
        End If
        If GetConfigSettingMasterConsole(sCompany, "GPSCOORDSYS").Contains("Ireland") Then
            _bISUK = False
        End If

        SetConfigSetting("DESKTOPFORMSFOLDER", sResponses)
        sExportFolder = sExportFolder & "\" & Path.GetFileNameWithoutExtension(sJFL)

        Directory.CreateDirectory(sExportFolder)
        'here are all the photos !!!
        Dim sMEDIA As List(Of String) = ExtractAllPhotoNamesFromJFL(sJFL)
        CopyListOfFiles(sImageLibrary, sMEDIA, sExportFolder, False)

        AddProgress("Converting to " & sStyle)
        If sStyle.Contains("CSV") Then
            'simple plain csv made from JFL
            sTransfer = ConvertToZippedCSV(sJFL, sExportFolder)
        ElseIf sStyle.Contains("Excel") Then
            sTransfer = ConvertToXLSX(sJFL, sExportFolder, sImageLibrary)
        ElseIf sStyle.Contains("Word") Then
            sTransfer = ConvertToDOCX(sJFL, sExportFolder, sImageLibrary)
        ElseIf sStyle.Contains("Shapefile") Then
            sTransfer = ConvertToZippedSHP(sCompany, sJFL, sExportFolder)
        ElseIf sStyle.Contains("MidMif") Then
            sTransfer = ConvertToZippedMidMif(sJFL, sExportFolder)
        ElseIf sStyle.Contains("KMZ") Then
            sTransfer = ConvertToKMZ(sJFL, sExportFolder)
        ElseIf sStyle.Contains("DXF") Then
            sTransfer = ConvertToZippedDXF(sJFL, sExportFolder)
        ElseIf sStyle.Contains("HighStone") Then
            sTransfer = ConvertToHighStone(sJFL, sExportFolder, sImageLibrary)
        End If

        'Email restul to user
        If Not sTransfer = "" And Not sEmail = "" Then
            Dim sMsg As String = "User '" & sUser & "' has completed job '" & Path.GetFileNameWithoutExtension(sJFL) & "'"
            CreateEmailMessage(sLocalROOT, sEmail, "K-Portal Job Conversion", sMsg, sTransfer)
        End If

    End Sub
    ''' <summary>
    ''' Moves a JFL into "&lt;company&gt; DaldaRix\DesktopData\inbox\&lt;user&gt;" and its images
    ''' into ImageLibrary, and exports it when sExport is set. The original is deleted unless the
    ''' app runs from a Debug folder. Returns False only when the path checks fail, and True even if
    ''' the copy failed.
    ''' </summary>
    Private Function CopyToCorrectCompany(sJFL As String, sCompany As String, sUser As String, sExport As String, sLocalRoot As String)
        Dim sImportedJFL As String
        Dim sDataFolder As String = sLocalRoot & "\" & sCompany & " DaldaRix\DesktopData"
        Dim sExportFolder As String = sDataFolder & "\Export"
        Dim sImportFolder As String = sDataFolder & "\inbox\" & sUser
        If Not IsInsideFolder(sLocalRoot, sDataFolder) OrElse Not IsInsideFolder(sDataFolder & "\inbox", sImportFolder) Then
            Return False
        End If
        Directory.CreateDirectory(sImportFolder)
        Directory.CreateDirectory(sExportFolder)

        sImportedJFL = sImportFolder & "\" & Path.GetFileName(sJFL)
        AddProgress(Path.GetFileNameWithoutExtension(sJFL) & " move to Company " & sCompany & " User " & sUser)
        'move any images as well
        Dim sMEDIA As List(Of String) = ExtractAllPhotoNamesFromJFL(sJFL)

        If CopyFile(sJFL, sImportedJFL) Then

            If Not getAppPath.Contains("Debug") Then DeleteFile(sJFL)
            ' Images are taken from the JFL's own folder and deleted there after each successful
            ' copy.
            CopyListOfFiles(Path.GetDirectoryName(sJFL), sMEDIA, sDataFolder & "\ImageLibrary", True)
            'may now be exporting as well - create a copy of this file and put it in export for this company!
            If Not sExport = "" Then
                ExportSingleFile(sImportedJFL, sExportFolder, sLocalRoot)
            End If

        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns the first line of the JFL, "" when the file is missing, or Nothing for an empty
    ''' file, because ReadLine returns Nothing at end of stream.
    ''' </summary>
    Public Shared Function GetSpecifedJobHeader(sJFL As String) As String
        If Not File.Exists(sJFL) Then
            Return ""
        End If
        Dim oSR As New StreamReader(sJFL)
        Dim sLine As String = oSR.ReadLine
        oSR.Close()
        Return sLine
    End Function
    ''' <summary>
    ''' Orders files by the last "_EDITTED:" time in their same-named .JFL, which must exist. It
    ''' reads 19 characters starting one character past the key, matching a "yyyy-MM-dd HH:mm:ss"
    ''' length. Files without the key are left out. sSORT is fixed to "incr", so the order is always
    ''' ascending.
    ''' </summary>
    Private Function GetOrderedList(sFolder As String, sWild As String) As List(Of String)
        Dim sFN As New List(Of String)
        Dim sALLfiles() As String = Directory.GetFiles(sFolder, sWild)
        Dim lstFileAndDatePairs As New List(Of KeyValuePair(Of String, DateTime))
        For Each sfile As String In sALLfiles
            Dim skey As String = Path.ChangeExtension(sfile, ".JFL")
            Dim sJFL As String = File.ReadAllText(skey)
            Dim iEditted As Integer = sJFL.LastIndexOf("_EDITTED:")
            If iEditted > -1 Then
                Dim sTime As String = sJFL.Substring(iEditted + 10, 19)
                Dim dTime As DateTime = ToDate(sTime)
                Dim bSort As Boolean = True
                lstFileAndDatePairs.Add(New KeyValuePair(Of String, DateTime)(sfile, dTime))
            End If
        Next
        Dim sSORT As String = "incr"
        If sSORT.ToLower.Contains("desc") Then
            lstFileAndDatePairs = lstFileAndDatePairs.OrderByDescending(Function(o) o.Value).ToList()
        Else
            lstFileAndDatePairs = lstFileAndDatePairs.OrderBy(Function(o) o.Value).ToList()
        End If
        For Each lstFileAndDatePair As KeyValuePair(Of String, DateTime) In lstFileAndDatePairs
            sFN.Add(lstFileAndDatePair.Key)
        Next
        Return sFN

    End Function


End Class
