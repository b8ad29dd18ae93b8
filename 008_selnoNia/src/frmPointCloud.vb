''' <summary>
''' The point-cloud tool form that frmMaster's lnkPointCloudUtils opens. Nothing calls a member of its own.
''' </summary>
Public Class frmPointCloud
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Text = "Point Cloud Utils"
    End Sub
End Class
