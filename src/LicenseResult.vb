''' <summary>
''' The outcome of an activation or deactivation, with the message the licence dialog shows.
''' </summary>
Public NotInheritable Class LicenseResult
    Public ReadOnly Property Success As Boolean
    Public ReadOnly Property Message As String

    Public Sub New(success As Boolean, message As String)
        Me.Success = success
        Me.Message = message
    End Sub
End Class
