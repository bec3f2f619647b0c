' Stand-in for the Windows Scripting runtime (scrrun.dll): Dictionary and FileSystemObject, which
' CreateObject makes through their ProgIds.

Namespace Scripting

    <ProgId("Scripting.Dictionary")>
    Public Class Dictionary
        Private ReadOnly Items As New Generic.Dictionary(Of Object, Object)()

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public Function Exists(Key As Object) As Boolean
            Return Items.ContainsKey(Key)
        End Function

        Public Sub Add(Key As Object, Item As Object)
            Items.Add(Key, Item)
        End Sub

        ''' <summary>The keys in the order they were added.</summary>
        Public Function Keys() As Object()
            Return Items.Keys.ToArray()
        End Function
    End Class

    <ProgId("Scripting.FileSystemObject")>
    Public Class FileSystemObject
        Public Function BuildPath(Path As String, Name As String) As String
            Return If(Path.EndsWith("\"), Path, Path & "\") & Name
        End Function

        ''' <summary>Collapses the "." and ".." steps of a Windows path.</summary>
        Public Function GetAbsolutePathName(Path As String) As String
            Dim parts As New List(Of String)()
            For Each part In Path.Split("\"c)
                If part = ".." AndAlso parts.Count > 1 Then
                    parts.RemoveAt(parts.Count - 1)
                ElseIf part <> "." AndAlso part <> ".." AndAlso (part <> "" OrElse parts.Count = 0) Then
                    parts.Add(part)
                End If
            Next
            Return String.Join("\", parts)
        End Function
    End Class

End Namespace
