' Runs a list of actions from a text file on a countdown timer, executing the selected one when
' the countdown reaches zero. After each action it either closes the form or moves the selection
' on, wrapping from the last item to the first. The shared counter _iTimeToAction is lowered once
' per tick. Config files are read from the application folder, or from the folder named in a
' redirect file if that folder exists.
Imports System.IO

Partial Public Class frmMaster
    Inherits System.Windows.Forms.Form

    Private Sub TimerAutomate_Tick(sender As Object, e As EventArgs)
        If lstActions.Items.Count = 0 Then Return
        ' The counter drops by one per tick, and the action runs once it reaches zero or below.
        _iTimeToAction = _iTimeToAction - 1
        If _iTimeToAction <= 0 Then
            If _sNetworkCheck <> "" Then
                If Not File.Exists(_sNetworkCheck) Then
                    ' If the check file is missing, the action is put off by ten ticks and the
                    ' timer stays enabled.
                    _iTimeToAction = 10
                    txtProgress.Text = "CRITICAL NETWORK CONNECTION TEST FAIL"
                    Return
                End If
            End If
            ' The timer is turned off while the action runs and turned back on only if automation
            ' is still checked.
            TimerAutomate.Enabled = False
            Dim iIndex As Integer = lstActions.SelectedIndex
            ' With nothing selected, the run starts from the first action.
            If iIndex < 0 Then iIndex = 0 : lstActions.SelectedIndex = 0
            Dim sAction As String = CStr(lstActions.Items(iIndex))
            PerformSingleAction(sAction)
            If _bCloseAfterTask Then
                Call pelritoUtils.RecordPID("End", "")
                Close()
            Else
                ' The selection is read again after the action. For example, with 3 items and
                ' index 2 selected, it wraps to 0.
                iIndex = lstActions.SelectedIndex
                If iIndex < lstActions.Items.Count - 1 Then
                    lstActions.SelectedIndex = iIndex + 1
                Else
                    lstActions.SelectedIndex = 0
                End If
                If chkAutomationOn.Checked Then TimerAutomate.Enabled = True
            End If
        Else
            lblStatus.Text = "Resting For " & CStr(_iTimeToAction)
        End If
    End Sub

    Private Function getAppConfigFolder() As String
        Dim sAppPath As String = pelritoUtils.getAppPath()
        Dim sFileToCheck As String = sAppPath & "\redirect.txt"
        If File.Exists(sFileToCheck) Then
            Dim sFilePath As String = pelritoUtils.ReadCompleteFile(sFileToCheck)
            Dim iCR As Integer = sFilePath.IndexOf(Environment.NewLine)
            ' Only the first line is kept. Because the check is iCR > 0, text that starts with a
            ' newline is left whole.
            If iCR > 0 Then sFilePath = sFilePath.Substring(0, iCR)
            If Directory.Exists(sFilePath) Then Return sFilePath
        End If
        Return sAppPath
    End Function

    Private Sub SetSingleCompany()
        Dim sSettingsFile As String = getAppConfigFolder() & "\settings.txt"
        ' Without a settings file, _sSingleCompany keeps its current value.
        If Not File.Exists(sSettingsFile) Then Return
        _sSingleCompany = pelritoUtils.GetSetting("Company", sSettingsFile, -1)
    End Sub

    Private Sub LoadActions()
        SetSingleCompany()
        lstActions.Items.Clear()
        Dim sActionFile As String = getAppConfigFolder() & "\ActionList.TXT"
        If Not File.Exists(sActionFile) Then
            ' If the file is missing, the list stays empty, so each timer tick returns at once.
            MessageBox.Show("No Action Definition File" & Environment.NewLine & sActionFile)
            Return
        End If
        Dim vActions As String() = File.ReadAllLines(sActionFile)
        lstActions.Items.AddRange(vActions)
    End Sub

    Private Sub SetCaption()
        Text = "MasterConsole " & pelritoUtils.GetAppVer() & " " & Path.GetFileName(pelritoUtils.getAppPath())
    End Sub
End Class
