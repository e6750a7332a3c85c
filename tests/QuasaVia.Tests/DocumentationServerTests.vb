Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports QuasaVia.Core

''' <summary>
''' The help pages: LocalDocumentationServer serving a folder on localhost, and the site shipped
''' next to the add-in that DocumentationManager finds.
''' </summary>
Public Class DocumentationServerTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh GUID-named folder per test class instance keeps parallel test runs from sharing
    ''' files; Dispose deletes it recursively.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "QuasaViaDocs" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Every server started through Started is kept here so that Dispose stops it even when an
    ''' assertion fails partway through a test.
    ''' </summary>
    Private ReadOnly _servers As New List(Of LocalDocumentationServer)

    Public Sub New()
        ' The site has a root index, a file whose name has a space and an upper-case extension,
        ' and a subfolder with its own index.html, so that percent-decoding, extension case and
        ' folder paths can each be checked.
        Directory.CreateDirectory(Path.Combine(_folder, "site", "guide"))
        File.WriteAllText(Path.Combine(_folder, "site", "index.html"), "<h1>Home</h1>")
        File.WriteAllText(Path.Combine(_folder, "site", "my style.CSS"), "h1{}")
        File.WriteAllText(Path.Combine(_folder, "site", "guide", "index.html"), "<h1>Guide</h1>")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Servers are stopped before their root folder is deleted.
        _servers.ForEach(Sub(s) s.StopServer())
        Directory.Delete(_folder, True)
    End Sub

    Private Function Started(root As String, port As Integer) As LocalDocumentationServer
        ' The server is registered before Start is asserted, so a server that fails to start is
        ' still stopped in Dispose.
        Dim server As New LocalDocumentationServer(root, port)
        _servers.Add(server)
        Assert.True(server.Start())
        Return server
    End Function

    ''' <summary>A raw GET; returns the status line's code, the Content-Type and the body.</summary>
    Private Shared Function [Get](server As LocalDocumentationServer, rawPath As String) As String
        ' The port comes from ServerUrl rather than from the port requested, since servers asked
        ' for the same port end up on different URLs.
        Dim url As New Uri(server.ServerUrl)
        Using client As New TcpClient("localhost", url.Port), stream As NetworkStream = client.GetStream()
            stream.ReadTimeout = 2000
            ' An HTTP/1.0 request with no keep-alive asks the server to close after replying,
            ' which lets ReadToEnd return; the two-second read timeout bounds a server that never
            ' answers.
            Dim request As Byte() = Encoding.ASCII.GetBytes($"GET {rawPath} HTTP/1.0{vbCrLf}Host: localhost{vbCrLf}{vbCrLf}")
            stream.Write(request, 0, request.Length)
            Dim reply As String = New StreamReader(stream).ReadToEnd()
            ' The header block runs up to the first blank line, and head(0) is the status line.
            Dim head As String() = reply.Substring(0, reply.IndexOf(vbCrLf & vbCrLf)).Split({vbCrLf}, StringSplitOptions.None)
            Dim type As String = head.FirstOrDefault(Function(h) h.StartsWith("Content-Type:", StringComparison.OrdinalIgnoreCase))
            ' For "HTTP/1.1 200 OK" and "Content-Type: text/html" this gives "200|text/html|" plus
            ' the body; Substring(13) skips the 13 characters of "Content-Type:", and a missing
            ' header makes the middle part empty.
            Return head(0).Split(" "c)(1) & "|" & type?.Substring(13).Trim() & "|" & reply.Substring(reply.IndexOf(vbCrLf & vbCrLf) + 4)
        End Using
    End Function

    <Fact>
    Public Sub Servers_ServeTheFolder_EachOnItsOwnFreePort()
        Dim port As Integer = FreePort()
        Dim site As String = Path.Combine(_folder, "site")
        ' Eight servers are asked for the same free port; the first keeps it, as the next
        ' assertion checks, and the other seven must each answer on a different URL.
        Dim servers As List(Of LocalDocumentationServer) = Enumerable.Range(0, 8).Select(Function(i) Started(site, port)).ToList()
        Dim server As LocalDocumentationServer = servers(0)

        Assert.Equal($"http://localhost:{port}/", server.ServerUrl)
        Assert.Equal(8, servers.Select(Function(s) s.ServerUrl).Distinct().Count())
        ' Every server that says it started must answer.
        Assert.All(servers, Sub(s) Assert.Equal("200|text/html|<h1>Home</h1>", [Get](s, "/")))
        ' "%20" must be decoded to a space, and the upper-case ".CSS" extension must still give
        ' text/css.
        Assert.Equal("200|text/css|h1{}", [Get](server, "/my%20style.CSS"))
        Assert.Equal("200|text/html|<h1>Guide</h1>", [Get](server, "/guide/"))
        Assert.StartsWith("404|text/html|", [Get](server, "/missing.html"))

        server.StopServer()
        Assert.False(server.IsRunning)
        ' Once stopped, nothing listens on the port, so the TcpClient connection in [Get] fails
        ' with a SocketException.
        Assert.Throws(Of SocketException)(Function() [Get](server, "/"))
    End Sub

    <Fact>
    Public Sub ShippedSite_IsFoundNextToTheAddinAndServed()
        Dim site As String = DocumentationManager.Instance.DocumentationPath

        Assert.True(DocumentationManager.Instance.IsDocumentationAvailable())
        ' Taking the directory name of the site path twice must reach the folder that holds the
        ' add-in assembly.
        Assert.Equal(Path.GetDirectoryName(GetType(DocumentationManager).Assembly.Location), Path.GetDirectoryName(Path.GetDirectoryName(site)))
        Assert.Contains("<title>BRIDEVIK Utilities Help</title>", [Get](Started(site, FreePort()), "/"))
    End Sub

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system choose an unused port; the listener is stopped at once so that
        ' the server under test can bind that port.
        Dim probe As New TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
    End Function
End Class
