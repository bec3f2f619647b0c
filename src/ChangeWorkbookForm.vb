Public Class ChangeWorkbookForm
    ' Form listing the linked workbooks, to choose the one whose links are changed
    Public SelectedWorkbook As String
    Private Sub OKButton_Click(sender As Object, e As EventArgs) Handles OKButton.Click
        'If a workbook is selected in the WorkbooksListBox, save it,
        'Hide the form to return to ThisAddIn
        If WorkbooksListBox.SelectedIndex <> -1 Then
            SelectedWorkbook = WorkbooksListBox.Items(WorkbooksListBox.SelectedIndex)
            Me.Hide()
        Else
            MessageBox.Show("Please select a workbook.", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub
    Private Sub CancelButton_Click(sender As Object, e As EventArgs) Handles CancelButton.Click
        'Cancel button clicked, hide the form to return to ThisAddIn
        Me.Hide()
    End Sub
End Class
