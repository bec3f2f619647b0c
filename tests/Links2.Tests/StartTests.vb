''' <summary>
''' Drives the loaded add-in through its ribbon, dialogs and Word events as a user would, checking
''' mostly what an unlicensed user gets. Link tests build a fresh document and workbook with the
''' host helpers, wrap a titled content control around the end of the text, and place the selection
''' after it. Dialog tests click a ribbon button and act on the dialog it opens before closing it.
''' Tests that read the offered version first wait for the start-up update check to finish.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub LoadingShowsTheLinksRibbon()
        Dim tab = Loader.Ribbons.Single().Tabs.Single()
        Assert.Equal("Links", tab.Label)
        Assert.Equal({"All Links", "Text Link Effects", "Picture/Table Link Effects", "License"}, tab.Groups.Select(Function(g) g.Label))
        ' The four groups hold 22 items between them. Adding or removing a ribbon control changes
        ' this count.
        Assert.Equal(22, tab.Groups.Sum(Function(g) g.Items.Count))
        Assert.Same(Word, AddIn.Application)
    End Sub

    <Fact>
    Public Sub ALinkButtonWhileUnlicensedOpensTheLicenceDialogInstead()
        Dim document = NewDocument("Sales: ")
        WriteBook(total:=99)
        ' "Sales: " is seven characters long, so Range(7, 7) is the end of the text.
        Dim link = AddLink(document.Range(7, 7), Title("Total"))
        document.Range(8, 8).Select()

        Dim seen = Answer(AddressOf Ribbon("Update").PerformClick, Dismiss)

        Assert.Equal({"Best Link Manager License"}, seen)
        ' While unlicensed, Update opens only the license dialog. The link therefore keeps "old"
        ' instead of the workbook's 99.
        Assert.Equal("old", link.Range.Text)
    End Sub

    <Fact>
    Public Sub TheLicenceDialogChecksTheKeyThenShowsTheServersRefusal()
        Dim shown As New List(Of String)()
        Answer(AddressOf Ribbon("LicenseButton").PerformClick,
               Sub(dialog)
                   Dim key = AllControls(Of TextBox)(dialog).Single()
                   Dim activate = AllControls(Of Button)(dialog).Single(Function(b) b.Text = "Activate")
                   Dim status = Function() String.Join("|", AllControls(Of Label)(dialog).Select(Function(l) l.Text))
                   ' A key that is too short is rejected with a format hint, without waiting on
                   ' the server.
                   key.Text = "ABCD-1234"
                   activate.PerformClick()
                   shown.Add(status())
                   ' The spaced lower-case key is rewritten in the box as the dashed upper-case
                   ' form. The server's refusal arrives later, hence the wait.
                   key.Text = "abcd 1234 efgh 5678"
                   activate.PerformClick()
                   shown.Add(key.Text)
                   WaitFor(Function() status().Contains("This license key is not valid."))
                   shown.Add(status())
                   dialog.Close()
               End Sub)

        Assert.Contains("License keys have 16 letters and numbers, like ABCD-1234-EFGH-5678.", shown(0))
        Assert.Equal("ABCD-1234-EFGH-5678", shown(1))
        Assert.Contains("This license key is not valid.", shown(2))
    End Sub

    <Fact>
    Public Sub ADoubleClickOnALinkWhileUnlicensedKeepsWordsOwn()
        Dim document = NewDocument("Sales: ")
        WriteBook()
        AddLink(document.Range(7, 7), Title("Total"))
        document.Range(8, 8).Select()

        ' False means the add-in left the double-click to Word.
        Assert.False(Word.DoubleClick())
    End Sub

    <Fact>
    Public Sub StartupFetchesTheVersionAndTheLicenceDialogOffersIt()
        Dim unused = Loader
        WaitFor(Function() UpdateChecker.AvailableVersion() IsNot Nothing)

        ' The version comes from the local server's address set at load. The dialog offers it
        ' beside the installed 1.0.0.
        Assert.Equal("1.1.0", UpdateChecker.AvailableVersion())
        Using dialog As New LicenseForm()
            Assert.Contains(AllControls(Of LinkLabel)(dialog), Function(l) l.Text = "Version 1.0.0 - Download version 1.1.0")
        End Using
    End Sub
End Class
