Partial Public Class frmMaster
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.lstActions = New System.Windows.Forms.ListBox()
        Me.chkAutomationOn = New System.Windows.Forms.CheckBox()
        Me.txtProgress = New System.Windows.Forms.TextBox()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.TimerAutomate = New System.Windows.Forms.Timer(Me.components)
        Me.lnkExtras = New System.Windows.Forms.LinkLabel()
        Me.lblEditActions = New System.Windows.Forms.LinkLabel()
        Me.lblRefresh = New System.Windows.Forms.LinkLabel()
        Me.lnkPointCloudUtils = New System.Windows.Forms.LinkLabel()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'chkAutomationOn
        '
        Me.chkAutomationOn.AutoSize = True
        Me.chkAutomationOn.Location = New System.Drawing.Point(12, 9)
        Me.chkAutomationOn.Name = "chkAutomationOn"
        Me.chkAutomationOn.Text = "Automation On"
        '
        'lblRefresh
        '
        Me.lblRefresh.AutoSize = True
        Me.lblRefresh.Location = New System.Drawing.Point(140, 12)
        Me.lblRefresh.Name = "lblRefresh"
        Me.lblRefresh.Text = "Refresh"
        '
        'lblEditActions
        '
        Me.lblEditActions.AutoSize = True
        Me.lblEditActions.Location = New System.Drawing.Point(210, 12)
        Me.lblEditActions.Name = "lblEditActions"
        Me.lblEditActions.Text = "Edit Actions"
        '
        'lnkExtras
        '
        Me.lnkExtras.AutoSize = True
        Me.lnkExtras.Location = New System.Drawing.Point(300, 12)
        Me.lnkExtras.Name = "lnkExtras"
        Me.lnkExtras.Text = "Extras"
        '
        'lnkPointCloudUtils
        '
        Me.lnkPointCloudUtils.AutoSize = True
        Me.lnkPointCloudUtils.Location = New System.Drawing.Point(360, 12)
        Me.lnkPointCloudUtils.Name = "lnkPointCloudUtils"
        Me.lnkPointCloudUtils.Text = "Point Cloud Utils"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(697, 6)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.Text = "Button1"
        '
        'lstActions
        '
        Me.lstActions.IntegralHeight = False
        Me.lstActions.Location = New System.Drawing.Point(12, 36)
        Me.lstActions.Name = "lstActions"
        Me.lstActions.Size = New System.Drawing.Size(760, 250)
        '
        'txtProgress
        '
        Me.txtProgress.Location = New System.Drawing.Point(12, 292)
        Me.txtProgress.Multiline = True
        Me.txtProgress.Name = "txtProgress"
        Me.txtProgress.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtProgress.Size = New System.Drawing.Size(760, 240)
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Location = New System.Drawing.Point(12, 540)
        Me.lblStatus.Name = "lblStatus"
        '
        'TimerAutomate
        '
        Me.TimerAutomate.Interval = 1000
        '
        'frmMaster
        '
        Me.ClientSize = New System.Drawing.Size(784, 561)
        Me.Controls.Add(Me.chkAutomationOn)
        Me.Controls.Add(Me.lblRefresh)
        Me.Controls.Add(Me.lblEditActions)
        Me.Controls.Add(Me.lnkExtras)
        Me.Controls.Add(Me.lnkPointCloudUtils)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.lstActions)
        Me.Controls.Add(Me.txtProgress)
        Me.Controls.Add(Me.lblStatus)
        Me.Name = "frmMaster"
        Me.Text = "MasterConsole"
        AddHandler Me.lstActions.DoubleClick, AddressOf Me.lstActions_DoubleClick
        AddHandler Me.lstActions.SelectedIndexChanged, AddressOf Me.lstActions_SelectedIndexChanged
        AddHandler Me.chkAutomationOn.CheckedChanged, AddressOf Me.chkAutomationOn_CheckedChanged
        AddHandler Me.TimerAutomate.Tick, AddressOf Me.TimerAutomate_Tick
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
