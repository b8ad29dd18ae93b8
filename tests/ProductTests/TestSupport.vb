Imports System.Diagnostics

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

End Module
