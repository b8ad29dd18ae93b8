' pelritoUtils: the shared helper module of the product. It lives in the global namespace, so every part reaches it
' as pelritoUtils.X or as bare X, and the own GetSetting is found before Microsoft.VisualBasic.Interaction.GetSetting.
'
' Files and formats the helpers use:
' - JFL/JSN lines ("Daldarix JSON"): one record a line, keys without quotes, values in quotes:
'     {_FOID:"A1",_CLASS:"Manhole",_GEOM:"POINT(1 2 3)",Cover Level:"12.5"},
'   Quoted keys ("Pipe Size":"150") and unquoted values (Depth:1.5) are read as well. A quoted value ends at the
'   first quote followed by "," or "}" or the end of the line, so quotes inside a value need no escaping.
'   Field names are matched exactly first, then ignoring case (job headers are read as NAME and as Name). A key that
'   is no field of the record is looked for wherever it stands in the text (attributes inside a command's text).
' - Setting files (settings.txt, K-Config.txt, K-emails.txt, K-DOCX.TXT, user files, ...): plain text, one
'   KEY=value a line; keys ignore case; lines without "=" are ignored. SetSetting rewrites or appends the line.
' - Desktop configuration (GetConfigSetting/SetConfigSetting): <Documents>\Daldarix\settings.txt in that format. It
'   does not follow Redirect.txt, so the master console and the programs it starts share it.
'   A company's configuration (GetConfigSettingMasterConsole): <GetMyMasterConsoleRootFolder(company)>\settings.txt.
' - The user's Daldarix folder: the first line of Redirect.txt beside the program (any case of the name) when that
'   folder exists, else <Documents>\Daldarix. Temp, Forms, DesktopData and DesktopData\ImageLibrary lie under it;
'   Forms and the image library follow the settings DESKTOPFORMSFOLDER and DESKTOPIMAGEFOLDER when set.
' - A company's root folder is "<Company> DaldaRix" beside the Daldarix folder's own company root, or under the
'   Daldarix folder; ExtractMasterCompanyName takes <Company> back from any path through such a folder.
Imports System.IO
Imports System.Text
Imports System.Globalization

