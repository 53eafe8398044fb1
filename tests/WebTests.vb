''' <summary>
''' Serves single responses from an HttpListener on a free loopback port to check Web.Download. The
''' first call saves the body under the URL's last path segment, model.zip, and returns True. A
''' repeat call returns False, and a 404 throws WebException without leaving a file behind.
''' </summary>
Public Class WebTests
    <Fact>
    Public Sub DownloadsOnceUnderTheUrlsLastSegment()
        ' Binding to port 0 lets the system pick a free port. The probe is then stopped so the
        ' HttpListener can take that port.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Using listener As New HttpListener()
            listener.Prefixes.Add($"http://127.0.0.1:{port}/")
            listener.Start()
            Task.Run(Sub()
                         Dim context = listener.GetContext()
                         Dim body = Text.Encoding.UTF8.GetBytes("model bytes")
                         context.Response.OutputStream.Write(body, 0, body.Length)
                         context.Response.Close()
                     End Sub)
            Dim destDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
            Dim url As String = $"http://127.0.0.1:{port}/files/model.zip"

            Assert.True(Web.Download(url, destDir, Nothing))
            Assert.Equal("model bytes", File.ReadAllText(Path.Combine(destDir, "model.zip")))
            ' The first server task answers only one request, so this call returns False only if
            ' Download skips an existing file without waiting on the server.
            Assert.False(Web.Download(url, destDir, Nothing))

            Task.Run(Sub()
                         Dim context = listener.GetContext()
                         context.Response.StatusCode = 404
                         context.Response.Close()
                     End Sub)
            Assert.Throws(Of WebException)(Function() Web.Download($"http://127.0.0.1:{port}/missing.zip", destDir, Nothing))
            Assert.False(File.Exists(Path.Combine(destDir, "missing.zip")))
        End Using
    End Sub
End Class
