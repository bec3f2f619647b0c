Public Class InsertTests
    <Fact>
    Public Sub InsertPutsTextAndPictureLinksAtTheCursor()
        Dim document = NewDocument("Sales: ")
        Dim book As String = WriteBook()
        document.Range(7, 7).Select()

        Answer(AddressOf AddIn.InsertLinkButtonClick, PickFile(book), Choose("Total:Workbook"))
        Answer(AddressOf AddIn.InsertLinkButtonClick, PickFile(book), Choose("Table:Workbook"))

        Dim total As Word.ContentControl = document.ContentControls(1)
        Assert.Equal("Total:Workbook:..\Data\Book.xlsx", total.Title)
        Assert.Equal(WdContentControlType.wdContentControlText, total.Type)
        Assert.Equal("1,234.50", total.Range.Text)
        Dim table As Word.ContentControl = document.ContentControls(2)
        Assert.Equal("Table:Workbook:..\Data\Book.xlsx", table.Title)
        Assert.Equal(WdContentControlType.wdContentControlPicture, table.Type)
        Assert.Equal(1, table.Range.InlineShapes.Count)
    End Sub
End Class
