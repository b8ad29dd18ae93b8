' pelritoUtils: the shared helper module of the product (global namespace, so that every part reaches it as
' pelritoUtils.X or bare X, and the own GetSetting wins over Microsoft.VisualBasic.Interaction.GetSetting).
Imports System.IO
Imports System.Text

Namespace Global

    Public Module pelritoUtils

        ' ---------------------------------------------------------------- JSON (JFL lines)

        Public Function ExtractJSONfield(sField As String, sLine As String) As String
            Return ""
        End Function

        Public Function ExtractJSONFieldNames(sLine As String) As List(Of String)
            Return New List(Of String)
        End Function

        Public Function mkJSONpair(sKey As String, sValue As Object) As String
            Return sKey & ":""" & CStr(sValue) & """"
        End Function

        Public Function ReplaceJSONfield(sField As String, sValue As Object, sLine As String) As String
            Return sLine
        End Function

        Public Function UpdateJSONField(sField As String, sValue As Object, sLine As Object) As String
            Return sLine
        End Function

        Public Function RemoveJSONfield(sField As String, sLine As Object) As String
            Return sLine
        End Function

        Public Function mkForceDaldarixJSON(sLine As String) As String
            Return sLine
        End Function

        Public Function GetJobHeaderLine(sJFL As String) As String
            Return ""
        End Function

        Public Function mkExtendedJobHeader(sJobName As String, s2 As String, sUser As String, s4 As String, s5 As String, s6 As String, s7 As String) As String
            Return ""
        End Function

        ' ---------------------------------------------------------------- CSV

        Public Function getCSVField(iIndex As Integer, sLine As String, sDelim As String) As String
            If sLine Is Nothing Then Return ""
            Dim parts() As String = sLine.Split(New String() {sDelim}, StringSplitOptions.None)
            If iIndex < 0 OrElse iIndex >= parts.Length Then Return ""
            Return parts(iIndex)
        End Function

        Public Function getCSVFieldI(iIndex As Integer, sLine As String, sDelim As String) As Integer
            Return ToInt(getCSVField(iIndex, sLine, sDelim))
        End Function

        Public Function getCSVFieldN(iIndex As Integer, sLine As String, sDelim As String) As Double
            Return ToDouble(getCSVField(iIndex, sLine, sDelim))
        End Function

        Public Function getCSVRemainingFields(iIndex As Integer, sLine As String, sDelim As String) As String
            If sLine Is Nothing Then Return ""
            Dim parts() As String = sLine.Split(New String() {sDelim}, StringSplitOptions.None)
            If iIndex < 0 OrElse iIndex >= parts.Length Then Return ""
            Return String.Join(sDelim, parts, iIndex, parts.Length - iIndex)
        End Function

        Public Function ReplaceCSVField(iIndex As Integer, sValue As String, sLine As String) As String
            Return sLine
        End Function

        ' ---------------------------------------------------------------- settings

        Public Function GetSetting(sKey As String, sFile As String, Optional iDefault As Integer = 0) As String
            Return ""
        End Function

        Public Function GetSettingEx(sKey As String, sFile As String, Optional iDefault As Integer = 0) As String
            Return ""
        End Function

        Public Sub SetSetting(sKey As String, sValue As Object, sFile As String)
        End Sub

        Public Function GetConfigSetting(sKey As String) As String
            Return ""
        End Function

        Public Sub SetConfigSetting(sKey As String, sValue As Object)
        End Sub

        Public Function GetConfigSettingMasterConsole(sCompany As String, sKey As Object) As String
            Return ""
        End Function

        Public Sub SetConfigSettingMasterConsole(sCompany As String, sKey As String, sValue As String)
        End Sub

        Public Function GetDataSourceExtentedSetting(sClass As String, sKey As String) As String
            Return ""
        End Function

        ' ---------------------------------------------------------------- folders

        Public Function getAppPath() As String
            Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd("\"c, "/"c)
        End Function

        Public Function GetTempFolder() As String
            Dim s As String = Path.Combine(Path.GetTempPath(), "Daldarix")
            Directory.CreateDirectory(s)
            Return s
        End Function

        Public Function GetMyDaldarixFolder() As String
            Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Daldarix"
        End Function

        Public Function GetMyDaldarixFormsFolder() As String
            Return GetMyDaldarixFolder() & "\Forms"
        End Function

        Public Function GetMyDaldarixDesktopDataFolder() As String
            Return GetMyDaldarixFolder() & "\Data"
        End Function

        Public Function GetMyDaldarixDesktopImageLibraryFolder() As String
            Return GetMyDaldarixFolder() & "\Images"
        End Function

        Public Function GetMyMasterConsoleRootFolder(sCompany As String) As String
            Return GetMyDaldarixFolder() & "\" & sCompany
        End Function

        Public Function GetFormFilePath(sForm As String) As String
            Return GetMyDaldarixFormsFolder() & "\" & sForm & ".JSN"
        End Function

        Public Function GetMyDesktopQueriesFile() As String
            Return GetMyDaldarixFolder() & "\Queries.txt"
        End Function

        Public Function CheckForServerLogFolder() As String
            Return GetTempFolder()
        End Function

        Public Function GetAppVer() As String
            Return Reflection.Assembly.GetEntryAssembly()?.GetName().Version.ToString()
        End Function

        Public Function GetFolderLevel(iLevel As Integer, sPath As String) As String
            Return ""
        End Function

        Public Function ExtractMasterCompanyName(sPath As Object) As String
            Return ""
        End Function

        ' ---------------------------------------------------------------- files

        Public Function CopyFile(sSource As Object, sTarget As Object) As Boolean
            Try
                File.Copy(CStr(sSource), CStr(sTarget), True)
                Return True
            Catch ex As Exception
                logtofile("CopyFile " & CStr(sSource) & " -> " & CStr(sTarget) & ": " & ex.Message)
                Return False
            End Try
        End Function

        Public Function DeleteFile(sFile As String) As Boolean
            Try
                If File.Exists(sFile) Then File.Delete(sFile)
                Return Not File.Exists(sFile)
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Sub DeleteFiles(sFolder As String, sPattern As String)
            If Not Directory.Exists(sFolder) Then Return
            For Each f As String In Directory.GetFiles(sFolder, sPattern)
                DeleteFile(f)
            Next
        End Sub

        Public Sub RenameFile(sFrom As String, sTo As String)
            MoveFile(sFrom, sTo)
        End Sub

        Public Sub MoveFile(sFrom As String, sTo As String)
            Try
                If File.Exists(sTo) Then File.Delete(sTo)
                File.Move(sFrom, sTo)
            Catch ex As Exception
                logtofile("MoveFile " & sFrom & " -> " & sTo & ": " & ex.Message)
            End Try
        End Sub

        Public Function ReadCompleteFile(sFile As String) As String
            Try
                Return File.ReadAllText(sFile)
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Public Sub WriteCompleteFile(sFile As Object, sText As Object)
            File.WriteAllText(CStr(sFile), CStr(sText))
        End Sub

        Public Sub AppendToFile(sFile As String, sText As String)
            File.AppendAllText(sFile, sText & vbCrLf)
        End Sub

        Public Function ReadAllLines(sFile As Object) As List(Of String)
            Try
                Return File.ReadAllLines(CStr(sFile)).ToList()
            Catch ex As Exception
                Return New List(Of String)
            End Try
        End Function

        Public Function GetFileLength(sFile As String) As Long
            If Not File.Exists(sFile) Then Return 0
            Return New FileInfo(sFile).Length
        End Function

        Public Function GetFileCount(sFolder As Object, sPattern As String) As Integer
            If Not Directory.Exists(CStr(sFolder)) Then Return 0
            Return Directory.GetFiles(CStr(sFolder), sPattern).Length
        End Function

        Public Function GetFileCheckSum(sFile As String) As Long
            Return 0
        End Function

        Public Function MkUnique(sFile As String) As String
            Return sFile
        End Function

        Public Function LoadImageFromFileNoLocking(sPath As String) As Drawing.Image
            Using fs As New FileStream(sPath, FileMode.Open, FileAccess.Read), img As Drawing.Image = Drawing.Image.FromStream(fs)
                Return New Drawing.Bitmap(img)
            End Using
        End Function

        ' ---------------------------------------------------------------- processes

        Public Sub StartNewApp(sApp As Object, sParams As String, bWait As Boolean, bHidden As Boolean, Optional b5 As Boolean = False)
        End Sub

        Public Sub RecordPID(sWhat As String, sCommand As String)
        End Sub

        Public Sub pauseForSecs(dSecs As Double)
            pauseForMilliSecs(CInt(dSecs * 1000))
        End Sub

        Public Sub pauseForMilliSecs(iMs As Integer)
            Dim dtEnd As DateTime = DateTime.Now.AddMilliseconds(iMs)
            While DateTime.Now < dtEnd
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While
        End Sub

        ' ---------------------------------------------------------------- numbers, strings

        Public Function ToInt(v As Object) As Integer
            Try
                Return CInt(ToDouble(v))
            Catch ex As Exception
                Return 0
            End Try
        End Function

        Public Function ToLong(v As Object) As Long
            Try
                Return CLng(ToDouble(v))
            Catch ex As Exception
                Return 0
            End Try
        End Function

        Public Function ToDouble(v As Object) As Double
            Dim d As Double
            If v Is Nothing Then Return 0
            If Double.TryParse(CStr(v).Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Return d
            Return 0
        End Function

        Public Function ToDate(v As Object) As Date
            Dim d As Date
            If v Is Nothing Then Return Date.MinValue
            If TypeOf v Is Date Then Return CDate(v)
            If Date.TryParse(CStr(v), d) Then Return d
            Return Date.MinValue
        End Function

        Public Function RandomString(iLen As Integer) As String
            Return ""
        End Function

        Public Function ReplaceFirst(sText As String, sFind As String, sReplace As String) As String
            Return sText
        End Function

        Public Function getCharCount(sText As String, sChar As String) As Integer
            Return 0
        End Function

        Public Function sqlTextDelim(sText As String) As String
            Return "'" & sText.Replace("'", "''") & "'"
        End Function

        ' ---------------------------------------------------------------- dates

        Public Function StandardDate(dt As Object, Optional bTime As Boolean = False) As String
            Return ""
        End Function

        Public Function StandardDateNew(dt As Date) As String
            Return ""
        End Function

        Public Function ShortReadableDate(dt As Date) As String
            Return ""
        End Function

        Public Function VeryReadableTimeAndDate(dt As Date) As String
            Return ""
        End Function

        ' ---------------------------------------------------------------- logs, errors

        Public Sub logtofile(sText As String)
        End Sub

        Public Sub ShowError(sText As String)
            logtofile("ERROR: " & sText)
        End Sub

    End Module

End Namespace
