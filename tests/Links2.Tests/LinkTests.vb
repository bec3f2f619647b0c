Imports Microsoft.Office.Core

''' <summary>
''' Runs the add-in's commands on Word document objects and on workbooks written for each test, then
''' checks link titles, texts, tags, pictures and the messages shown. A command that opens dialogs
''' runs inside Dialogs.Answer, which answers each dialog in turn and returns what each one said.
''' Every answer passed must be used, because Answer asserts that none is left, while any extra
''' dialog is simply closed. Positions given to Range count characters in the main text, and links
''' stay on their own text as commands rewrite the text around them.
''' </summary>
Public Class LinkTests
    ''' <summary>A document "Sales: [Total link] and [Table picture link]", with the workbook written.</summary>
    Private Function TextAndPictureLinks(ByRef total As Word.ContentControl, ByRef table As Word.ContentControl) As Word.Document
        ' "Sales: " is 7 characters long, so position 7 falls between the two spaces and
        ' Content.End, at 12, falls after " and ".
        Dim document = NewDocument("Sales:  and ")
        WriteBook()
        total = AddLink(document.Range(7, 7), Title("Total"))
        table = AddLink(document.Range(document.Content.End, document.Content.End), Title("Table"), WdContentControlType.wdContentControlPicture, "")
        ' Only the picture link is filled here, so it already holds one inline shape when a test
        ' starts; the reset and highlight tests rely on that shape.
        AddIn.UpdateContentControl(table)
        Return document
    End Function

    <Fact>
    Public Sub InsertPutsTextAndPictureLinksAtTheCursor()
        Dim document = NewDocument("Sales: ")
        Dim book As String = WriteBook()
        document.Range(7, 7).Select()

        Answer(AddressOf AddIn.InsertLinkButtonClick, PickFile(book), Choose("Total:Workbook"))
        Answer(AddressOf AddIn.InsertLinkButtonClick, PickFile(book), Choose("Table:Workbook"))

        ' These collections are 1-based and ordered by start, so the asserts also check that the
        ' table link lies after the total link.
        Dim total As Word.ContentControl = document.ContentControls(1)
        Assert.Equal((Title("Total"), WdContentControlType.wdContentControlText, "1,234.50"), (total.Title, total.Type, total.Range.Text))
        Dim table As Word.ContentControl = document.ContentControls(2)
        Assert.Equal((Title("Table"), WdContentControlType.wdContentControlPicture, 1), (table.Title, table.Type, table.Range.InlineShapes.Count))
    End Sub

    <Fact>
    Public Sub InsertIntoAnUnsavedDocumentAsksToSaveFirst()
        Word.Documents.Add()
        ' The single answer dismisses the save prompt, and seen.Single fails if the command opened
        ' any other dialog.
        Dim seen = Answer(AddressOf AddIn.InsertLinkButtonClick, Dismiss)
        Assert.StartsWith("Please save this Word document first.", seen.Single())
    End Sub

    <Fact>
    Public Sub UpdateSelectedShowsTheWorkbooksCurrentValue()
        Dim document = NewDocument("Sales: ")
        WriteBook(total:=99)
        Dim link = AddLink(document.Range(7, 7), Title("Total"))
        ' Position 8 is one character past the link's start at 7. The next test's position 2 lies
        ' in "Sales:", before any link.
        document.Range(8, 8).Select()

        Dim seen = Answer(AddressOf AddIn.UpdateLinkButtonClick, Dismiss)

        Assert.Equal("99.00", link.Range.Text)
        Assert.Equal("Update Selected is done. 1 link updated.", seen.Single())
    End Sub

    <Fact>
    Public Sub UpdateSelectedWithNoLinkAtTheCursorSaysHow()
        Dim document = NewDocument("Sales: ")
        AddLink(document.Range(7, 7), Title("Total"))
        document.Range(2, 2).Select()

        Dim seen = Answer(AddressOf AddIn.UpdateLinkButtonClick, Dismiss)

        Assert.StartsWith("Put the cursor in a link", seen.Single())
    End Sub

    <Fact>
    Public Sub UpdateAllReachesHeadersAndListsFailures()
        Dim document = NewDocument("Sales:  and ")
        WriteBook()
        Dim total = AddLink(document.Range(7, 7), Title("Total"))
        AddLink(document.Range(document.Content.End, document.Content.End), Title("Nope"))
        ' The header link takes the whole primary header story, which starts empty, so its text
        ' after Update All comes only from the workbook.
        Dim header = AddLink(document.Sections(1).Headers(WdHeaderFooterIndex.wdHeaderFooterPrimary).Range, Title("Greeting"))

        Dim seen = Answer(AddressOf AddIn.UpdateAllButtonClick, Dismiss)

        Assert.Equal(("1,234.50", "hello world"), (total.Range.Text, header.Range.Text))
        ' The count of 2 covers the Total link and the header link, and Nope is the one failure,
        ' listed by its title. StartsWith leaves the reason after the colon unchecked.
        Assert.StartsWith("Update All is done. 2 links updated." & vbCrLf & vbCrLf & "1 link could not be updated:" & vbCrLf & Title("Nope") & ": ", seen.Single())
    End Sub

    <Fact>
    Public Sub ResetEmptiesLinksSoUpdateFillsThemAgain()
        Dim total As Word.ContentControl = Nothing, table As Word.ContentControl = Nothing
        Dim document = TextAndPictureLinks(total, table)
        ' The tag is set before the clears so that the final asserts show Clear All keeps each
        ' link's title and tag while emptying its content.
        total.Tag = "Upper"
        document.Range(8, 8).Select()

        AddIn.ClearLinkButtonClick()
        ' With the cursor at 8, Clear Link empties only the Total link, and the picture link keeps
        ' its one shape until Clear All.
        Assert.Equal(("", 1), (total.Range.Text, table.Range.InlineShapes.Count))
        AddIn.ClearAllButtonClick()
        Assert.Equal((0, Title("Total"), "Upper"), (table.Range.InlineShapes.Count, total.Title, total.Tag))

        Answer(AddressOf AddIn.UpdateAllButtonClick, Dismiss)
        Assert.Equal(("1,234.50", 1), (total.Range.Text, table.Range.InlineShapes.Count))
    End Sub

    <Fact>
    Public Sub ChangeWorkbookRelinksAndListsNamesTheNewOneLacks()
        Dim document = NewDocument("Sales:  and ")
        WriteBook()
        Dim newBook = WriteBook("Book2.xlsx", omit:="Greeting")
        Dim total = AddLink(document.Range(7, 7), Title("Total"))
        Dim greeting = AddLink(document.Range(document.Content.End, document.Content.End), Title("Greeting"))

        ' The three answers pick the current workbook from the list, type the new file's path, and
        ' dismiss the summary, which seen.Last holds.
        Dim seen = Answer(AddressOf AddIn.ChangeWorkbookButtonClick, Choose("..\Data\Book.xlsx"), PickFile(newBook), Dismiss)

        ' Titles are compared whole, so both the name part and the workbook part must show Book2,
        ' even for Greeting, which the new book lacks.
        Assert.Equal(("Total:Workbook:..\Data\Book2.xlsx", "Greeting:Workbook:..\Data\Book2.xlsx"), (total.Title, greeting.Title))
        Assert.EndsWith("1 named range(s) were not found in the new workbook and will need attention before they can be updated:" & vbCrLf & "Greeting", seen.Last())
    End Sub

    <Fact>
    Public Sub HighlightMarksTextAndPictureLinksAndUnhighlightClearsThem()
        Dim total As Word.ContentControl = Nothing, table As Word.ContentControl = Nothing
        TextAndPictureLinks(total, table)

        AddIn.HighlightAllButtonClick()
        Dim border = table.Range.InlineShapes(1).Borders(WdBorderType.wdBorderLeft)
        Assert.Equal((WdColorIndex.wdTurquoise, WdLineStyle.wdLineStyleSingle, WdColor.wdColorTurquoise), (total.Range.HighlightColorIndex, border.LineStyle, border.Color))

        AddIn.UnhighlightAllButtonClick()
        ' An Enable of 0 means no side of the picture's border still has a line.
        Assert.Equal((WdColorIndex.wdAuto, 0), (total.Range.HighlightColorIndex, table.Range.InlineShapes(1).Borders.Enable))
    End Sub

    <Fact>
    Public Sub BreakLeavesTheTextOfLockedLinksToo()
        Dim document = NewDocument("Sales:  and ")
        AddLink(document.Range(7, 7), Title("Total"), text:="5")
        ' A locked control refuses Delete, so this link checks that Break still leaves "hi" in
        ' place and removes the control.
        AddLink(document.Range(document.Content.End, document.Content.End), Title("Greeting"), text:="hi").LockContentControl = True
        document.Content.Select()

        AddIn.BreakButtonClick()

        Assert.Equal((0, "Sales: 5 and hi"), (document.ContentControls.Count, document.Content.Text))
    End Sub

    <Fact>
    Public Sub ConvertTurnsExcelLinkFieldsIntoLinksAndNamesThoseItCannot()
        Dim document = NewDocument("Sales:  cells: ")
        ' Word field codes write each backslash of a path doubled, so every "/" becomes two
        ' backslash characters.
        Dim book = WriteBook().Replace("/", "\\")
        Dim code = Function(item As String) "Excel.Sheet.12 """ & book & """ """ & item & """ \a \f 4"
        document.Fields.Add(document.Range(7, 7), WdFieldType.wdFieldLink, code("Total"))
        ' R2C2 is a cell address, not a name, so this field is the one left unconverted and the
        ' one still counted when Fields is checked.
        document.Fields.Add(document.Range(document.Content.End, document.Content.End), WdFieldType.wdFieldLink, code("Sheet1!R2C2"))
        Dim header = document.Sections(1).Headers(WdHeaderFooterIndex.wdHeaderFooterPrimary)
        ' Document.Fields and Document.ContentControls cover only the main text, so the header's
        ' converted link is read through the header range.
        document.Fields.Add(header.Range, WdFieldType.wdFieldLink, code("Sheet1!Local"))

        Dim seen = Answer(AddressOf AddIn.ConvertOleLinksButtonClick, Dismiss)

        Dim total As Word.ContentControl = document.ContentControls.Single()
        Dim local As Word.ContentControl = header.Range.ContentControls.Single()
        Assert.Equal((Title("Total"), "1,234.50", "Local:Sheet1:..\Data\Book.xlsx", "12"), (total.Title, total.Range.Text, local.Title, local.Range.Text))
        Assert.Equal(1, document.Fields.Count)
        Assert.EndsWith("1 link could not be converted:" & vbCrLf & "Sheet1!R2C2 in Book.xlsx is not a named range, so its link was not converted.", seen.Single())
    End Sub

    <Fact>
    Public Sub ConvertWithoutExcelLinkFieldsSaysSo()
        NewDocument("Sales")
        Dim seen = Answer(AddressOf AddIn.ConvertOleLinksButtonClick, Dismiss)
        Assert.Equal("No OLE Excel links were found in this document.", seen.Single())
    End Sub

    <Fact>
    Public Sub TextCaseIsKeptOnUpdateAndOriginalCaseRestoresTheCell()
        Dim document = NewDocument("Hi ")
        WriteBook()
        Dim link = AddLink(document.Range(3, 3), Title("Greeting"), text:="hello world")
        ' The link's text starts at 3, so position 4 lies inside "hello world".
        document.Range(4, 4).Select()

        AddIn.UppercaseButtonClick()
        Assert.Equal(("HELLO WORLD", "Upper"), (link.Range.Text, link.Tag))
        ' The Upper tag makes Update keep the text in capitals, and Original Case then clears the
        ' tag and restores the cell's own text.
        Answer(AddressOf AddIn.UpdateLinkButtonClick, Dismiss)
        Assert.Equal("HELLO WORLD", link.Range.Text)

        AddIn.OriginalCaseButtonClick()
        Assert.Equal(("hello world", ""), (link.Range.Text, link.Tag))
    End Sub

    <Fact>
    Public Sub DateFormatsAreKeptOnUpdateAndRefusedForOtherCells()
        Dim document = NewDocument("Due  or ")
        WriteBook()
        Dim due = AddLink(document.Range(4, 4), Title("Due"))
        AddLink(document.Range(document.Content.End, document.Content.End), Title("Greeting"))
        ' "Due " is 4 characters long, so the Due link starts at 4 and position 5 lies inside it.
        document.Range(5, 5).Select()

        AddIn.LongDateButtonClick()
        Assert.Equal(("March 5, 2024", "LongDate"), (due.Range.Text, due.Tag))
        Answer(AddressOf AddIn.UpdateLinkButtonClick, Dismiss)
        Assert.Equal("March 5, 2024", due.Range.Text)
        AddIn.ShortDateButtonClick()
        Assert.Equal("3/5/2024", due.Range.Text)

        ' Content.End - 1 lies inside the Greeting link at the end of the text, a cell that holds
        ' no date.
        document.Range(document.Content.End - 1, document.Content.End - 1).Select()
        Dim seen = Answer(AddressOf AddIn.LongDateButtonClick, Dismiss)
        Assert.Equal("The selected link isn't a single date cell.", seen.Single())
    End Sub

    <Fact>
    Public Sub PictureColourIsKeptOnUpdateAndRefusedForTextLinks()
        Dim total As Word.ContentControl = Nothing, table As Word.ContentControl = Nothing
        Dim document = TextAndPictureLinks(total, table)
        ' An empty range at the picture link's start puts the cursor in that link for the picture
        ' commands.
        document.Range(table.Range.Start, table.Range.Start).Select()

        AddIn.GrayscaleButtonClick()
        Assert.Equal((MsoPictureColorType.msoPictureGrayscale, "Grayscale"), (table.Range.InlineShapes(1).PictureFormat.ColorType, table.Tag))
        Answer(AddressOf AddIn.UpdateLinkButtonClick, Dismiss)
        Assert.Equal(MsoPictureColorType.msoPictureGrayscale, table.Range.InlineShapes(1).PictureFormat.ColorType)

        ' Position 8 lies in the Total link, which holds text and no image.
        document.Range(8, 8).Select()
        Dim seen = Answer(AddressOf AddIn.WatermarkButtonClick, Dismiss)
        Assert.Equal("No image found in the selection.", seen.Single())
    End Sub

    <Fact>
    Public Sub ExcelBusyStopsTheCommandWithItsMessage()
        Dim document = NewDocument("Sales: ")
        WriteBook()
        AddLink(document.Range(7, 7), Title("Total"))
        ' The flag is cleared in Finally so that a failed assert cannot leave later tests running
        ' with Excel busy.
        Excel.Application.EditingCell = True
        Try
            Dim seen = Answer(AddressOf AddIn.UpdateAllButtonClick, Dismiss)
            Assert.StartsWith("Excel is busy", seen.Single())
            ' No visible progress form may remain once the busy message has stopped the command.
            Assert.DoesNotContain(System.Windows.Forms.Application.OpenForms.OfType(Of UpdatingLinksForm)(), Function(f) f.Visible)
        Finally
            Excel.Application.EditingCell = False
        End Try
    End Sub
End Class
