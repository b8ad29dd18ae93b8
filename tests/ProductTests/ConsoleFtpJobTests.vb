Imports Rebex.Daldarix

''' <summary>
''' 008's FTP jobs, each run by the built console from an action line against the FTP server .ci/servers.sh starts
''' (127.0.0.1:2121, account K-TEST / pass), named in the desktop settings of the test's HOME. Remote names are the
''' test's own.
''' </summary>
Public Class ConsoleFtpJobTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets a fresh HOME, root, prefix and
    ''' connection.
    ''' </summary>
    Private ReadOnly _sHome As String = NewHome("ftp", "FTPSERVER=127.0.0.1", "FTPPORT=2121", "FTPPASSWORD=pass")
    Private ReadOnly _sRoot As String = NewFolder("ftp_root")
    ''' <summary>
    ''' An eight-character random upper-case prefix keeps remote folders and file names apart from
    ''' other tests and earlier runs on the shared server.
    ''' </summary>
    Private ReadOnly _sU As String = "U" & Guid.NewGuid().ToString("N").Substring(0, 8).ToUpper
    Private ReadOnly _oFTP As New pelritoIFTP

    Public Sub New()
        ' The connection is opened once per test; Dispose closes it again through connect(False).
        _oFTP.Configure("127.0.0.1", "K-TEST", "pass", 2121)
        Assert.True(_oFTP.connect(True))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _oFTP.connect(False)
    End Sub

    ''' <summary>Writes a local file of the test and sends a copy to the server.</summary>
    Private Sub Send(sRemote As String, sText As String)
        ' The local copy is named "send_" plus the remote file name, inside the test's root.
        Dim sLocal As String = Path.Combine(_sRoot, "send_" & Path.GetFileName(sRemote))
        File.WriteAllText(sLocal, sText)
        Assert.True(_oFTP.SendToFTP(sLocal, sRemote, True))
    End Sub

    Private Function Remote(sFolder As String) As IEnumerable(Of String)
        ' File names only, sorted ordinally, so they can be compared with fixed arrays.
        Return _oFTP.GetFileList(sFolder).Select(AddressOf Path.GetFileName).OrderBy(Function(s) s, StringComparer.Ordinal)
    End Function

    Private Shared Function Names(sFolder As String) As IEnumerable(Of String)
        Return Directory.GetFiles(sFolder).Select(AddressOf Path.GetFileName).OrderBy(Function(s) s, StringComparer.Ordinal)
    End Function

    <Fact>
    Public Sub Downloads_PhotosWithAZipOfJPGs_PostProSends()
        Send("/" & _sU & "/a.JPG", "jpg a")
        Send("/" & _sU & "/b.JPG", "jpg b")
        ' The TXT is not a picture and is expected to stay on the server.
        Send("/" & _sU & "/notes.TXT", "not a picture")
        Dim sZip As String = Path.Combine(_sRoot, "send_photos.ZIP")
        ' Only the JPG entries are expected to be unpacked; readme.txt must not appear locally.
        Using z As New Ionic.Zip.ZipFile
            z.AddEntry("p1.JPG", "jpg p1")
            z.AddEntry("p2.JPG", "jpg p2")
            z.AddEntry("readme.txt", "text")
            z.Save(sZip)
        End Using
        ' The ZIP is already on disk, so it goes straight to SendToFTP rather than through Send.
        Assert.True(_oFTP.SendToFTP(sZip, "/" & _sU & "/photos.ZIP", False))
        ' PostPro files are named by the prefix under /MobilePPSends: survey settings as .SSF, a
        ' job as .PPJFL.
        Send("/MobilePPSends/" & _sU & ".SSF", "ssf")
        Send("/MobilePPSends/" & _sU & ".PPJFL", "{NAME:""PP""},")
        Dim sPhotos As String = Path.Combine(_sRoot, "photos"), sData As String = Path.Combine(_sRoot, "DesktopData")
        Directory.CreateDirectory(sPhotos)
        Directory.CreateDirectory(Path.Combine(sData, "PostProLibrary"))
        ' The local targets are created before the run: the photos folder, and PostProLibrary and
        ' inbox under DesktopData.
        Directory.CreateDirectory(Path.Combine(sData, "inbox"))

        ' Both jobs run from task files. DownloadImages takes the local folder and then the remote
        ' one after an empty field; DownloadPostPro takes the DesktopData folder.
        ConsoleFileJobTests.RunTasks(_sHome, "K-TEST | DownloadImages | | " & sPhotos & " | /" & _sU, "K-TEST | DownloadPostPro | | " & sData)

        ' pictures and picture packages come down and leave the server; a package's JPGs are unpacked beside it
        Assert.Equal({"a.JPG", "b.JPG", "p1.JPG", "p2.JPG", "photos.ZIP"}, Names(sPhotos))
        ' An unpacked JPG keeps the content it had inside the package.
        Assert.Equal("jpg p2", File.ReadAllText(Path.Combine(sPhotos, "p2.JPG")))
        ' Only the non-picture is left on the server.
        Assert.Equal({"notes.TXT"}, Remote("/" & _sU))
        ' survey settings go to the library, post-processing jobs to the inbox as JFL
        Assert.Equal("ssf", File.ReadAllText(Path.Combine(sData, "PostProLibrary", _sU & ".SSF")))
        ' The .PPJFL arrives renamed to .JFL, with its content unchanged.
        Assert.Equal("{NAME:""PP""},", File.ReadAllText(Path.Combine(sData, "inbox", _sU & ".JFL")))
        Assert.DoesNotContain(_sU & ".PPJFL", Remote("/MobilePPSends"))
    End Sub

    <Fact>
    Public Sub UploadOutbox_SentWithHTTPCopies_KeptAsFailedWhenTheServerDoesNotAnswer()
        Dim sOutbox As String = Path.Combine(_sRoot, "TransferQueue", "outbox")
        ' The field name "Pipe Size" contains a space.
        Dim sJob As String = "{_FOID:""P1"",_CLASS:""Pipe"",Pipe Size:""150"",Depth:""2""},"
        Directory.CreateDirectory(Path.Combine(sOutbox, _sU))
        File.WriteAllText(Path.Combine(sOutbox, _sU, "job.JFL"), sJob)
        File.WriteAllText(Path.Combine(sOutbox, _sU, "plan.PDF"), "pdf")
        ' A file lying directly in the outbox rather than in a user folder must be left where it
        ' is.
        File.WriteAllText(Path.Combine(sOutbox, "loose.TXT"), "not in a user's folder")

        RunConsole(_sHome, "K-TEST | UploadOutbox | " & sOutbox)

        ' A user folder's files go to the remote folder of the same name.
        Assert.Equal({"job.JFL", "plan.PDF"}, Remote("/" & _sU))
        Assert.Empty(Names(Path.Combine(sOutbox, _sU)))
        Assert.True(File.Exists(Path.Combine(sOutbox, "loose.TXT")))
        ' The sent copy lands in TransferQueue\sent\<user>, beside the outbox, with the job
        ' unchanged.
        Assert.Equal(sJob, File.ReadAllText(Path.Combine(_sRoot, "TransferQueue", "sent", _sU, "job.JFL")))
        ' the HTTP copy of a job quotes field names the mobile would misread
        Assert.Equal("{_FOID:""P1"",_CLASS:""Pipe"",""Pipe Size"":""150"",Depth:""2""},", File.ReadAllText(Path.Combine(_sRoot, "TransferQueue", "HTTPoutbox", _sU, "job.JFL")).Trim)
        ' A non-JFL file is copied to the HTTP outbox as it is.
        Assert.Equal("pdf", File.ReadAllText(Path.Combine(_sRoot, "TransferQueue", "HTTPoutbox", _sU, "plan.PDF")))

        ' no FTP server on the port: the files go to HTTP and failed, not sent
        Dim sRoot2 As String = NewFolder("ftp_down")
        Directory.CreateDirectory(Path.Combine(sRoot2, "outbox", "ann"))
        File.WriteAllText(Path.Combine(sRoot2, "outbox", "ann", "job.JFL"), sJob)
        ' This run has its own HOME and root, and its outbox sits directly in the root, so failed
        ' and HTTPoutbox appear beside it.
        RunConsole(NewHome("ftpdown", "FTPSERVER=127.0.0.1", "FTPPORT=1", "FTPPASSWORD=pass"), "K-TEST | UploadOutbox | " & Path.Combine(sRoot2, "outbox"))
        ' Exactly these three folders exist: no sent folder is made when the upload fails.
        Assert.Equal({"HTTPoutbox", "failed", "outbox"}, Directory.GetDirectories(sRoot2).Select(AddressOf Path.GetFileName).OrderBy(Function(s) s, StringComparer.Ordinal))
        Assert.Equal(sJob, File.ReadAllText(Path.Combine(sRoot2, "failed", "ann", "job.JFL")))
        Assert.True(File.Exists(Path.Combine(sRoot2, "HTTPoutbox", "ann", "job.JFL")))
        ' Even after a failure, the user's outbox folder is emptied.
        Assert.Empty(Names(Path.Combine(sRoot2, "outbox", "ann")))
    End Sub

    <Fact>
    Public Sub UploadFormsIfNeeded_SentOnce_AgainWhenAFormChanges()
        Dim sForms As String = Path.Combine(_sRoot, "Forms")
        Directory.CreateDirectory(sForms)
        ' The forms are named with the prefix so that this test's files can be told apart in the
        ' shared /Forms folder.
        File.WriteAllText(Path.Combine(sForms, _sU & "a.JSN"), "{FeatureType:""Point""},")
        File.WriteAllText(Path.Combine(sForms, _sU & "b.JSN"), "{FeatureType:""Linear""},")
        Dim sLine As String = "K-TEST | UploadFormsIfNeeded | " & sForms

        RunConsole(_sHome, sLine)
        Assert.Contains(_sU & "a.JSN", Remote("/Forms"))
        ' The audit text is kept to compare with after a form changes.
        Dim sAudit As String = File.ReadAllText(Path.Combine(sForms, "Audit.TXT"))

        ' unchanged forms are not sent again
        _oFTP.GetFileList("/Forms").Where(Function(s) s.Contains(_sU)).ToList.ForEach(Sub(s) Assert.True(_oFTP.RetrieveFromFTP(s, Path.Combine(_sRoot, "got.JSN"), True)))
        RunConsole(_sHome, sLine)
        ' With no form changed, a.JSN is not sent again.
        Assert.DoesNotContain(_sU & "a.JSN", Remote("/Forms"))

        ' One appended character changes b.JSN, and both forms are then expected back on the
        ' server.
        File.AppendAllText(Path.Combine(sForms, _sU & "b.JSN"), "[")
        RunConsole(_sHome, sLine)
        Assert.Contains(_sU & "a.JSN", Remote("/Forms"))
        Assert.Contains(_sU & "b.JSN", Remote("/Forms"))
        ' Audit.TXT must be rewritten after the change.
        Assert.NotEqual(sAudit, File.ReadAllText(Path.Combine(sForms, "Audit.TXT")))
    End Sub

End Class
