Public Class SelectRangeForm
    ' Form providing setting to select one range from the list
    Public SelectedRange As String
    Private Sub OKButton_Click(sender As Object, e As EventArgs) Handles OKButton.Click
        'If a range is selected in the RangesListBox, save it,
        'Hide the form to return to ThisAddIn
        If RangesListBox.SelectedIndex <> -1 Then
            ' Items holds Objects, so the chosen item is converted to String here; SelectedRange
            ' changes only when a row is picked.
            SelectedRange = RangesListBox.Items(RangesListBox.SelectedIndex)
            Me.Hide()
        Else
            MessageBox.Show("Please select a range.", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub
    ''' <summary>
    ''' Cancel leaves SelectedRange unchanged, so a value from an earlier OK can remain.
    ''' </summary>
    Private Sub CancelButton_Click(sender As Object, e As EventArgs) Handles CancelButton.Click
        'Cancel button clicked, hide the form to return to ThisAddIn
        Me.Hide()
    End Sub
End Class