Namespace Global

    Public Module pelritoUtils

        ' ---------------------------------------------------------------- JSON (JFL lines)

        ' One key:value pair of a line: raw text positions (key start, value end) and the clean key/value.
        Private Class JPair
            Public KeyStart As Integer
            Public ValStart As Integer
            Public ValEnd As Integer
            Public Key As String
            Public Value As String
            Public KeyQuoted As Boolean
            Public ValQuoted As Boolean
        End Class

        Private Function ParseJSONLine(sLine As String) As List(Of JPair)
            Dim lst As New List(Of JPair)
            If sLine Is Nothing Then Return lst
            Dim n As Integer = sLine.Length
            Dim i As Integer = 0
            While i < n AndAlso Char.IsWhiteSpace(sLine(i))
                i += 1
            End While
            ' A query cell "name|{...}" is read from its record's "{".
            Dim iBrace As Integer = sLine.IndexOf("{"c)
            If iBrace > i AndAlso sLine.IndexOf(":"c, i, iBrace - i) < 0 Then i = iBrace
            If i < n AndAlso sLine(i) = "{"c Then i += 1
            Do
                While i < n AndAlso (Char.IsWhiteSpace(sLine(i)) OrElse sLine(i) = ","c)
                    i += 1
                End While
                If i >= n Then Exit Do
                If sLine(i) = "}"c Then
                    ' A text of several records (lines) is read on into the next record.
                    i = sLine.IndexOf("{"c, i)
                    If i < 0 Then Exit Do
                    i += 1
                    Continue Do
                End If
                Dim p As New JPair With {.KeyStart = i}
                Dim j As Integer
                If sLine(i) = """"c Then
                    j = sLine.IndexOf(""""c, i + 1)
                    If j < 0 Then Exit Do
                    p.Key = sLine.Substring(i + 1, j - i - 1)
                    p.KeyQuoted = True
                    i = j + 1
                Else
                    j = sLine.IndexOf(":"c, i)
                    If j < 0 Then Exit Do
                    p.Key = sLine.Substring(i, j - i).Trim()
                    i = j
                End If
                While i < n AndAlso Char.IsWhiteSpace(sLine(i))
                    i += 1
                End While
                If i >= n OrElse sLine(i) <> ":"c Then Exit Do
                i += 1
                While i < n AndAlso Char.IsWhiteSpace(sLine(i))
                    i += 1
                End While
                p.ValStart = i
                If i < n AndAlso sLine(i) = """"c Then
                    Dim k As Integer = i + 1
                    Do
                        k = sLine.IndexOf(""""c, k)
                        If k < 0 Then k = n : Exit Do
                        Dim m As Integer = k + 1
                        While m < n AndAlso Char.IsWhiteSpace(sLine(m))
                            m += 1
                        End While
                        If m >= n OrElse sLine(m) = ","c OrElse sLine(m) = "}"c Then Exit Do
                        k += 1
                    Loop
                    p.Value = sLine.Substring(i + 1, Math.Max(0, k - i - 1))
                    p.ValQuoted = True
                    i = Math.Min(k + 1, n)
                ElseIf i < n AndAlso (sLine(i) = "{"c OrElse sLine(i) = "["c) Then
                    Dim iDepth As Integer = 0
                    Dim k As Integer = i
                    While k < n
                        If sLine(k) = "{"c OrElse sLine(k) = "["c Then iDepth += 1
                        If sLine(k) = "}"c OrElse sLine(k) = "]"c Then iDepth -= 1
                        k += 1
                        If iDepth = 0 Then Exit While
                    End While
                    p.Value = sLine.Substring(i, k - i)
                    i = k
                Else
                    Dim k As Integer = sLine.IndexOfAny(New Char() {","c, "}"c}, i)
                    If k < 0 Then k = n
                    p.Value = sLine.Substring(i, k - i).Trim()
                    i = k
                End If
                p.ValEnd = i
                lst.Add(p)
            Loop
            Return lst
        End Function

        Private Function FindPair(lst As List(Of JPair), sField As Object) As JPair
            Dim sKey As String = CStr(If(sField, "")).Trim().Trim(""""c)
            Dim found As JPair = lst.FirstOrDefault(Function(p) p.Key = sKey)
            If found Is Nothing Then found = lst.FirstOrDefault(Function(p) String.Equals(p.Key, sKey, StringComparison.OrdinalIgnoreCase))
            Return found
        End Function

        Public Function ExtractJSONfield(sField As Object, sLine As Object) As String
            Dim p As JPair = FindPair(ParseJSONLine(CStr(sLine)), sField)
            If p Is Nothing Then Return FindKeyInText(CStr(If(sField, "")).Trim(), CStr(If(sLine, "")))
            Return p.Value
        End Function

        ' A key that is no field of the record: the value after the key (as given, quoted or not) and ":" wherever it
        ' stands in the text, e.g. inside another field's text. An unquoted key starts the text or follows "{" or ",".
        Private Function FindKeyInText(sKey As String, sText As String) As String
            If sKey = "" Then Return ""
            Dim i As Integer = sText.IndexOf(sKey, StringComparison.Ordinal)
            While i >= 0
                If sKey.StartsWith("""") OrElse i = 0 OrElse sText(i - 1) = "{"c OrElse sText(i - 1) = ","c Then
                    Dim p As JPair = ParseJSONLine(sText.Substring(i)).FirstOrDefault()
                    If p IsNot Nothing AndAlso p.Key = sKey.Trim(""""c) Then Return p.Value
                End If
                i = sText.IndexOf(sKey, i + 1, StringComparison.Ordinal)
            End While
            Return ""
        End Function

        Public Function ExtractJSONFieldNames(sLine As String) As List(Of String)
            Return ParseJSONLine(sLine).Select(Function(p) p.Key).ToList()
        End Function

        Public Function mkJSONpair(sKey As String, sValue As Object) As String
            Return sKey & ":""" & CStr(If(sValue, "")) & """"
        End Function

        ' Sets a field's value: replaced where the field exists, else added as the last field of the record.
        Public Function UpdateJSONField(sField As String, sValue As Object, sLine As String) As String
            Dim sText As String = If(sLine, "")
            Dim lst As List(Of JPair) = ParseJSONLine(sText)
            Dim p As JPair = FindPair(lst, sField)
            Dim sVal As String = """" & CStr(If(sValue, "")) & """"
            If p IsNot Nothing Then Return sText.Substring(0, p.ValStart) & sVal & sText.Substring(p.ValEnd)
            Dim sPair As String = mkJSONpair(sField, sValue)
            If lst.Count > 0 Then Return sText.Insert(lst.Last().ValEnd, "," & sPair)
            Dim iBrace As Integer = sText.IndexOf("{"c)
            If iBrace >= 0 Then Return sText.Insert(iBrace + 1, sPair)
            Return "{" & sPair & "}"
        End Function

        Public Function ReplaceJSONfield(sField As String, sValue As Object, sLine As String) As String
            Return UpdateJSONField(sField, sValue, sLine)
        End Function

        ' Removes the field with its comma.
        Public Function RemoveJSONfield(sField As String, sLine As String) As String
            Dim sText As String = If(sLine, "")
            Dim p As JPair = FindPair(ParseJSONLine(sText), sField)
            If p Is Nothing Then Return sText
            Dim iStart As Integer = p.KeyStart
            Dim iEnd As Integer = p.ValEnd
            Dim m As Integer = iEnd
            While m < sText.Length AndAlso Char.IsWhiteSpace(sText(m))
                m += 1
            End While
            If m < sText.Length AndAlso sText(m) = ","c Then
                iEnd = m + 1
            Else
                Dim b As Integer = iStart - 1
                While b >= 0 AndAlso Char.IsWhiteSpace(sText(b))
                    b -= 1
                End While
                If b >= 0 AndAlso sText(b) = ","c Then iStart = b
            End If
            Return sText.Remove(iStart, iEnd - iStart)
        End Function

        ' Turns a line of standard JSON ("key":"value", numbers) into the Daldarix form key:"value".
        Public Function mkForceDaldarixJSON(sLine As String) As String
            Dim lst As List(Of JPair) = ParseJSONLine(sLine)
            If lst.Count = 0 Then Return sLine
            Dim sb As New StringBuilder(sLine.Substring(0, lst(0).KeyStart))
            For i As Integer = 0 To lst.Count - 1
                Dim p As JPair = lst(i)
                Dim sVal As String = p.Value
                If p.KeyQuoted Then sVal = sVal.Replace("\/", "/").Replace("\""", """").Replace("\\", "\")
                If Not p.ValQuoted AndAlso sVal = "null" Then sVal = ""
                If i > 0 Then sb.Append(",")
                If Not p.ValQuoted AndAlso (sVal.StartsWith("{") OrElse sVal.StartsWith("[")) Then
                    sb.Append(p.Key & ":" & sVal)
                Else
                    sb.Append(mkJSONpair(p.Key, sVal))
                End If
            Next
            sb.Append(sLine.Substring(lst.Last().ValEnd))
            Return sb.ToString()
        End Function

        ' The job header of a JFL file: its first record without a _CLASS.
        Public Function GetJobHeaderLine(sJFL As String) As String
            For Each sLine As String In ReadAllLines(sJFL)
                If sLine.Trim() <> "" AndAlso ExtractJSONfield("_CLASS", sLine) = "" Then Return sLine
            Next
            Return ""
        End Function

        ' Both callers pass "" for the project and the last three arguments.
        Public Function mkExtendedJobHeader(sName As String, sProject As String, sUser As String, sCompany As String, sJobDefaults As String, sEmailList As String, sFeatureList As String) As String
            Dim s As String = "{" & mkJSONpair("Name", sName) & ","
            s &= mkJSONpair("User", sUser) & ","
            s &= mkJSONpair("Project", sProject) & ","
            s &= mkJSONpair("DateCreated", StandardDate(Date.Now)) & ","
            s &= mkJSONpair("TimeCreated", Date.Now.ToString("HH:mm:ss")) & ","
            Return s & mkJSONpair("Company", sCompany) & "}"
        End Function

        ' ---------------------------------------------------------------- CSV (fields counted from 0)

        Private Function SplitFields(sLine As String, sDelim As String) As String()
            Return If(sLine, "").Split(New String() {sDelim}, StringSplitOptions.None)
        End Function

        Public Function getCSVField(iIndex As Integer, sLine As String, sDelim As String) As String
            Dim parts() As String = SplitFields(sLine, sDelim)
            If iIndex < 0 OrElse iIndex >= parts.Length Then Return ""
            Return parts(iIndex)
        End Function

        Public Function getCSVFieldI(iIndex As Integer, sLine As String, sDelim As String) As Integer
            Return ToInt(getCSVField(iIndex, sLine, sDelim))
        End Function

        Public Function getCSVFieldN(iIndex As Integer, sLine As String, sDelim As String) As Double
            Return ToDouble(getCSVField(iIndex, sLine, sDelim))
        End Function

        ' Field iIndex and every field after it, joined again by the delimiter.
        Public Function getCSVRemainingFields(iIndex As Integer, sLine As String, sDelim As String) As String
            Dim parts() As String = SplitFields(sLine, sDelim)
            If iIndex < 0 OrElse iIndex >= parts.Length Then Return ""
            Return String.Join(sDelim, parts, iIndex, parts.Length - iIndex)
        End Function

        Public Function ReplaceCSVField(iIndex As Integer, sValue As String, sLine As String) As String
            Dim parts() As String = SplitFields(sLine, ",")
            If iIndex < 0 OrElse iIndex >= parts.Length Then Return sLine
            parts(iIndex) = sValue
            Return String.Join(",", parts)
        End Function

        ' ---------------------------------------------------------------- settings (KEY=value files)

        ' The third argument (-1 at the callers) does not change the lookup.
        Public Function GetSetting(sKey As String, sFile As String, Optional iMode As Integer = 0) As String
            For Each sLine As String In ReadAllLines(sFile)
                Dim iEq As Integer = sLine.IndexOf("="c)
                If iEq > 0 AndAlso String.Equals(sLine.Substring(0, iEq).Trim(), sKey, StringComparison.OrdinalIgnoreCase) Then
                    Return sLine.Substring(iEq + 1).Trim()
                End If
            Next
            Return ""
        End Function

        Public Function GetSettingEx(sKey As String, sFile As String, Optional iMode As Integer = 0) As String
            Return GetSetting(sKey, sFile, iMode)
        End Function

        Public Sub SetSetting(sKey As String, sValue As Object, sFile As String)
            Dim lines As List(Of String) = ReadAllLines(sFile)
            Dim sNew As String = sKey & "=" & CStr(If(sValue, ""))
            Dim i As Integer = lines.FindIndex(Function(l) l.IndexOf("="c) > 0 AndAlso String.Equals(l.Substring(0, l.IndexOf("="c)).Trim(), sKey, StringComparison.OrdinalIgnoreCase))
            If i >= 0 Then lines(i) = sNew Else lines.Add(sNew)
            Try
                Directory.CreateDirectory(ParentFolder(sFile))
                File.WriteAllLines(sFile, lines)
            Catch ex As Exception
                logtofile("SetSetting " & sFile & ": " & ex.Message)
            End Try
        End Sub

        Private Function ConfigFile() As String
            Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Daldarix\settings.txt"
        End Function

        Public Function GetConfigSetting(sKey As String) As String
            Return GetSetting(sKey, ConfigFile())
        End Function

        Public Sub SetConfigSetting(sKey As String, sValue As Object)
            SetSetting(sKey, sValue, ConfigFile())
        End Sub

        ' A company's own configuration; with no company, the desktop configuration.
        Public Function GetConfigSettingMasterConsole(sCompany As String, sKey As String) As String
            If sCompany = "" Then Return GetConfigSetting(sKey)
            Return GetSetting(sKey, GetMyMasterConsoleRootFolder(sCompany) & "\settings.txt")
        End Function

        Public Sub SetConfigSettingMasterConsole(sCompany As String, sKey As String, sValue As String)
            If sCompany = "" Then SetConfigSetting(sKey, sValue) : Return
            SetSetting(sKey, sValue, GetMyMasterConsoleRootFolder(sCompany) & "\settings.txt")
        End Sub

        ' A further field of a class's data source record in <DesktopData>\K-Sources.TXT.
        Public Function GetDataSourceExtentedSetting(sClass As String, sKey As String) As String
            Dim sSources As String = ReadCompleteFile(GetMyDaldarixDesktopDataFolder() & "\K-Sources.TXT")
            sSources = sSources.Replace(Environment.NewLine, "").Replace("},", "}")
            For Each rec As String In sSources.Split("}"c)
                If ExtractJSONfield("CLASS", rec) = sClass Then Return ExtractJSONfield(sKey, rec)
            Next
            Return ""
        End Function

        ' ---------------------------------------------------------------- folders

        Private Function ParentFolder(sPath As String) As String
            Dim i As Integer = sPath.TrimEnd("\"c, "/"c).LastIndexOfAny(New Char() {"\"c, "/"c})
            If i < 0 Then Return ""
            Return sPath.Substring(0, i)
        End Function

        Private Function LastPart(sPath As String) As String
            Dim s As String = sPath.TrimEnd("\"c, "/"c)
            Return s.Substring(s.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
        End Function

        Public Function getAppPath() As String
            Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd("\"c, "/"c)
        End Function

        Public Function GetMyDaldarixFolder() As String
            Dim sApp As String = getAppPath()
            Dim sRedirect As String = Directory.GetFiles(sApp).FirstOrDefault(Function(f) LastPart(f).ToLower() = "redirect.txt")
            If sRedirect IsNot Nothing Then
                Try
                    Dim sFolder As String = File.ReadAllText(sRedirect).Split(New Char() {ChrW(13), ChrW(10)})(0).Trim()
                    If sFolder <> "" AndAlso Directory.Exists(sFolder) Then Return sFolder.TrimEnd("\"c, "/"c)
                Catch ex As Exception
                End Try
            End If
            Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Daldarix"
        End Function

        Public Function GetTempFolder() As String
            Dim s As String = GetMyDaldarixFolder() & "\Temp"
            Directory.CreateDirectory(s)
            Return s
        End Function

        Public Function GetMyDaldarixFormsFolder() As String
            Dim s As String = GetConfigSetting("DESKTOPFORMSFOLDER")
            If s <> "" Then Return s.TrimEnd("\"c, "/"c)
            Return GetMyDaldarixFolder() & "\Forms"
        End Function

        Public Function GetMyDaldarixDesktopDataFolder() As String
            Return GetMyDaldarixFolder() & "\DesktopData"
        End Function

        Public Function GetMyDaldarixDesktopImageLibraryFolder() As String
            Dim s As String = GetConfigSetting("DESKTOPIMAGEFOLDER")
            If s <> "" Then Return s.TrimEnd("\"c, "/"c)
            Return GetMyDaldarixDesktopDataFolder() & "\ImageLibrary"
        End Function

        Public Function GetMyMasterConsoleRootFolder(sCompany As String) As String
            Dim sBase As String = GetMyDaldarixFolder()
            Dim sName As String = sCompany & " DaldaRix"
            If String.Equals(LastPart(sBase), sName, StringComparison.OrdinalIgnoreCase) Then Return sBase
            If ExtractMasterCompanyName(sBase) <> "" Then sBase = ParentFolder(sBase)
            ' The folder as it is spelt on disk ("Daldarix" or "DaldaRix"), else "<Company> DaldaRix".
            If Directory.Exists(sBase) Then
                Dim sFound As String = Directory.GetDirectories(sBase).FirstOrDefault(Function(d) String.Equals(LastPart(d), sName, StringComparison.OrdinalIgnoreCase))
                If sFound IsNot Nothing Then Return sFound
            End If
            Return sBase & "\" & sName
        End Function

        ' The company of a path inside a "<Company> DaldaRix" folder, else "".
        Public Function ExtractMasterCompanyName(sPath As String) As String
            For Each sPart As String In If(sPath, "").Split("\"c, "/"c).Reverse()
                If sPart.ToLower().EndsWith(" daldarix") Then Return sPart.Substring(0, sPart.Length - 9).Trim()
            Next
            Return ""
        End Function

        ' <Forms>\<form>.JSN; the form may name a sub folder ("templates\x" or "\templates\x").
        Public Function GetFormFilePath(sForm As String) As String
            Return GetMyDaldarixFormsFolder() & "\" & sForm.TrimStart("\"c, "/"c) & ".JSN"
        End Function

        Public Function GetMyDesktopQueriesFile() As String
            Return GetMyDaldarixFolder() & "\K-Queries.txt"
        End Function

        ' The folder named by the setting SERVERLOGFOLDER when it exists, else "".
        Public Function CheckForServerLogFolder() As String
            Dim s As String = GetConfigSetting("SERVERLOGFOLDER")
            If s <> "" AndAlso Directory.Exists(s) Then Return s
            Return ""
        End Function

        Public Function GetAppVer() As String
            Dim asm As Reflection.Assembly = If(Reflection.Assembly.GetEntryAssembly(), Reflection.Assembly.GetExecutingAssembly())
            Return asm.GetName().Version.ToString()
        End Function

        ' The name of the folder iLevel steps up from a file: 1 = the folder holding it.
        Public Function GetFolderLevel(iLevel As Integer, sPath As String) As String
            Dim parts() As String = sPath.Split("\"c, "/"c)
            Dim i As Integer = parts.Length - 1 - iLevel
            If i < 0 Then Return ""
            Return parts(i)
        End Function

        ' ---------------------------------------------------------------- files (failures are logged, never thrown)

        Public Function CopyFile(sSource As String, sTarget As String) As Boolean
            Try
                File.Copy(sSource, sTarget, True)
                Return True
            Catch ex As Exception
                logtofile("CopyFile " & sSource & " -> " & sTarget & ": " & ex.Message)
                Return False
            End Try
        End Function

        Public Function DeleteFile(sFile As String) As Boolean
            Try
                If File.Exists(sFile) Then File.Delete(sFile)
                Return True
            Catch ex As Exception
                logtofile("DeleteFile " & sFile & ": " & ex.Message)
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

        ' Moves a file to a new name, or into a folder when sTo is one; an existing target is replaced.
        Public Sub MoveFile(sFrom As String, sTo As String)
            Try
                If Directory.Exists(sTo) OrElse Path.GetExtension(sTo) = "" Then
                    Directory.CreateDirectory(sTo)
                    sTo = sTo.TrimEnd("\"c, "/"c) & "\" & LastPart(sFrom)
                End If
                If File.Exists(sTo) Then File.Delete(sTo)
                File.Move(sFrom, sTo)
            Catch ex As Exception
                logtofile("MoveFile " & sFrom & " -> " & sTo & ": " & ex.Message)
            End Try
        End Sub

        Public Function ReadCompleteFile(sFile As String) As String
            Try
                If Not File.Exists(sFile) Then Return ""
                Return File.ReadAllText(sFile)
            Catch ex As Exception
                logtofile("ReadCompleteFile " & sFile & ": " & ex.Message)
                Return ""
            End Try
        End Function

        Public Sub WriteCompleteFile(sFile As String, sText As String)
            Try
                File.WriteAllText(sFile, If(sText, ""))
            Catch ex As Exception
                logtofile("WriteCompleteFile " & sFile & ": " & ex.Message)
            End Try
        End Sub

        Public Sub AppendToFile(sFile As String, sText As String)
            Try
                File.AppendAllText(sFile, sText & Environment.NewLine)
            Catch ex As Exception
                logtofile("AppendToFile " & sFile & ": " & ex.Message)
            End Try
        End Sub

        Public Function ReadAllLines(sFile As String) As List(Of String)
            Try
                If Not File.Exists(sFile) Then Return New List(Of String)
                Return File.ReadAllLines(sFile).ToList()
            Catch ex As Exception
                logtofile("ReadAllLines " & sFile & ": " & ex.Message)
                Return New List(Of String)
            End Try
        End Function

        Public Function GetFileLength(sFile As String) As Long
            If Not File.Exists(sFile) Then Return 0
            Return New FileInfo(sFile).Length
        End Function

        Public Function GetFileCount(sFolder As String, sPattern As String) As Integer
            If Not Directory.Exists(sFolder) Then Return 0
            Return Directory.GetFiles(sFolder, sPattern).Length
        End Function

        ' The sum of the file's bytes.
        Public Function GetFileCheckSum(sFile As String) As Long
            If Not File.Exists(sFile) Then Return 0
            Return File.ReadAllBytes(sFile).Sum(Function(b) CLng(b))
        End Function

        ' The name itself when no such file exists, else the first free name_1, name_2, ... (extension kept).
        Public Function MkUnique(sFile As String) As String
            If Not File.Exists(sFile) Then Return sFile
            Dim iDot As Integer = sFile.LastIndexOf("."c)
            If iDot < sFile.LastIndexOfAny(New Char() {"\"c, "/"c}) Then iDot = sFile.Length
            Dim i As Integer = 1
            While File.Exists(sFile.Substring(0, iDot) & "_" & i & sFile.Substring(iDot))
                i += 1
            End While
            Return sFile.Substring(0, iDot) & "_" & i & sFile.Substring(iDot)
        End Function

        ' The file is read into memory first, so it stays free to be overwritten.
        Public Function LoadImageFromFileNoLocking(sPath As String) As Drawing.Image
            Using ms As New MemoryStream(File.ReadAllBytes(sPath)), img As Drawing.Image = Drawing.Image.FromStream(ms)
                Return New Drawing.Bitmap(img)
            End Using
        End Function

        ' ---------------------------------------------------------------- processes

        ' Starts a program (a .exe through mono when not on Windows); the fifth argument is False at every caller.
        Public Sub StartNewApp(sApp As String, sParams As String, bWait As Boolean, bHidden As Boolean, bOther As Boolean)
            Dim psi As New ProcessStartInfo(sApp, sParams)
            If Environment.OSVersion.Platform = PlatformID.Unix OrElse Environment.OSVersion.Platform = PlatformID.MacOSX Then
                Dim sExe As String = sApp.Replace("\"c, "/"c)
                psi.FileName = sExe
                If sExe.ToLower().EndsWith(".exe") Then
                    psi.FileName = "mono"
                    ' Mono splits the arguments as a shell does: one quoted argument, its \ and " escaped, reaches the program as built.
                    psi.Arguments = """" & sExe & """ """ & sParams.Replace("\", "\\").Replace("""", "\""") & """"
                End If
            End If
            psi.UseShellExecute = False
            psi.CreateNoWindow = bHidden
            If bHidden Then psi.WindowStyle = ProcessWindowStyle.Hidden
            Try
                Using p As Process = Process.Start(psi)
                    If bWait Then p.WaitForExit()
                End Using
            Catch ex As Exception
                logtofile("StartNewApp " & sApp & " " & sParams & ": " & ex.Message)
            End Try
        End Sub

        ' Appends "time,tag,process id,program,command" to <Temp>\PID.TXT.
        Public Sub RecordPID(sWhat As String, sCommand As String)
            Dim p As Process = Process.GetCurrentProcess()
            AppendToFile(GetTempFolder() & "\PID.TXT", StandardDate(Date.Now, True) & "," & sWhat & "," & p.Id & "," & AppDomain.CurrentDomain.FriendlyName & "," & sCommand)
        End Sub

        Public Sub pauseForSecs(dSecs As Double)
            pauseForMilliSecs(CInt(dSecs * 1000))
        End Sub

        ' Waits while the user interface keeps handling its messages.
        Public Sub pauseForMilliSecs(iMs As Integer)
            Dim dtEnd As DateTime = DateTime.Now.AddMilliseconds(iMs)
            While DateTime.Now < dtEnd
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While
        End Sub

        ' ---------------------------------------------------------------- numbers, strings (bad input gives 0)

        Public Function ToDouble(v As Object) As Double
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return 0
            If TypeOf v Is Double OrElse TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal Then Return Convert.ToDouble(v)
            Dim d As Double
            Dim s As String = CStr(v).Trim()
            If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
            If Double.TryParse(s, NumberStyles.Float, CultureInfo.CurrentCulture, d) Then Return d
            Return 0
        End Function

        Public Function ToInt(v As Object) As Integer
            Dim d As Double = ToDouble(v)
            If d > Integer.MaxValue OrElse d < Integer.MinValue Then Return 0
            Return CInt(d)
        End Function

        Public Function ToLong(v As Object) As Long
            Dim d As Double = ToDouble(v)
            If d > Long.MaxValue OrElse d < Long.MinValue Then Return 0
            Return CLng(d)
        End Function

        Private ReadOnly DateForms() As String = {"dd/MM/yyyy HH:mm:ss", "d/M/yyyy H:mm:ss", "dd/MM/yyyy HH:mm", "d/M/yyyy H:mm", "d/M/yyyy", "dd-MMM-yyyy", "d-MMM-yyyy", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd"}

        ' Day-first dates as StandardDate writes them, dd-MMM-yyyy and ISO dates; Date.MinValue when not a date.
        Public Function ToDate(v As Object) As Date
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return Date.MinValue
            If TypeOf v Is Date Then Return CDate(v)
            Dim d As Date
            Dim s As String = CStr(v).Trim()
            If Date.TryParseExact(s, DateForms, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, d) Then Return d
            If Date.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, d) Then Return d
            Return Date.MinValue
        End Function

        Private ReadOnly _rnd As New Random()

        Public Function RandomString(iLen As Integer) As String
            Const sChars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
            Dim sb As New StringBuilder()
            For i As Integer = 1 To iLen
                sb.Append(sChars(_rnd.Next(sChars.Length)))
            Next
            Return sb.ToString()
        End Function

        Public Function ReplaceFirst(sText As String, sFind As String, sReplace As String) As String
            If sText Is Nothing OrElse String.IsNullOrEmpty(sFind) Then Return sText
            Dim i As Integer = sText.IndexOf(sFind, StringComparison.Ordinal)
            If i < 0 Then Return sText
            Return sText.Substring(0, i) & sReplace & sText.Substring(i + sFind.Length)
        End Function

        ' How often sChar occurs in sText.
        Public Function getCharCount(sText As String, sChar As String) As Integer
            If String.IsNullOrEmpty(sText) OrElse String.IsNullOrEmpty(sChar) Then Return 0
            Return (sText.Length - sText.Replace(sChar, "").Length) \ sChar.Length
        End Function

        ' A SQL string literal: 'text' with each ' doubled.
        Public Function sqlTextDelim(sText As String) As String
            Return "'" & If(sText, "").Replace("'", "''") & "'"
        End Function

        ' ---------------------------------------------------------------- dates

        ' dd/MM/yyyy, with HH:mm:ss when bTime (the form of _EDITTED values).
        Public Function StandardDate(dt As Object, Optional bTime As Boolean = False) As String
            Return ToDate(dt).ToString(If(bTime, "dd/MM/yyyy HH:mm:ss", "dd/MM/yyyy"), CultureInfo.InvariantCulture)
        End Function

        ' yyyy-MM-dd.
        Public Function StandardDateNew(dt As Date) As String
            Return dt.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        End Function

        ' dd-MMM-yyyy, usable in file names.
        Public Function ShortReadableDate(dt As Date) As String
            Return dt.ToString("dd-MMM-yyyy", CultureInfo.InvariantCulture)
        End Function

        Public Function VeryReadableTimeAndDate(dt As Date) As String
            Return dt.ToString("HH:mm dddd d MMMM yyyy", CultureInfo.InvariantCulture)
        End Function

        ' ---------------------------------------------------------------- logs, errors

        ' Appends a timed line to <Temp>\Log.TXT.
        Public Sub logtofile(sText As String)
            Try
                File.AppendAllText(GetTempFolder() & "\Log.TXT", StandardDate(Date.Now, True) & " " & sText & Environment.NewLine)
            Catch ex As Exception
                Debug.Print(sText)
            End Try
        End Sub

        ' Errors are logged, not shown: batch runs must not wait on a person.
        Public Sub ShowError(sText As String)
            logtofile("ERROR: " & sText)
        End Sub

    End Module

End Namespace
