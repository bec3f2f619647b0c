Partial Class LicenseForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly lblHeading As New Label
    Private ReadOnly lblDetails As New Label
    Private ReadOnly txtKey As New TextBox
    Private WithEvents btnPrimary As New Button
    Private WithEvents btnClose As New Button
    Private WithEvents lnkBuy As New LinkLabel
    Private ReadOnly lblStatus As New Label
End Class
