Imports System.Diagnostics
Imports System.Drawing
Imports System.Net
Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' What the job tests share: the repository's root, a fresh folder for each test, and a run of a built
''' program under Mono with its command line, the way its user starts it.
''' </summary>
Public Module TestSupport

    Public ReadOnly Property RepoRoot As String
        Get
            Dim d As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
            While d IsNot Nothing AndAlso Not File.Exists(Path.Combine(d.FullName, "selnoNia.sln"))
                d = d.Parent
            End While
            Return d.FullName
        End Get
    End Property

    ''' <summary>The built program of a part, e.g. ProgramPath("007_synoTec", "synoTec").</summary>
    Public Function ProgramPath(sPart As String, sName As String) As String
        Return Path.Combine(RepoRoot, sPart, "src", "bin", "Debug", sName & ".exe")
    End Function

    Public Function NewFolder(sName As String) As String
        Dim s As String = Path.Combine(Path.GetTempPath(), "pt_" & sName & "_" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(s)
        Return s
    End Function

    ''' <summary>A field of a JFL record.</summary>
    Public Function F(sField As String, sRec As String) As String
        Return pelritoUtils.ExtractJSONfield(sField, sRec)
    End Function

    ''' <summary>A HOME of the test's own whose Daldarix\settings.txt holds the desktop settings given.</summary>
    Public Function NewHome(sName As String, ParamArray sSettings() As String) As String
        Dim sHome As String = NewFolder(sName & "_home")
        Directory.CreateDirectory(Path.Combine(sHome, "Daldarix"))
        File.WriteAllLines(Path.Combine(sHome, "Daldarix", "settings.txt"), sSettings)
        Return sHome
    End Function

    ''' <summary>The built console run with one action line "K-Account | Verb | field | ...", as its user starts it.</summary>
    Public Sub RunConsole(sHome As String, sLine As String)
        Assert.Equal(0, RunProgram(ProgramPath("008_selnoNia", "selnoNia"), sLine, sHome))
    End Sub

    Public Function Unique(sPrefix As String) As String
        Return sPrefix & Guid.NewGuid().ToString("N").Substring(0, 8).ToUpper
    End Function

    ''' <summary>The files of a ZIP, in order.</summary>
    Public Function ZipEntries(sZip As String) As List(Of String)
        Using z As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(sZip)
            Return z.Entries.Where(Function(e) Not e.IsDirectory).Select(Function(e) e.FileName).OrderBy(Function(s) s, StringComparer.Ordinal).ToList
        End Using
    End Function

    ''' <summary>
    ''' Runs a built program under Mono with one command-line argument; HOME is the given folder, so the
    ''' user's documents folder (and the Daldarix folder below it) belong to the test. Returns the exit code.
    ''' </summary>
    Public Function RunProgram(sExe As String, sArgument As String, sHome As String, Optional iTimeoutSecs As Integer = 120) As Integer
        Dim psi As New ProcessStartInfo("mono", """" & sExe & """" & If(sArgument = "", "", " """ & sArgument & """"))
        psi.UseShellExecute = False
        psi.WorkingDirectory = Path.GetDirectoryName(sExe)
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("HOME") = sHome
        If String.IsNullOrEmpty(psi.EnvironmentVariables("DISPLAY")) Then psi.EnvironmentVariables("DISPLAY") = ":99"
        Using p As Process = Process.Start(psi)
            If Not p.WaitForExit(iTimeoutSecs * 1000) Then
                p.Kill()
                Throw New TimeoutException(sExe & " " & sArgument & " did not finish in " & iTimeoutSecs & " s")
            End If
            Return p.ExitCode
        End Using
    End Function

    ''' <summary>
    ''' Clicks a link of a tool form (frmExtras) the way its user does, answering the dialogs it opens in turn: each
    ''' InputBox takes the next answer (Nothing, or none left, cancels it); each message box with a choice clicks the
    ''' button the next answer names ("Yes", "No", "Cancel"); message boxes with OK alone are closed. Returns the
    ''' texts of the message boxes shown.
    ''' </summary>
    Public Function ClickLink(f As Form, sLink As String, ParamArray sAnswers() As String) As List(Of String)
        Dim lstMessages As New List(Of String)
        Dim qAnswers As New Queue(Of String)(sAnswers)
        Dim lstDone As New HashSet(Of Form)
        Dim iFlags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        Using t As New Timer With {.Interval = 20}
            AddHandler t.Tick, Sub()
                                   For Each dlg As Form In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal AndAlso Not lstDone.Contains(x)).ToList
                                       Dim fText As FieldInfo = dlg.GetType.GetField("msgbox_text", iFlags)
                                       Dim sAnswer As String = Nothing
                                       If fText IsNot Nothing Then
                                           lstMessages.Add(CStr(fText.GetValue(dlg)))
                                           If CType(dlg.GetType.GetField("msgbox_buttons", iFlags).GetValue(dlg), MessageBoxButtons) = MessageBoxButtons.OK Then
                                               dlg.DialogResult = DialogResult.OK
                                           Else
                                               If qAnswers.Count > 0 Then sAnswer = qAnswers.Dequeue
                                               dlg.DialogResult = If(sAnswer Is Nothing, DialogResult.Cancel, CType([Enum].Parse(GetType(DialogResult), sAnswer), DialogResult))
                                           End If
                                       ElseIf dlg.Controls.OfType(Of TextBox).Count = 1 Then
                                           If qAnswers.Count > 0 Then sAnswer = qAnswers.Dequeue
                                           If sAnswer IsNot Nothing Then dlg.Controls.OfType(Of TextBox).Single.Text = sAnswer
                                           dlg.DialogResult = If(sAnswer Is Nothing, DialogResult.Cancel, DialogResult.OK)
                                       Else
                                           Continue For
                                       End If
                                       lstDone.Add(dlg)
                                   Next
                               End Sub
            t.Start()
            Dim lnk As LinkLabel = CType(f.Controls.Find(sLink, True).Single, LinkLabel)
            GetType(LinkLabel).GetMethod("OnLinkClicked", iFlags).Invoke(lnk, {New LinkLabelLinkClickedEventArgs(Nothing)})
        End Using
        Return lstMessages
    End Function

    ''' <summary>The tool form opened as the console's Extras link opens it, then ClickLink on one of its links.</summary>
    Public Function ClickExtras(sLink As String, ParamArray sAnswers() As String) As List(Of String)
        Using f As New selnoNia.frmExtras
            f.Show()
            Return ClickLink(f, sLink, sAnswers)
        End Using
    End Function

    ''' <summary>A stand-in web server on 127.0.0.1: /photos/... gives a JPEG photo, any other path (the
    ''' GeoServer WMS) a PNG map. The requests are recorded.</summary>
    Public Class LocalServer
        Implements IDisposable
        Public ReadOnly Url As String
        Public ReadOnly Requests As New List(Of String)
        Private ReadOnly _listener As New HttpListener()

        Public Sub New()
            Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Url = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
            _listener.Prefixes.Add(Url & "/")
            _listener.Start()
            _listener.BeginGetContext(AddressOf Serve, Nothing)
        End Sub

        Private Sub Serve(ar As IAsyncResult)
            Dim ctx As HttpListenerContext
            Try
                ctx = _listener.EndGetContext(ar)
            Catch ex As Exception
                Return
            End Try
            _listener.BeginGetContext(AddressOf Serve, Nothing)
            SyncLock Requests
                Requests.Add(ctx.Request.RawUrl)
            End SyncLock
            Dim rnd As New Random(1)
            Using bmp As New Bitmap(320, 240), ms As New MemoryStream()
                For x As Integer = 0 To 319 Step 2
                    For y As Integer = 0 To 239 Step 2
                        bmp.SetPixel(x, y, Color.FromArgb(rnd.Next(256), rnd.Next(256), rnd.Next(256)))
                    Next
                Next
                bmp.Save(ms, If(ctx.Request.RawUrl.StartsWith("/photos/"), Imaging.ImageFormat.Jpeg, Imaging.ImageFormat.Png))
                ctx.Response.OutputStream.Write(ms.ToArray(), 0, CInt(ms.Length))
            End Using
            ctx.Response.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _listener.Close()
        End Sub
    End Class

End Module
