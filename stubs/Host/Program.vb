' Stand-in for Word as the add-in's host: opens the document named on the command line, loads the
' add-in through the VSTO runtime stand-in's loader, and shows the add-in's ribbon tab above the
' document's text. The caret and selection in the text are Word's Selection; a double-click raises
' WindowBeforeDoubleClick; closing the window shuts the add-in down.
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Tools
Imports Microsoft.Office.Tools.Ribbon

Module Program
    Private ReadOnly Word As New Word.Application()
    Private ReadOnly Page As New TextBox() With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill, .HideSelection = False}

    <STAThread>
    Sub Main(args As String())
        Application.EnableVisualStyles()
        Dim document As Word.Document = Word.Documents.Open(IO.Path.GetFullPath(args(0)))
        Dim addIn As AddInLoader = AddInLoader.Load(Reflection.Assembly.Load("Links2"), Word)

        Dim window As New Form() With {.Text = document.Name & " - Word (host example)", .Width = 1100, .Height = 600}
        Dim ribbon As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True}
        For Each ribbonTab In addIn.Ribbons.SelectMany(Function(r) r.Tabs)
            ribbon.Controls.Add(New Label() With {.Text = ribbonTab.Label, .AutoSize = True, .Font = New Drawing.Font(window.Font, Drawing.FontStyle.Bold)})
            For Each group In ribbonTab.Groups
                Dim box As New GroupBox() With {.Text = group.Label, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink}
                Dim buttons As New FlowLayoutPanel() With {.AutoSize = True, .Dock = DockStyle.Fill}
                For Each button As RibbonButton In group.Items
                    Dim clicked = button
                    Dim shown As New Button() With {.Text = button.Label.Trim(), .AutoSize = True}
                    AddHandler shown.Click, Sub() Run(AddressOf clicked.PerformClick)
                    buttons.Controls.Add(shown)
                Next
                box.Controls.Add(buttons)
                ribbon.Controls.Add(box)
            Next
        Next
        AddHandler Page.DoubleClick, Sub() Run(Sub() Word.DoubleClick())
        window.Controls.Add(Page)
        window.Controls.Add(ribbon)
        AddHandler window.FormClosed, Sub() addIn.Unload()
        Show()
        Application.Run(window)
    End Sub

    ''' <summary>Hands the text box's selection to Word, runs the action, then shows the document again.</summary>
    Private Sub Run(action As Action)
        Word.ActiveDocument.Range(Page.SelectionStart, Page.SelectionStart + Page.SelectionLength).Select()
        action()
        Show()
    End Sub

    Private Sub Show()
        Page.Text = Word.ActiveDocument.Content.Text
        Dim selected As Word.Range = Word.Selection.Range
        Page.Select(Math.Min(selected.Start, Page.TextLength), Math.Max(0, selected.End - selected.Start))
    End Sub
End Module
