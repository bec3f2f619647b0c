' Stand-in for Word's object model (Microsoft.Office.Interop.Word). Word is not rebuilt: a document is
' text in stories (the main text, headers and footers) that holds content controls, fields and inline
' pictures, with only the members that Links2, its host example and its tests call. As in Word, ranges,
' controls and fields follow their own text when text before them is inserted or removed.
Imports System.Text

Namespace Microsoft.Office.Interop.Word

    ''' <summary>
    ''' Models a Word document as a list of stories, one per WdStoryType, created on first request.
    ''' Each story holds a StringBuilder of text, a highlight per character, and lists of controls,
    ''' fields and inline shapes. Every Range, Selection, control and field points at an Anchor that
    ''' its Story tracks through a weak reference. Every text edit goes through Story.Replace, which
    ''' drops objects whose text was removed and shifts the others. Collections filter a story's
    ''' lists to a range and order them by start, and the list they return is a copy that later
    ''' edits do not change.
    ''' </summary>
    Public Enum WdStoryType
        wdMainTextStory = 1
        wdTextFrameStory = 5
        wdEvenPagesHeaderStory = 6
        wdPrimaryHeaderStory = 7
        wdEvenPagesFooterStory = 8
        wdPrimaryFooterStory = 9
        wdFirstPageHeaderStory = 10
        wdFirstPageFooterStory = 11
    End Enum

    Public Enum WdHeaderFooterIndex
        wdHeaderFooterPrimary = 1
        wdHeaderFooterFirstPage = 2
        wdHeaderFooterEvenPages = 3
    End Enum

    Public Enum WdContentControlType
        wdContentControlRichText = 0
        wdContentControlText = 1
        wdContentControlPicture = 2
    End Enum

    Public Enum WdFieldType
        wdFieldEmpty = -1
        wdFieldLink = 56
    End Enum

    Public Enum WdInlineShapeType
        wdInlineShapePicture = 3
    End Enum

    Public Enum WdBorderType
        wdBorderTop = -1
        wdBorderLeft = -2
        wdBorderBottom = -3
        wdBorderRight = -4
    End Enum

    Public Enum WdLineStyle
        wdLineStyleNone = 0
        wdLineStyleSingle = 1
    End Enum

    Public Enum WdLineWidth
        wdLineWidth050pt = 4
        wdLineWidth225pt = 18
    End Enum

    Public Enum WdColor
        wdColorAutomatic = -16777216
        wdColorTurquoise = 13421619
    End Enum

    Public Enum WdColorIndex
        wdAuto = 0
        wdTurquoise = 3
        wdUndefined = 9999999
    End Enum

    Public Enum WdAlertLevel
        wdAlertsNone = 0
        wdAlertsAll = -1
    End Enum

    Public Enum WdDefaultFilePath
        wdDocumentsPath = 0
    End Enum

    Public Class Application
        Public Event WindowBeforeDoubleClick(Sel As Selection, ByRef Cancel As Boolean)

        Public ReadOnly Property Documents As New Documents()
        Public ReadOnly Property Options As New Options()
        ''' <summary>
        ''' DisplayAlerts is only stored here, whereas in Word wdAlertsNone suppresses its prompts
        ''' and messages while code runs.
        ''' </summary>
        Public Property DisplayAlerts As WdAlertLevel = WdAlertLevel.wdAlertsAll

        Public ReadOnly Property ActiveDocument As Document
            Get
                If Documents.Active Is Nothing Then Throw New COMException("This command is not available because no document is open.")
                Return Documents.Active
            End Get
        End Property

        Public ReadOnly Property Selection As Selection
            Get
                Return ActiveDocument.Selection
            End Get
        End Property

        ''' <summary>
        ''' The dialog type is ignored and a new Core.FileDialog is returned on every call, unlike
        ''' Word, whose FileDialog gives a picker of the requested kind.
        ''' </summary>
        Public Function FileDialog(FileDialogType As Core.MsoFileDialogType) As Core.FileDialog
            Return New Core.FileDialog()
        End Function

        Public Sub Activate()
            ' Word's window is the host's own, which is already in front while a command runs.
        End Sub

        ''' <summary>The host calls this on a double-click in the document; returns the handlers' Cancel.</summary>
        Public Function DoubleClick() As Boolean
            Dim cancel As Boolean = False
            RaiseEvent WindowBeforeDoubleClick(Selection, cancel)
            Return cancel
        End Function
    End Class

    Public Class Options
        ''' <summary>
        ''' The Path argument is ignored and the user's Documents folder is always returned, whereas
        ''' Word returns the folder set for the requested kind of file.
        ''' </summary>
        Public ReadOnly Property DefaultFilePath(Path As WdDefaultFilePath) As String
            Get
                Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments).Replace("/", "\")
            End Get
        End Property
    End Class

    Public Class Documents
        Friend Active As Document
        Private count As Integer

        ''' <summary>A new, unsaved document: its Path is empty.</summary>
        Public Function Add() As Document
            count += 1
            Active = New Document("", "Document" & count, "")
            Return Active
        End Function

        ''' <summary>Opens FileName as a document holding the file's plain text (none when it does not exist yet).</summary>
        Public Function Open(FileName As String) As Document
            Dim full As String = FileName.Replace("/", "\")
            Dim cut As Integer = full.LastIndexOf("\")
            ' A file that does not exist gives an empty document here, whereas Word's Open raises
            ' an error.
            Active = New Document(full.Substring(0, Math.Max(cut, 0)), full.Substring(cut + 1), If(IO.File.Exists(FileName), IO.File.ReadAllText(FileName), ""))
            Return Active
        End Function
    End Class

    Public Class Document
        Friend ReadOnly Stories As New List(Of Story)()
        Friend Selection As Selection

        Public ReadOnly Property Path As String
        Public ReadOnly Property Name As String

        Friend Sub New(folder As String, name As String, text As String)
            Path = folder
            Me.Name = name
            Dim main As Story = GetStory(WdStoryType.wdMainTextStory)
            main.Replace(0, 0, text, Nothing)
            Selection = New Selection(main, main.Track(0, 0))
        End Sub

        Friend Function GetStory(type As WdStoryType) As Story
            Dim found As Story = Stories.FirstOrDefault(Function(s) s.Type = type)
            If found Is Nothing Then
                found = New Story(Me, type)
                Stories.Add(found)
            End If
            Return found
        End Function

        Public ReadOnly Property Content As Range
            Get
                Return GetStory(WdStoryType.wdMainTextStory).Whole()
            End Get
        End Property

        Public Function Range(Start As Integer, [End] As Integer) As Range
            Dim main As Story = GetStory(WdStoryType.wdMainTextStory)
            Return New Range(main, main.Track(Start, [End]))
        End Function

        ''' <summary>Only the main text's controls, as in Word; a header's are reached through its range.</summary>
        Public ReadOnly Property ContentControls As ContentControls
            Get
                Return Content.ContentControls
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return Content.Fields
            End Get
        End Property

        Public ReadOnly Property Sections As New Sections(Me)

        Public ReadOnly Property StoryRanges As StoryRanges
            Get
                Return New StoryRanges(Stories.Select(Function(s) s.Whole()))
            End Get
        End Property
    End Class

    ''' <summary>A start and end in a story that follow its text as it is edited.</summary>
    Friend NotInheritable Class Anchor
        Friend Start As Integer
        Friend [End] As Integer
    End Class

    Friend NotInheritable Class Story
        Friend ReadOnly Document As Document
        Friend ReadOnly Type As WdStoryType
        Friend ReadOnly Text As New StringBuilder()
        Friend ReadOnly Highlights As New List(Of WdColorIndex)()
        Friend ReadOnly Controls As New List(Of ContentControl)()
        Friend ReadOnly Fields As New List(Of Field)()
        Friend ReadOnly Shapes As New List(Of InlineShape)()
        Private ReadOnly Anchors As New List(Of WeakReference(Of Anchor))()

        Friend Sub New(document As Document, type As WdStoryType)
            Me.Document = document
            Me.Type = type
        End Sub

        Friend Function Track(start As Integer, [end] As Integer) As Anchor
            Dim a As New Anchor With {.Start = start, .End = [end]}
            Anchors.Add(New WeakReference(Of Anchor)(a))
            Return a
        End Function

        Friend Function Whole() As Range
            Return New Range(Me, Track(0, Text.Length))
        End Function

        ''' <summary>
        ''' Replaces the text from p to q, written through owner. What lay inside goes with it, but
        ''' the owner, and a control or range that held exactly that text, keep the new text. Other
        ''' positions from q on move by the change in length.
        ''' </summary>
        Friend Sub Replace(p As Integer, q As Integer, newText As String, owner As Anchor)
            Dim delta As Integer = newText.Length - (q - p)
            Dim mark As WdColorIndex = If(q > p, Highlights(p), WdColorIndex.wdAuto)
            Text.Remove(p, q - p).Insert(p, newText)
            Highlights.RemoveRange(p, q - p)
            Highlights.InsertRange(p, Enumerable.Repeat(mark, newText.Length))

            Dim inside = Function(s As Integer, e As Integer) q > p AndAlso s >= p AndAlso e <= q
            Fields.RemoveAll(Function(f) inside(f.CodeAt.Start - 1, f.ResultAt.End + 1))
            Shapes.RemoveAll(Function(s) inside(s.At.Start, s.At.End))
            Controls.RemoveAll(Function(c) inside(c.At.Start, c.At.End) AndAlso Not (c.At.Start = p AndAlso c.At.End = q))

            Anchors.RemoveAll(Function(w) Not w.TryGetTarget(Nothing))
            For Each w In Anchors
                Dim a As Anchor = Nothing
                If Not w.TryGetTarget(a) Then Continue For
                If a Is owner OrElse (a.Start = p AndAlso a.End = q AndAlso q > p) Then
                    a.End = p + newText.Length
                Else
                    a.Start = If(a.Start < p, a.Start, If(a.Start >= q, a.Start + delta, p))
                    a.End = Math.Max(a.Start, If(a.End <= p, a.End, If(a.End >= q, a.End + delta, p)))
                End If
            Next
        End Sub
    End Class

    Public Class Selection
        Friend ReadOnly Story As Story
        Friend ReadOnly At As Anchor

        Friend Sub New(story As Story, at As Anchor)
            Me.Story = story
            Me.At = at
        End Sub

        Public ReadOnly Property Range As Range
            Get
                Return New Range(Story, Story.Track(At.Start, At.End))
            End Get
        End Property
    End Class

    Public Class Range
        Friend ReadOnly Story As Story
        Friend ReadOnly At As Anchor

        Friend Sub New(story As Story, at As Anchor)
            Me.Story = story
            Me.At = at
        End Sub

        Public ReadOnly Property Start As Integer
            Get
                Return At.Start
            End Get
        End Property

        Public ReadOnly Property [End] As Integer
            Get
                Return At.End
            End Get
        End Property

        Public Property Text As String
            Get
                Return Story.Text.ToString(At.Start, At.End - At.Start)
            End Get
            Set(value As String)
                Story.Replace(At.Start, At.End, If(value, ""), At)
            End Set
        End Property

        Public ReadOnly Property StoryType As WdStoryType
            Get
                Return Story.Type
            End Get
        End Property

        ''' <summary>Each story here is the only one of its type, so there is no next one.</summary>
        Public ReadOnly Property NextStoryRange As Range
            Get
                Return Nothing
            End Get
        End Property

        Public Function InStory(Range As Range) As Boolean
            Return Story Is Range.Story
        End Function

        Public Function InRange(Range As Range) As Boolean
            Return InStory(Range) AndAlso Range.Holds(At)
        End Function

        Friend Function Holds(a As Anchor) As Boolean
            Return a.Start >= At.Start AndAlso a.End <= At.End
        End Function

        Public ReadOnly Property ContentControls As ContentControls
            Get
                Return New ContentControls(Me, Story.Controls.Where(Function(c) Holds(c.At)).OrderBy(Function(c) c.At.Start))
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Story.Fields.Where(Function(f) Holds(f.CodeAt) AndAlso Holds(f.ResultAt)).OrderBy(Function(f) f.CodeAt.Start))
            End Get
        End Property

        Public ReadOnly Property InlineShapes As InlineShapes
            Get
                Return New InlineShapes(Story.Shapes.Where(Function(s) Holds(s.At)).OrderBy(Function(s) s.At.Start))
            End Get
        End Property

        ''' <summary>The highlight of every character, or wdUndefined when they differ.</summary>
        Public Property HighlightColorIndex As WdColorIndex
            Get
                Dim marks = Story.Highlights.Skip(At.Start).Take(At.End - At.Start).Distinct().ToList()
                Return If(marks.Count = 1, marks(0), If(marks.Count = 0, WdColorIndex.wdAuto, WdColorIndex.wdUndefined))
            End Get
            Set(value As WdColorIndex)
                For i As Integer = At.Start To At.End - 1
                    Story.Highlights(i) = value
                Next
            End Set
        End Property

        ''' <summary>Replaces the range with the picture on the clipboard, as one inline shape.</summary>
        Public Sub Paste()
            If PictureClipboard.Picture Is Nothing Then Throw New COMException("The clipboard is empty.")
            Story.Replace(At.Start, At.End, ChrW(1), At)
            Story.Shapes.Add(New InlineShape(Story.Track(At.Start, At.Start + 1), PictureClipboard.Picture))
        End Sub

        Public Sub [Select]()
            Story.Document.Selection = New Selection(Story, Story.Track(At.Start, At.End))
        End Sub
    End Class

    ''' <summary>A read-only, 1-based list as Word's collections are.</summary>
    Public MustInherit Class ObjectList(Of T)
        Implements IEnumerable(Of T)

        Friend ReadOnly Items As List(Of T)

        Friend Sub New(items As IEnumerable(Of T))
            Me.Items = items.ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As T
            Get
                ' An index out of range throws List's ArgumentOutOfRangeException here, whereas
                ' Word's collections raise a COMException.
                Return Items(Index - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return Items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class ContentControls
        Inherits ObjectList(Of ContentControl)

        Private ReadOnly Parent As Range

        Friend Sub New(parent As Range, items As IEnumerable(Of ContentControl))
            MyBase.New(items)
            Me.Parent = parent
        End Sub

        ''' <summary>Adds a control around Range (the selection when omitted), in Range's story.</summary>
        Public Function Add(Optional Type As WdContentControlType = WdContentControlType.wdContentControlRichText, Optional Range As Range = Nothing) As ContentControl
            If Range Is Nothing Then Range = Parent.Story.Document.Selection.Range
            Dim control As New ContentControl(Range.Story, Range.Story.Track(Range.Start, Range.End), Type)
            Range.Story.Controls.Add(control)
            Return control
        End Function
    End Class

    Public Class ContentControl
        Friend ReadOnly Story As Story
        Friend ReadOnly At As Anchor

        Friend Sub New(story As Story, at As Anchor, type As WdContentControlType)
            Me.Story = story
            Me.At = at
            Me.Type = type
        End Sub

        Public ReadOnly Property Type As WdContentControlType
        Public Property Title As String = ""
        Public Property Tag As String = ""
        Public Property LockContentControl As Boolean

        Public ReadOnly Property Range As Range
            Get
                Return New Range(Story, At)
            End Get
        End Property

        ''' <summary>Removes the control; its text stays unless DeleteContents. A locked control refuses.</summary>
        Public Sub Delete(Optional DeleteContents As Boolean = False)
            If LockContentControl Then Throw New COMException("This content control is locked and cannot be deleted.")
            If DeleteContents Then Story.Replace(At.Start, At.End, "", At)
            Story.Controls.Remove(Me)
        End Sub
    End Class

    Public Class Fields
        Inherits ObjectList(Of Field)

        Friend Sub New(items As IEnumerable(Of Field))
            MyBase.New(items)
        End Sub

        ''' <summary>Puts a field in place of Range: its code is the type's keyword and Text, its result empty.</summary>
        Public Function Add(Range As Range, Optional Type As WdFieldType = WdFieldType.wdFieldEmpty, Optional Text As String = "", Optional PreserveFormatting As Boolean = True) As Field
            ' PreserveFormatting is ignored here, whereas Word adds a \* MERGEFORMAT switch to the
            ' field code when it is True.
            Dim code As String = " " & If(Type = WdFieldType.wdFieldLink, "LINK ", "") & Text & " "
            Dim p As Integer = Range.Start
            Range.Story.Replace(p, Range.End, ChrW(19) & code & ChrW(20) & ChrW(21), Range.At)
            Dim field As New Field(Range.Story, Range.Story.Track(p + 1, p + 1 + code.Length), Range.Story.Track(p + 2 + code.Length, p + 2 + code.Length))
            Range.Story.Fields.Add(field)
            Return field
        End Function
    End Class

    ''' <summary>A field is its begin mark, code, separator, result and end mark.</summary>
    Public Class Field
        Friend ReadOnly Story As Story
        Friend ReadOnly CodeAt As Anchor
        Friend ReadOnly ResultAt As Anchor

        Friend Sub New(story As Story, codeAt As Anchor, resultAt As Anchor)
            Me.Story = story
            Me.CodeAt = codeAt
            Me.ResultAt = resultAt
        End Sub

        Public ReadOnly Property Code As Range
            Get
                Return New Range(Story, CodeAt)
            End Get
        End Property

        Public ReadOnly Property Result As Range
            Get
                Return New Range(Story, ResultAt)
            End Get
        End Property

        Public ReadOnly Property Type As WdFieldType
            Get
                ' Only a LINK code is recognised, and any other code reports wdFieldEmpty, whereas
                ' Word gives the type that matches the field's keyword.
                Return If(Code.Text.Trim().Split(" "c)(0).ToUpperInvariant() = "LINK", WdFieldType.wdFieldLink, WdFieldType.wdFieldEmpty)
            End Get
        End Property

        Public Sub Delete()
            Story.Replace(CodeAt.Start - 1, ResultAt.End + 1, "", Nothing)
        End Sub
    End Class

    Public Class InlineShapes
        Inherits ObjectList(Of InlineShape)

        Friend Sub New(items As IEnumerable(Of InlineShape))
            MyBase.New(items)
        End Sub
    End Class

    Public Class InlineShape
        Friend ReadOnly At As Anchor
        Friend ReadOnly Picture As Bitmap

        Friend Sub New(at As Anchor, picture As Bitmap)
            Me.At = at
            Me.Picture = picture
        End Sub

        Public ReadOnly Property Type As WdInlineShapeType = WdInlineShapeType.wdInlineShapePicture
        Public ReadOnly Property PictureFormat As New PictureFormat()
        Public ReadOnly Property Borders As New Borders()
    End Class

    Public Class PictureFormat
        Public Property ColorType As Core.MsoPictureColorType = Core.MsoPictureColorType.msoPictureAutomatic
    End Class

    Public Class Borders
        Private ReadOnly Sides As Dictionary(Of WdBorderType, Border) = [Enum].GetValues(GetType(WdBorderType)).Cast(Of WdBorderType)().ToDictionary(Function(t) t, Function(t) New Border())

        Default Public ReadOnly Property Item(Index As WdBorderType) As Border
            Get
                Return Sides(Index)
            End Get
        End Property

        ''' <summary>True (-1) while any side has a line; setting it draws or clears all four sides.</summary>
        Public Property Enable As Integer
            Get
                Return If(Sides.Values.Any(Function(b) b.LineStyle <> WdLineStyle.wdLineStyleNone), -1, 0)
            End Get
            Set(value As Integer)
                For Each side In Sides.Values
                    side.LineStyle = If(value = 0, WdLineStyle.wdLineStyleNone, WdLineStyle.wdLineStyleSingle)
                Next
            End Set
        End Property
    End Class

    Public Class Border
        Public Property LineStyle As WdLineStyle = WdLineStyle.wdLineStyleNone
        Public Property LineWidth As WdLineWidth = WdLineWidth.wdLineWidth050pt
        Public Property Color As WdColor = WdColor.wdColorAutomatic
    End Class

    Public Class Sections
        Inherits ObjectList(Of Section)

        Friend Sub New(document As Document)
            MyBase.New({New Section(document)})
        End Sub
    End Class

    ''' <summary>The document's one section, with its own headers and footers.</summary>
    Public Class Section
        Public ReadOnly Property Headers As HeadersFooters
        Public ReadOnly Property Footers As HeadersFooters

        Friend Sub New(document As Document)
            Headers = New HeadersFooters(document, {WdStoryType.wdPrimaryHeaderStory, WdStoryType.wdFirstPageHeaderStory, WdStoryType.wdEvenPagesHeaderStory})
            Footers = New HeadersFooters(document, {WdStoryType.wdPrimaryFooterStory, WdStoryType.wdFirstPageFooterStory, WdStoryType.wdEvenPagesFooterStory})
        End Sub
    End Class

    Public Class HeadersFooters
        Private ReadOnly Document As Document
        Private ReadOnly Types As WdStoryType()

        Friend Sub New(document As Document, types As WdStoryType())
            Me.Document = document
            Me.Types = types
        End Sub

        Default Public ReadOnly Property Item(Index As WdHeaderFooterIndex) As HeaderFooter
            Get
                Return New HeaderFooter(Document, Types(Index - 1), Index = WdHeaderFooterIndex.wdHeaderFooterPrimary)
            End Get
        End Property
    End Class

    ''' <summary>Only the primary header and footer exist: the section has no different first or even pages.</summary>
    Public Class HeaderFooter
        Private ReadOnly Document As Document
        Private ReadOnly Type As WdStoryType

        Friend Sub New(document As Document, type As WdStoryType, exists As Boolean)
            Me.Document = document
            Me.Type = type
            Me.Exists = exists
        End Sub

        Public ReadOnly Property Exists As Boolean
        Public ReadOnly Property LinkToPrevious As Boolean = False

        Public ReadOnly Property Range As Range
            Get
                Return Document.GetStory(Type).Whole()
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The index is a 1-based position, in the order the document's stories were first asked for,
    ''' whereas Word's StoryRanges is indexed by WdStoryType.
    ''' </summary>
    Public Class StoryRanges
        Inherits ObjectList(Of Range)

        Friend Sub New(items As IEnumerable(Of Range))
            MyBase.New(items)
        End Sub
    End Class

End Namespace
