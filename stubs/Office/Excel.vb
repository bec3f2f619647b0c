' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel). Excel is not rebuilt:
' Workbooks.Open reads the real .xlsx with ClosedXML (sheets, cell values and text, workbook- and
' sheet-scoped names), with only the members that Links2 calls.
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlPictureAppearance
        xlScreen = 1
    End Enum

    Public Enum XlCopyPictureFormat
        xlPicture = -4147
    End Enum

    <ProgId("Excel.Application")>
    Public Class Application
        ''' <summary>
        ''' Stand-in only: True while a user is editing a cell. Excel then rejects calls, which COM
        ''' reports as RPC_E_CALL_REJECTED once the message filter stops retrying.
        ''' </summary>
        Public Shared Property EditingCell As Boolean

        Friend Active As Workbook

        Public Sub New()
            Workbooks = New Workbooks(Me)
        End Sub

        Public ReadOnly Property Workbooks As Workbooks
        Public Property Visible As Boolean

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return Active
            End Get
        End Property

        ''' <summary>The selection on the active sheet of the active workbook.</summary>
        Public ReadOnly Property Selection As Object
            Get
                Return Active?.ActiveSheet.Selection
            End Get
        End Property

        Public ReadOnly Property Caption As String
            Get
                Return If(Active Is Nothing, "Excel", Active.Name & " - Excel")
            End Get
        End Property
    End Class

    Public Class Workbooks
        Implements IEnumerable

        Private ReadOnly App As Application
        Private ReadOnly Items As New List(Of Workbook)()

        Friend Sub New(app As Application)
            Me.App = app
        End Sub

        Public Function Open(Filename As String) As Workbook
            If Application.EditingCell Then Throw New COMException("Call was rejected by callee.", &H80010001)
            ' Each call adds a new Workbook, even for a file already in the list, whereas Excel
            ' never keeps two open workbooks with the same name.
            Dim book As New Workbook(App, Filename.Replace("/", "\"), New XLWorkbook(Filename))
            Items.Add(book)
            App.Active = book
            Return book
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    Public Class Workbook
        Friend ActiveSheet As Worksheet

        Friend Sub New(app As Application, fullName As String, book As XLWorkbook)
            Application = app
            Me.FullName = fullName
            Worksheets = New Sheets(book.Worksheets.Select(Function(s) New Worksheet(Me, s)))
            ActiveSheet = If(Worksheets.Items.FirstOrDefault(Function(s) s.Sheet.TabActive), Worksheets.Items(0))
            ' Excel lists the workbook's names and every sheet's together.
            Dim own = book.NamedRanges.Select(Function(n) New Name(n.Name, Me, ToRange(n)))
            Names = New Names(own.Concat(Worksheets.Items.SelectMany(Function(s) s.Names.Items)))
        End Sub

        Friend Function ToRange(name As IXLNamedRange) As Range
            Dim cells As IXLRange = name.Ranges.FirstOrDefault()
            Return If(cells Is Nothing, Nothing, New Range(Worksheets(cells.Worksheet.Name), cells))
        End Function

        Public ReadOnly Property Application As Application
        Public ReadOnly Property FullName As String
        Public ReadOnly Property Worksheets As Sheets
        Public ReadOnly Property Names As Names
        Public ReadOnly Property Windows As New Windows()

        Public ReadOnly Property Name As String
            Get
                Return FullName.Substring(FullName.LastIndexOf("\") + 1)
            End Get
        End Property

        Public Sub Activate()
            Application.Active = Me
        End Sub
    End Class

    ''' <summary>An opened workbook has one window.</summary>
    Public Class Windows
        ''' <summary>
        ''' Fixed at 1 here; in Excel the count rises when more windows are opened on the workbook.
        ''' </summary>
        Public ReadOnly Property Count As Integer = 1
    End Class

    Public Class Sheets
        Friend ReadOnly Items As List(Of Worksheet)

        Friend Sub New(items As IEnumerable(Of Worksheet))
            Me.Items = items.ToList()
        End Sub

        ''' <summary>A sheet by its name.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Worksheet
            Get
                ' Index is always read as a name through CStr, so 1 looks for a sheet named "1";
                ' Excel's Sheets also takes a 1-based position.
                Dim found As Worksheet = Items.FirstOrDefault(Function(s) s.Name = CStr(Index))
                If found Is Nothing Then Throw New COMException("Subscript out of range", &H8002000B)
                Return found
            End Get
        End Property
    End Class

    Public Class Worksheet
        Friend ReadOnly Sheet As IXLWorksheet
        Friend Selection As Range

        Friend Sub New(book As Workbook, sheet As IXLWorksheet)
            Parent = book
            Me.Sheet = sheet
            Selection = New Range(Me, If(sheet.ActiveCell, sheet.Cell(1, 1)).AsRange())
            Dim prefix As String = If(sheet.Name.All(Function(c) Char.IsLetterOrDigit(c) OrElse c = "_"c), sheet.Name, "'" & sheet.Name & "'") & "!"
            Names = New Names(sheet.NamedRanges.Select(Function(n) New Name(prefix & n.Name, Me, New Range(Me, n.Ranges.First()))))
        End Sub

        Public ReadOnly Property Parent As Workbook
        Public ReadOnly Property Names As Names

        Public ReadOnly Property Name As String
            Get
                Return Sheet.Name
            End Get
        End Property

        Public Sub Activate()
            Parent.ActiveSheet = Me
            Parent.Activate()
        End Sub
    End Class

    Public Class Names
        Implements IEnumerable

        Friend ReadOnly Items As List(Of Name)

        Friend Sub New(items As IEnumerable(Of Name))
            Me.Items = items.ToList()
        End Sub

        ''' <summary>Takes "Total", "Sheet1!Total" and "'Sheet1'!Total", as Excel does.</summary>
        Public Function Item(Index As Object) As Name
            Dim wanted As String = CStr(Index)
            Dim bare As String = wanted.Substring(wanted.LastIndexOf("!") + 1)
            Dim sheet As String = If(wanted.Contains("!"), wanted.Substring(0, wanted.LastIndexOf("!")).Trim("'"c), Nothing)
            ' A number is likewise turned into text and matched as a name, whereas Excel's
            ' Names.Item also takes a 1-based position.
            Dim found As Name = If(Items.FirstOrDefault(Function(n) n.Name = wanted), Items.FirstOrDefault(Function(n) n.BareName = bare AndAlso (sheet Is Nothing OrElse (TypeOf n.Parent Is Worksheet AndAlso n.Parent.Name = sheet))))
            If found Is Nothing Then Throw New COMException("The name " & wanted & " is not defined.", &H800A03EC)
            Return found
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    Public Class Name
        Private ReadOnly Target As Range

        Friend Sub New(name As String, parent As Object, target As Range)
            Me.Name = name
            Me.Parent = parent
            Me.Target = target
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Parent As Object

        Friend ReadOnly Property BareName As String
            Get
                Return Name.Substring(Name.LastIndexOf("!") + 1)
            End Get
        End Property

        Public ReadOnly Property RefersToRange As Range
            Get
                If Target Is Nothing Then Throw New COMException("The name " & Name & " does not refer to cells.", &H800A03EC)
                Return Target
            End Get
        End Property
    End Class

    Public Class Range
        Private ReadOnly Area As IXLRange

        Friend Sub New(sheet As Worksheet, area As IXLRange)
            Worksheet = sheet
            Me.Area = area
        End Sub

        Public ReadOnly Property Worksheet As Worksheet

        Public ReadOnly Property Application As Application
            Get
                Return Worksheet.Parent.Application
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Area.RowCount() * Area.ColumnCount()
            End Get
        End Property

        Public ReadOnly Property Address As String
            Get
                Return If(Count = 1, Area.FirstCell().Address.ToStringFixed(), Area.RangeAddress.ToStringFixed())
            End Get
        End Property

        ''' <summary>The first cell's text as Excel shows it.</summary>
        Public ReadOnly Property Text As String
            Get
                Return Shown(Area.FirstCell())
            End Get
        End Property

        ''' <summary>
        ''' The cell's value in its number format. ClosedXML's GetFormattedString needs an ExcelNumberFormat
        ''' that no registry serves (it silently gives the raw value), so the format is applied here.
        ''' </summary>
        Private Shared Function Shown(cell As IXLCell) As String
            Dim style As IXLNumberFormat = cell.Style.NumberFormat
            Dim code As String = Nothing
            If style.Format <> "" Then code = style.Format Else BuiltInFormats.TryGetValue(style.NumberFormatId, code)
            Return If(cell.IsEmpty(), "", New ExcelNumberFormat.NumberFormat(If(code, "General")).Format(cell.Value, Globalization.CultureInfo.CurrentCulture, False))
        End Function

        ''' <summary>The codes of Excel's built-in number formats (ECMA-376), by their ids.</summary>
        Private Shared ReadOnly BuiltInFormats As New Dictionary(Of Integer, String) From {
            {1, "0"}, {2, "0.00"}, {3, "#,##0"}, {4, "#,##0.00"}, {9, "0%"}, {10, "0.00%"}, {11, "0.00E+00"},
            {14, "m/d/yyyy"}, {15, "d-mmm-yy"}, {16, "d-mmm"}, {17, "mmm-yy"}, {18, "h:mm AM/PM"},
            {19, "h:mm:ss AM/PM"}, {20, "h:mm"}, {21, "h:mm:ss"}, {22, "m/d/yyyy h:mm"}, {49, "@"}}

        ''' <summary>The first cell's value: a Date for a date cell, Nothing when empty.</summary>
        Public ReadOnly Property Value As Object
            Get
                Dim cell As IXLCell = Area.FirstCell()
                ' For a block of several cells Excel's Value gives a two-dimensional array of all
                ' their values; here only the first cell's value comes back.
                Return If(cell.IsEmpty(), Nothing, cell.Value)
            End Get
        End Property

        ''' <summary>Selects the cells; as in Excel, only on the active sheet.</summary>
        Public Sub [Select]()
            If Worksheet.Parent.ActiveSheet IsNot Worksheet Then Throw New COMException("Select method of Range class failed", &H800A03EC)
            Worksheet.Selection = Me
        End Sub

        ''' <summary>Puts a picture of the cells, drawn as a grid of their text, on the clipboard.</summary>
        Public Sub CopyPicture(Optional Appearance As XlPictureAppearance = XlPictureAppearance.xlScreen, Optional Format As XlCopyPictureFormat = XlCopyPictureFormat.xlPicture)
            ' Appearance and Format are ignored, so the result is always this text grid; Excel
            ' uses them to choose between the screen and printed look and between a picture and a
            ' bitmap.
            Const CellWidth As Integer = 80, CellHeight As Integer = 20
            Dim picture As New Bitmap(Area.ColumnCount() * CellWidth + 1, Area.RowCount() * CellHeight + 1)
            Using g = Graphics.FromImage(picture), font As New Font(FontFamily.GenericSansSerif, 9)
                g.Clear(Color.White)
                For Each cell In Area.Cells(False)
                    Dim box As New Rectangle((cell.Address.ColumnNumber - Area.RangeAddress.FirstAddress.ColumnNumber) * CellWidth, (cell.Address.RowNumber - Area.RangeAddress.FirstAddress.RowNumber) * CellHeight, CellWidth, CellHeight)
                    g.DrawRectangle(Pens.LightGray, box)
                    g.DrawString(Shown(cell), font, Brushes.Black, box)
                Next
            End Using
            PictureClipboard.Picture = picture
        End Sub
    End Class

End Namespace
