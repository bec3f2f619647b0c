Imports System.Runtime.InteropServices
Imports Microsoft.Win32

''' <summary>
''' Each test calls the add-in's static rules directly or through the shared loader. These checks
''' are about classification, retry limits, licensing failures, path mapping and text case.
''' </summary>
Public Class RuleTests
    <Fact>
    Public Sub OnlyTheThreeBusyCodesCountAsExcelBusy()
        ' Each of these three COM codes must count as busy. The next two lines show that another
        ' COM code and a non-COM exception do not, so the set is exactly these three.
        Assert.All({&H80010001, &H8001010A, &H800AC472}, Sub(code) Assert.True(ThisAddIn.IsExcelBusy(New COMException("busy", code))))
        Assert.False(ThisAddIn.IsExcelBusy(New COMException("failed", &H80004005)))
        Assert.False(ThisAddIn.IsExcelBusy(New InvalidOperationException()))
    End Sub

    <Fact>
    Public Sub TheFilterRetriesRetryLaterForAFewSecondsOnly()
        Dim filter As IOleMessageFilter = New ExcelCallFilter()
        ' The arguments are the callee task, the milliseconds elapsed and the rejection type. A
        ' type-2 rejection 100 ms in must get a retry delay of 0 to 1000 ms. After 60000 ms, or
        ' for type 1, the filter returns -1, which cancels the call.
        Assert.InRange(filter.RetryRejectedCall(IntPtr.Zero, 100, 2), 0, 1000)
        Assert.Equal(-1, filter.RetryRejectedCall(IntPtr.Zero, 60000, 2))
        Assert.Equal(-1, filter.RetryRejectedCall(IntPtr.Zero, 100, 1))
    End Sub

    <Fact>
    Public Sub WithoutAStoredActivationNothingIsLicensed()
        ' Reading Loader forces the lazy load, which starts the local server and points the
        ' add-in's addresses at it.
        Dim unused = Loader
        Assert.False(LicenseManager.IsLicensed())
        ' Task.Run runs the async call away from the test thread and .Result blocks until it ends.
        ' Deactivating when nothing is stored counts as success.
        Dim result = Task.Run(AddressOf LicenseManager.DeactivateAsync).Result
        Assert.Equal((True, "This computer is not activated."), (result.Success, result.Message))
    End Sub

    <Fact>
    Public Sub ActivatingWhileTheServerIsDownStoresNothing()
        Dim unused = Loader
        ' Start-up's update check must be done before the server goes down.
        WaitFor(Function() UpdateChecker.AvailableVersion() IsNot Nothing)
        ' Killing the server makes the activation request fail to connect. The Finally restarts it
        ' because every later test shares this one server.
        StopServer()
        Try
            Dim result = Task.Run(Function() LicenseManager.ActivateAsync("ABCD-1234-EFGH-5678")).Result
            Assert.Equal((False, "Could not reach the license server. Check your internet connection and try again."), (result.Success, result.Message))
            ' A failed activation must store no key. The ?. makes a missing subkey count as no key
            ' as well.
            Assert.Null(Registry.CurrentUser.OpenSubKey("Software\BestLinkManager\License")?.GetValue("LicenseKey"))
        Finally
            StartServer()
        End Try
    End Sub

    <Fact>
    Public Sub RelativeAndAbsolutePathsMeetInTheDocumentFolder()
        ' From Reports, the file under Docs\Data is reached as ..\Data. A trailing backslash on
        ' the base still gives a bare file name for a file directly inside it.
        Assert.Equal("..\Data\Book.xlsx", AddIn.GetRelativePath("C:\Docs\Reports", "C:\Docs\Data\Book.xlsx"))
        Assert.Equal("Book.xlsx", AddIn.GetRelativePath("C:\Docs\", "C:\Docs\Book.xlsx"))
        ' The new document lives in Folder\Docs, so ..\Data resolves to Folder\Data. Any forward
        ' slashes in Folder are turned into backslashes to match.
        NewDocument("")
        Assert.Equal(Folder.Replace("/", "\") & "\Data\Book.xlsx", AddIn.GetAbsolutePath("..\Data\Book.xlsx"))
        ' A new unsaved document has no folder, so a relative path falls back to Word's default
        ' documents path.
        Word.Documents.Add()
        Assert.Equal(Word.Options.DefaultFilePath(WdDefaultFilePath.wdDocumentsPath) & "\Book.xlsx", AddIn.GetAbsolutePath("Book.xlsx"))
    End Sub

    <Fact>
    Public Sub CloudAddressesMapToTheSyncFolderWhenTheFileIsThere()
        ' The temporary root is given as both sync folders through the two environment variables.
        ' The file is written because only an existing file is mapped.
        Dim root = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(root, "Reports"))
        Dim local = Path.Combine(root, "Reports", "Q 1.xlsx")
        File.WriteAllText(local, "")
        Environment.SetEnvironmentVariable("OneDriveCommercial", root)
        Environment.SetEnvironmentVariable("OneDriveConsumer", root)
        Try
            ' Both web address forms drop their account prefix and keep Reports/Q 1.xlsx, with %20
            ' decoded to a space. A file that is absent, and a path that is already local, come
            ' back unchanged.
            Assert.Equal(local, AddIn.ResolveCloudPathToLocal("https://contoso-my.sharepoint.com/personal/ann/Documents/Reports/Q%201.xlsx"))
            Assert.Equal(local, AddIn.ResolveCloudPathToLocal("https://d.docs.live.net/abc123/Reports/Q%201.xlsx"))
            Assert.Equal("https://d.docs.live.net/abc123/Reports/Gone.xlsx", AddIn.ResolveCloudPathToLocal("https://d.docs.live.net/abc123/Reports/Gone.xlsx"))
            Assert.Equal("C:\Data\Book.xlsx", AddIn.ResolveCloudPathToLocal("C:\Data\Book.xlsx"))
        Finally
            Environment.SetEnvironmentVariable("OneDriveCommercial", Nothing)
            Environment.SetEnvironmentVariable("OneDriveConsumer", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub LinkTitlesSplitIntoNameScopeAndPath()
        ' Titles are name, scope and relative path joined by colons. With only two parts, scope
        ' and path are empty. A sheet scope yields a quoted, sheet-qualified name while keeping
        ' its suffix; Workbook scope leaves the title as it is.
        Dim linkTitle = "Total:Sheet1:..\Data\Book.xlsx"
        Assert.Equal(("Total", "Sheet1", "..\Data\Book.xlsx"), (AddIn.ExtractRangeName(linkTitle), AddIn.ExtractScope(linkTitle), AddIn.ExtractWorkbookRelativePath(linkTitle)))
        Assert.Equal(("", ""), (AddIn.ExtractScope("Total:Workbook"), AddIn.ExtractWorkbookRelativePath("Total:Workbook")))
        Assert.Equal(("'Sheet 1'!Total:Sheet 1", "Total:Workbook"), (AddIn.ScopeNameAndScope("Total:Sheet 1"), AddIn.ScopeNameAndScope("Total:Workbook")))
    End Sub

    <Fact>
    Public Sub TitleAndSentenceCase()
        ' Title case raises each word's first letter and lowers the rest. Sentence case does this
        ' only at the start of the text and after . ! or ?.
        Assert.Equal("Hello World", AddIn.ToTitleCase("hELLO wORLD"))
        Assert.Equal("Hello world. This is a test! Ok?", AddIn.ToSentenceCase("hello WORLD. this is a test! ok?"))
    End Sub
End Class
