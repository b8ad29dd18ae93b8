Imports System.IO
Imports System.Reflection

Partial Public Class frmMaster
    Inherits System.Windows.Forms.Form

#Region "Start, layout and links"
    ''' <summary>
    ''' Shows the actions of ActionList.TXT. A command line (quotes stripped) is the one action to run:
    ''' the timer runs it and the console closes after it.
    ''' </summary>
    Private Sub frmMaster_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        SetCaption()
        Dim sCmd As String = Command().Replace("""", "")
        If sCmd = "" Then
            LoadActions()
            Return
        End If
        pelritoUtils.RecordPID("START", sCmd)
        lstActions.Items.Add(sCmd)
        lstActions.SelectedIndex = 0
        _bCloseAfterTask = True
        chkAutomationOn.Checked = True
    End Sub

    Private Sub frmMaster_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        If WindowState = FormWindowState.Minimized Then Return
        Dim iHeight As Integer = (ClientSize.Height - lstActions.Top - 34) \ 2
        lstActions.SetBounds(12, lstActions.Top, ClientSize.Width - 24, iHeight)
        txtProgress.SetBounds(12, lstActions.Bottom + 6, ClientSize.Width - 24, iHeight)
        lblStatus.Top = txtProgress.Bottom + 6
    End Sub

    Private Sub lnkExtras_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkExtras.LinkClicked
        Dim f As New frmExtras
        f.Show()
    End Sub

    Private Sub lblRefresh_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lblRefresh.LinkClicked
        LoadActions()
    End Sub

    Private Sub lblEditActions_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lblEditActions.LinkClicked
        Process.Start(getAppConfigFolder() & "\ActionList.TXT")
    End Sub

    Private Sub lnkPointCloudUtils_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkPointCloudUtils.LinkClicked
        If _frmPointCloud Is Nothing OrElse _frmPointCloud.IsDisposed Then _frmPointCloud = New frmPointCloud
        _frmPointCloud.Show()
    End Sub
#End Region

#Region "Actions"
    ''' <summary>
    ''' Runs one action line "K-Account | Verb | field | ...": the verb is the name of a frmMaster method and
    ''' the fields follow its parameters by position. The account field goes to methods whose first
    ''' parameter is the account (or company) and is dropped for the others. Task contents starting
    ''' BKGNDPUBLISH go to ProcessSingleTask.
    ''' </summary>
    Private Sub PerformSingleAction(sAction As String)
        sAction = sAction.Trim
        If sAction = "" Then Return
        AddProgress("*" & sAction)
        If sAction.StartsWith("BKGNDPUBLISH") Then
            AddProgress(If(ProcessSingleTask(sAction), "Done", "Failed") & " BKGNDPUBLISH")
            Return
        End If
        Dim sFields As List(Of String) = sAction.Split("|"c).Select(Function(s) s.Trim).ToList
        Try
            Dim oMethod As MethodInfo = Me.GetType.GetMethod(sFields(1), BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.IgnoreCase)
            Dim oParams As ParameterInfo() = oMethod.GetParameters
            sFields.RemoveAt(1)
            If oParams.Length = 0 OrElse Not (oParams(0).Name.Contains("Account") Or oParams(0).Name = "sCompany") Then sFields.RemoveAt(0)
            Dim oArgs(oParams.Length - 1) As Object
            For i As Integer = 0 To oParams.Length - 1
                If i < sFields.Count Then
                    oArgs(i) = CTypeDynamic(sFields(i), oParams(i).ParameterType)
                Else
                    oArgs(i) = If(oParams(i).IsOptional, oParams(i).DefaultValue, "")
                End If
            Next
            oMethod.Invoke(Me, oArgs)
            AddProgress("Done " & oMethod.Name)
        Catch ex As Exception
            AddProgress("Failed " & If(ex.InnerException, ex).Message)
        End Try
    End Sub
#End Region

#Region "Helpers the jobs call"
    ''' <summary>Runs a query holding &lt;TABLE&gt; on the company's PostGIS into sJFL; True when it found anything.</summary>
    Private Function BuildSimpleJFL(sCompany As String, sJFL As String, sSQL As String) As Boolean
        Dim sConnection As String = GetMyMasterConsoleRootFolder(sCompany) & "\KportalHostedPostGIS.postgisconnection"
        Return RebuildJFLfrom3Tables(New clsJFLtoPostGIS, sConnection, sSQL, sJFL) > 0
    End Function

    ''' <summary>The select of every asset of a company, for callers to narrow ("* from" names the columns, " And ..." extends it).</summary>
    Private Function BuildSimpleStandardSelect(sCompany As String) As String
        Return "SELECT foid,ST_AsText(geom),* from <TABLE> WHERE company=" & sqlTextDelim(sCompany)
    End Function

    ''' <summary>Queues the Digitiser command that sets one attribute of one asset.</summary>
    Private Sub UpdateSingleAttribute(sCompany As String, sFOID As String, sField As String, sValue As String)
        Dim sCommand As String = "{""Command"":""Reflection.Commands.AddJsonAttribute"",""Parameters"":[{""Company"":""<COMPANY>"",""Foid"":""<FOID>"",""Attribute"":""<FIELDNAME>"",""Value"":""<FIELDVAL>""}]}"
        sCommand = sCommand.Replace("<COMPANY>", sCompany).Replace("<FOID>", sFOID).Replace("<FIELDNAME>", sField).Replace("<FIELDVAL>", sValue)
        pelritoUtils.WriteCompleteFile(_sDigitiserFolder & "\DigitiserQueue\AddJsonAttribute-" & sFOID & "-" & sField & ".djc", sCommand)
    End Sub

    ''' <summary>The text of a scheme progress report: one line per feature class of the selection with its count.</summary>
    Private Sub SchemeProgressReportPrep(sAccount As String, sJFL As String, sTXT As String)
        Dim sLines As New List(Of String)
        For Each oClass As ExportHelper.ClassSummaryType In New ExportHelper().ExtractClassList(sJFL)
            sLines.Add(oClass.sClass & ": " & oClass.iCount.ToString)
        Next
        File.WriteAllLines(sTXT, sLines)
    End Sub

    ''' <summary>The text of a strip map report: one line per strip map number of the selection with its feature count.</summary>
    Private Sub StripMapReportPrep(sAccount As String, sJFL As String, sTXT As String)
        Dim sMaps = File.ReadAllLines(sJFL).Select(Function(s) ExtractJSONfield("StripMapNo", s)).Where(Function(s) s <> "")
        File.WriteAllLines(sTXT, sMaps.GroupBy(Function(s) s).Select(Function(g) "Strip Map " & g.Key & ": " & g.Count.ToString))
    End Sub

    ''' <summary>Renames the old field names of a report selection through the company's import mapper, as an import does.</summary>
    Private Sub RemapOldTKAFields(sJFL As String)
        Dim sCompany As String = ExtractJSONfield("Company", pelritoUtils.GetJobHeaderLine(sJFL))
        Dim sRemapConfig As String = _sPortalConfigFolder & "\" & sCompany & "\K-ImportMapper.TXT"
        If File.Exists(sRemapConfig) Then RemapFields(sJFL, sRemapConfig)
    End Sub

    ''' <summary>A setting of the company's portal configuration (K-Config.txt); "" without one.</summary>
    Private Function GetPortalConfigSetting(sCompany As String, sSetting As String) As String
        Return pelritoUtils.GetSetting(sSetting, _sPortalConfigFolder & "\" & sCompany & "\K-Config.txt", -1)
    End Function

    ''' <summary>A developer's run: the console runs from a Debug build, as the other Debug checks assume.</summary>
    Private Function isMETesting() As Boolean
        Return getAppPath().Contains("\Debug")
    End Function

    ''' <summary>One JFL line made safe for kmobile: field names holding a space or "-" are quoted.</summary>
    Private Function mkKmobileJSON2(sLine As String) As String
        If ExtractJSONfield("_CLASS", sLine) = "" Then Return sLine
        For Each sFieldName As String In ExtractJSONFieldNames(sLine)
            If Not sFieldName.StartsWith("""") And (sFieldName.Contains(" ") Or sFieldName.Contains("-")) Then
                sLine = sLine.Replace("," & sFieldName & ":", ",""" & sFieldName & """:")
            End If
        Next
        Return sLine
    End Function
#End Region

End Class
