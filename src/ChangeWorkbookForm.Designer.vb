<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ChangeWorkbookForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Label1 = New Label()
        WorkbooksListBox = New ListBox()
        OKButton = New Button()
        CancelButton = New Button()
        SuspendLayout()
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(29, 23)
        Label1.Name = "Label1"
        Label1.Size = New Size(141, 16)
        Label1.TabIndex = 0
        Label1.Text = "Please select the workbook to change:"
        ' 
        ' WorkbooksListBox
        ' 
        WorkbooksListBox.FormattingEnabled = True
        WorkbooksListBox.ItemHeight = 16
        WorkbooksListBox.Location = New Point(32, 54)
        WorkbooksListBox.Name = "WorkbooksListBox"
        WorkbooksListBox.Size = New Size(669, 308)
        WorkbooksListBox.TabIndex = 1
        ' 
        ' OKButton
        ' 
        OKButton.DialogResult = DialogResult.OK
        OKButton.Location = New Point(465, 386)
        OKButton.Name = "OKButton"
        OKButton.Size = New Size(115, 41)
        OKButton.TabIndex = 2
        OKButton.Text = "OK"
        OKButton.UseVisualStyleBackColor = True
        ' 
        ' CancelButton
        ' 
        CancelButton.DialogResult = DialogResult.Cancel
        CancelButton.Location = New Point(586, 386)
        CancelButton.Name = "CancelButton"
        CancelButton.Size = New Size(115, 41)
        CancelButton.TabIndex = 3
        CancelButton.Text = "Cancel"
        CancelButton.UseVisualStyleBackColor = True
        ' 
        ' ChangeWorkbookForm
        ' 
        AutoScaleDimensions = New SizeF(8F, 16F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(736, 450)
        Controls.Add(CancelButton)
        Controls.Add(OKButton)
        Controls.Add(WorkbooksListBox)
        Controls.Add(Label1)
        Name = "ChangeWorkbookForm"
        Text = "ChangeWorkbookForm"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents WorkbooksListBox As ListBox
    Friend WithEvents OKButton As Button
    Friend WithEvents CancelButton As Button
End Class
