' Stand-in for the product's web server, on 127.0.0.1 at the port named on the command line.
' It is a licence server stand-in, so it never grants: POST .../licenses/activate, deactivate and
' validate answer a refusal with no token. GET answers the text of the VERSION file beside it.
Imports System.IO
Imports System.Net
Imports System.Text

Module Program
    Sub Main(args As String())
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Product server stand-in listening on http://127.0.0.1:" & args(0) & "/")
        Dim versionFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VERSION")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim body As String
            If context.Request.HttpMethod = "POST" AndAlso context.Request.Url.AbsolutePath.Contains("/licenses/") Then
                context.Response.ContentType = "application/json"
                body = "{""success"": false, ""error"": ""This license key is not valid.""}"
            Else
                context.Response.ContentType = "text/plain"
                body = File.ReadAllText(versionFile)
            End If
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
            context.Response.KeepAlive = False
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub
End Module
