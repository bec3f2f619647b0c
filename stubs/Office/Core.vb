' Stand-in for Office's core library (office.dll, Microsoft.Office.Core): the file picker, which opens
' WinForms' OpenFileDialog, and the enumerations that Links2 names.
Imports System.Windows.Forms

Namespace Microsoft.Office.Core

    Public Enum MsoFileDialogType
        msoFileDialogFilePicker = 3
    End Enum

    Public Enum RibbonControlSize
        RibbonControlSizeRegular = 0
        RibbonControlSizeLarge = 1
    End Enum

    Public Enum MsoPictureColorType
        msoPictureAutomatic = 1
        msoPictureGrayscale = 2
        msoPictureBlackAndWhite = 3
        msoPictureWatermark = 4
    End Enum

    Public Class FileDialog
        Public Property InitialFileName As String = ""
        Public Property Title As String = ""
        Public Property AllowMultiSelect As Boolean
        Public ReadOnly Property Filters As New FileDialogFilters()
        Public ReadOnly Property SelectedItems As New FileDialogSelectedItems()

        ''' <summary>-1 when the user picked a file and clicked OK, 0 on Cancel, as in Office.</summary>
        Public Function Show() As Integer
            Using picker As New OpenFileDialog() With {.Title = Title, .Multiselect = AllowMultiSelect, .InitialDirectory = InitialFileName.Replace("\", "/"),
                .Filter = String.Join("|", Filters.Items.Select(Function(f) f.Key & "|" & f.Value.Replace(" ", "")))}
                If picker.ShowDialog() <> DialogResult.OK Then Return 0
                SelectedItems.Items.Clear()
                SelectedItems.Items.AddRange(picker.FileNames.Select(Function(n) n.Replace("/", "\")))
                Return -1
            End Using
        End Function
    End Class

    Public Class FileDialogFilters
        Friend ReadOnly Items As New List(Of KeyValuePair(Of String, String))()

        Public Sub Add(Description As String, Extensions As String, Optional Position As Integer = 0)
            Items.Insert(If(Position > 0, Math.Min(Position - 1, Items.Count), Items.Count), New KeyValuePair(Of String, String)(Description, Extensions))
        End Sub

        Public Sub Clear()
            Items.Clear()
        End Sub
    End Class

    Public Class FileDialogSelectedItems
        Friend ReadOnly Items As New List(Of String)()

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        ''' <summary>1-based, as in Office.</summary>
        Default Public ReadOnly Property Item(Index As Integer) As String
            Get
                Return Items(Index - 1)
            End Get
        End Property
    End Class

End Namespace

Namespace Microsoft.Office
    ''' <summary>
    ''' Where Excel's Copy Picture and Word's Paste meet. Office uses the Windows clipboard; under Mono
    ''' an image put on the WinForms clipboard does not come back, so the two stand-ins share this.
    ''' </summary>
    Friend Module PictureClipboard
        Friend Picture As Bitmap
    End Module
End Namespace
