Imports System.Net
Imports System.Net.Sockets
Imports ClosedXML.Excel
Imports Microsoft.Office.Tools.Ribbon

' WinForms under Mono marshals to the thread that first used it, so the tests stay synchronous
' (an async test can hand the rest of the run to another thread), as everything in Word runs on one.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Loads the add-in once, as the host example does, against the product server stand-in; each test
''' gets its own document in a new folder (Docs\Report.docx, with workbooks in Data\).
''' </summary>
Friend Module TestHost
    Friend ReadOnly Word As New Word.Application()
    Friend Folder As String
    Private Server As Process
    Private ServerPort As Integer
    Private ReadOnly Loaded As New Lazy(Of Microsoft.Office.Tools.AddInLoader)(AddressOf Load)

    Friend ReadOnly Property Loader As Microsoft.Office.Tools.AddInLoader
        Get
            Return Loaded.Value
        End Get
    End Property

    Friend ReadOnly Property AddIn As ThisAddIn
        Get
            Return DirectCast(Loader.AddIn, ThisAddIn)
        End Get
    End Property

    Private Function Load() As Microsoft.Office.Tools.AddInLoader
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        ServerPort = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        StartServer()
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() StopServer()
        Environment.SetEnvironmentVariable("BESTLINKMANAGER_API_URL", "http://127.0.0.1:" & ServerPort & "/api/v1")
        Environment.SetEnvironmentVariable("BESTLINKMANAGER_VERSION_URL", "http://127.0.0.1:" & ServerPort & "/install/VERSION")
        ' The update check runs at most once a day; forget the last one so that start-up makes it.
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\BestLinkManager\Update", False)
        Return Microsoft.Office.Tools.AddInLoader.Load(GetType(ThisAddIn).Assembly, Word)
    End Function

    Friend Sub StartServer()
        Server = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ProductServer.exe") & """ " & ServerPort) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Server.StandardOutput.ReadLine()
    End Sub

    Friend Sub StopServer()
        Server.Kill()
        Server.WaitForExit()
    End Sub

    Friend Function Ribbon(name As String) As RibbonButton
        Return Loader.Ribbons.SelectMany(Function(r) r.Tabs).SelectMany(Function(t) t.Groups).SelectMany(Function(g) g.Items).OfType(Of RibbonButton)().Single(Function(b) b.Name = name)
    End Function

    Friend Function NewDocument(text As String) As Word.Document
        Dim unused = Loader
        Folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(Folder, "Data"))
        Directory.CreateDirectory(Path.Combine(Folder, "Docs"))
        Dim document As Word.Document = Word.Documents.Open(Path.Combine(Folder, "Docs", "Report.docx"))
        document.Content.Text = text
        Return document
    End Function

    ''' <summary>
    ''' Writes Data\name: on Sheet1, Table A1:B3 (Total is B2), Greeting C1, Due D1 (a date), all
    ''' workbook names but Local (B3, on Sheet1 only). The name in omit is left out.
    ''' </summary>
    Friend Function WriteBook(Optional name As String = "Book.xlsx", Optional total As Double = 1234.5, Optional greeting As String = "hello world", Optional omit As String = "") As String
        Dim file As String = Path.Combine(Folder, "Data", name)
        Using book As New XLWorkbook()
            Dim sheet = book.AddWorksheet("Sheet1")
            sheet.Cell("A1").Value = "Item"
            sheet.Cell("B1").Value = "Amount"
            sheet.Cell("A2").Value = "Pens"
            sheet.Cell("B2").Value = total
            sheet.Cell("B2").Style.NumberFormat.Format = "#,##0.00"
            sheet.Cell("A3").Value = "Ink"
            sheet.Cell("B3").Value = 12
            sheet.Cell("C1").Value = greeting
            sheet.Cell("D1").Value = New DateTime(2024, 3, 5)
            For Each defined In {("Table", "A1:B3"), ("Total", "B2"), ("Greeting", "C1"), ("Due", "D1")}.Where(Function(d) d.Item1 <> omit)
                sheet.Range(defined.Item2).AddToNamed(defined.Item1, XLScope.Workbook)
            Next
            sheet.Range("B3").AddToNamed("Local", XLScope.Worksheet)
            book.SaveAs(file)
        End Using
        Return file
    End Function

    Friend Function Title(name As String) As String
        Return name & ":Workbook:..\Data\Book.xlsx"
    End Function

    ''' <summary>Adds a link control around where and titles it, as a saved document would hold it.</summary>
    Friend Function AddLink(where As Word.Range, linkTitle As String, Optional type As WdContentControlType = WdContentControlType.wdContentControlText, Optional text As String = "old") As Word.ContentControl
        Dim link As Word.ContentControl = Word.ActiveDocument.ContentControls.Add(type, where)
        link.Title = linkTitle
        link.Range.Text = text
        Return link
    End Function
End Module
