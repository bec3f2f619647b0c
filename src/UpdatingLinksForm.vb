''' <summary>
''' A fixed, centered dialog without a control box or taskbar entry. ShowProgress sets the status
''' label and repaints it immediately.
''' </summary>
Public Class UpdatingLinksForm
    Public Sub New()
        InitializeComponent()
        Me.Text = "Best Link Manager"
        FormBorderStyle = FormBorderStyle.FixedDialog
        ControlBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
    End Sub
    Public Sub ShowProgress(ByVal text As String)
        Label1.Text = text
        Label1.Refresh()
    End Sub
End Class
