' pelritoIFTP: the console's FTP wrapper for the mobile devices' FTP area (one FTP account per company, named
' K-<Company>), over FluentFTP.
' The server comes from the desktop settings FTPSERVER, FTPPORT and FTPPASSWORD (ReadConfigFromSettings); the
' account is the user name given to Configure. Remote paths may use "\" or "/".
' The Boolean of RetrieveFromFTP/SendToFTP removes the source once it has been transferred: mobile sends are
' taken off the server once they are in the inbox (every download passes True), and the console's own temporary
' Audit.TMP goes once it is on the server as /Forms/Audit.TXT; outbox files are deleted by the caller itself.
Imports System.IO
Imports FluentFTP

Namespace Global.Rebex.Daldarix

    Public Class pelritoIFTP

        Public Event eProgressMessage(sMsg As String)
        Public Event eErrorMessage(sMsg As String)

        Private _sHost As String = ""
        Private _sUser As String = ""
        Private _sPassword As String = ""
        Private _iPort As Integer = 21
        Private _oFTP As FtpClient

        Public Sub ReadConfigFromSettings()
            _sHost = pelritoUtils.GetConfigSetting("FTPSERVER")
            _sPassword = pelritoUtils.GetConfigSetting("FTPPASSWORD")
            If pelritoUtils.GetConfigSetting("FTPPORT") <> "" Then _iPort = pelritoUtils.ToInt(pelritoUtils.GetConfigSetting("FTPPORT"))
        End Sub

        ' Empty values (and port 0) keep what ReadConfigFromSettings read.
        Public Sub Configure(sHost As String, sUser As String, sPassword As String, iPort As Integer)
            If sHost <> "" Then _sHost = sHost
            If sUser <> "" Then _sUser = sUser
            If sPassword <> "" Then _sPassword = sPassword
            If iPort > 0 Then _iPort = iPort
        End Sub

        ' True opens the connection, False closes it.
        Public Function connect(bOpen As Boolean) As Boolean
            Try
                If Not bOpen Then
                    If _oFTP IsNot Nothing Then _oFTP.Dispose()
                    _oFTP = Nothing
                    Return True
                End If
                _oFTP = New FtpClient(_sHost, _sUser, _sPassword, _iPort)
                _oFTP.Connect()
                RaiseEvent eProgressMessage("Connected to " & _sHost & " as " & _sUser)
                Return True
            Catch ex As Exception
                RaiseEvent eErrorMessage("FTP connect failed: " & ex.Message)
                Return False
            End Try
        End Function

        ' The files (not folders) of a remote folder, as full remote paths; Nothing on failure.
        Public Function GetFileList(sRemoteFolder As String) As List(Of String)
            Try
                Dim lst As New List(Of String)
                For Each oItem As FtpListItem In _oFTP.GetListing(RemotePath(sRemoteFolder))
                    If oItem.Type = FtpObjectType.File Then lst.Add(oItem.FullName)
                Next
                Return lst
            Catch ex As Exception
                RaiseEvent eErrorMessage("FTP list of " & sRemoteFolder & " failed: " & ex.Message)
                Return Nothing
            End Try
        End Function

        ' Adds every file below the root as "\folder\file=size" (backslashes, from the account's root).
        Public Function GetRecursiveFileList(sRoot As String, lstFiles As List(Of String)) As Boolean
            Try
                For Each oItem As FtpListItem In _oFTP.GetListing(RemotePath(sRoot), FtpListOption.Recursive)
                    If oItem.Type = FtpObjectType.File Then lstFiles.Add(oItem.FullName.Replace("/", "\") & "=" & oItem.Size)
                Next
                Return True
            Catch ex As Exception
                RaiseEvent eErrorMessage("FTP list of " & sRoot & " failed: " & ex.Message)
                Return False
            End Try
        End Function

        Public Function RetrieveFromFTP(sRemoteFile As String, sLocalFile As String, bRemoveSource As Boolean) As Boolean
            Try
                Dim sRemote As String = RemotePath(sRemoteFile)
                If _oFTP.DownloadFile(sLocalFile, sRemote, FtpLocalExists.Overwrite) <> FtpStatus.Success Then
                    RaiseEvent eErrorMessage("FTP download of " & sRemoteFile & " failed")
                    Return False
                End If
                If bRemoveSource Then _oFTP.DeleteFile(sRemote)
                Return True
            Catch ex As Exception
                RaiseEvent eErrorMessage("FTP download of " & sRemoteFile & " failed: " & ex.Message)
                Return False
            End Try
        End Function

        Public Function SendToFTP(sLocalFile As String, sRemoteFile As String, bRemoveSource As Boolean) As Boolean
            Try
                If _oFTP.UploadFile(sLocalFile, RemotePath(sRemoteFile), FtpRemoteExists.Overwrite, True) <> FtpStatus.Success Then
                    RaiseEvent eErrorMessage("FTP upload of " & sLocalFile & " failed")
                    Return False
                End If
                If bRemoveSource Then File.Delete(sLocalFile)
                Return True
            Catch ex As Exception
                RaiseEvent eErrorMessage("FTP upload of " & sLocalFile & " failed: " & ex.Message)
                Return False
            End Try
        End Function

        Private Function RemotePath(sPath As String) As String
            Return sPath.Replace("\", "/")
        End Function

    End Class

End Namespace
