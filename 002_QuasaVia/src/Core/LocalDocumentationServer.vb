Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json

Namespace Core
''' <summary>
''' Simple HTTP server for serving local documentation files
''' </summary>
Public Class LocalDocumentationServer
    ''' <summary>
    ''' Assigned only by TryStartListener after a successful Start, and read by the request loop on
    ''' the background thread.
    ''' </summary>
    Private activeListener As HttpListener
    Private listenerThread As Thread

    Private rootPath As String
    ''' <summary>
    ''' Clearing this flag is how StopServer tells the request loop to exit.
    ''' </summary>
    Private serverRunning As Boolean = False
    Private serverPort As Integer = 8080

    ''' <summary>
    ''' Gets whether the server is currently running
    ''' </summary>
    Public ReadOnly Property IsRunning As Boolean
        Get
            Return serverRunning
        End Get
    End Property

    ''' <summary>
    ''' Gets the server URL
    ''' </summary>
    Public ReadOnly Property ServerUrl As String
        Get
            ' Uses the port actually bound by Start, which may be higher than the one given to the
            ' constructor.
            Return $"http://localhost:{serverPort}/"
        End Get
    End Property

    ''' <summary>
    ''' Creates a new local documentation server
    ''' </summary>
    ''' <param name="docsPath">Path to the documentation site folder</param>
    ''' <param name="port">Port to serve on (default 8080)</param>
    Public Sub New(docsPath As String, Optional port As Integer = 8080)
        ' Resolved once here. A relative path resolves against the process's current directory at
        ' construction time.
        rootPath = Path.GetFullPath(docsPath)
        serverPort = port
    End Sub

    ''' <summary>
    ''' Starts the HTTP server
    ''' </summary>
    ''' <returns>True if server started successfully, False otherwise</returns>
    Public Function Start() As Boolean
        Try
            ' Try to start the server starting from the configured port
            ' This allows multiple application instances to run the server on different ports
            Dim startPort As Integer = serverPort
            ' Tries 101 ports inclusive. For example, starting at 8080 the last port tried is
            ' 8180.
            Dim maxPort As Integer = startPort + 100  ' Try up to 100 ports higher

            For testPort As Integer = startPort To maxPort
                If TryStartListener(testPort) Then
                    ' Successfully started on this port
                    ' Set before the thread starts, whose request loop runs only while it holds.
                    serverRunning = True
                    listenerThread = New Thread(AddressOf HandleRequests)
                    ' Background, so the listener thread does not keep the host process alive.
                    listenerThread.IsBackground = True
                    listenerThread.Start()
                    Return True
                End If
            Next

            ' If we get here, all ports were unavailable
            serverRunning = False
            Return False
        Catch
            serverRunning = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Attempts to create and start an HTTP listener on the specified port
    ''' </summary>
    ''' <param name="portToTry">Port number to attempt</param>
    ''' <returns>True if listener started successfully, False otherwise</returns>
    Private Function TryStartListener(portToTry As Integer) As Boolean
        ' A new listener is made for each port because one whose Start failed is closed and not
        ' reused.
        Dim listener As New HttpListener()
        ' HttpListener requires a prefix that ends with "/".
        Dim urlPrefix As String = $"http://localhost:{portToTry}/"

        listener.Prefixes.Add(urlPrefix)

        Try
            listener.Start()
            ' Success - store the listener and port
            activeListener = listener
            ' serverPort changes only on success, so ServerUrl always matches the bound port.
            serverPort = portToTry
            Return True
        Catch
            ' Listener failed to start on this port, try next port
            Try
                listener.Close()
            Catch
                ' Ignore errors during cleanup
            End Try
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stops the HTTP server
    ''' </summary>
    Public Sub StopServer()
        Try
            ' Cleared before the listener is closed. GetContext then throws in the loop, the loop
            ' sees the flag is false, and it exits.
            serverRunning = False
            If activeListener IsNot Nothing Then
                Try
                    activeListener.Close()
                Catch
                    ' Ignore close errors.
                End Try
            End If

            If listenerThread IsNot Nothing Then
                Try
                    ' Waits at most 2 seconds. A request still being served may outlast this call.
                    listenerThread.Join(TimeSpan.FromSeconds(2))
                Catch
                    ' Ignore thread join errors.
                Finally
                    listenerThread = Nothing
                End Try
            End If
        Catch
            ' Ignore all cleanup errors
        End Try
    End Sub

    ''' <summary>
    ''' Handles incoming HTTP requests
    ''' </summary>
    Private Sub HandleRequests()
        ' Requests are handled one at a time on this thread, so a slow file read delays every
        ' other request.
        While serverRunning AndAlso activeListener IsNot Nothing AndAlso activeListener.IsListening
            Dim context As HttpListenerContext = Nothing

            Try
                ' Blocks until a request arrives. Closing the listener in StopServer makes it
                ' throw.
                context = activeListener.GetContext()
            Catch
                ' Other GetContext failures while running are skipped, and the loop waits for the
                ' next request.
                If Not serverRunning Then Exit While
                Continue While
            End Try

            ' Process the request synchronously (simpler and more stable)
            If context IsNot Nothing Then
                Try
                    ProcessRequest(context)
                Catch ex As Exception
                    ' Send error response
                    Try
                        ' This can also fail once part of the response has been written. The
                        ' failure is ignored so the loop keeps serving.
                        Serve500(context.Response, "Unexpected server error.")
                    Catch
                        ' Ignore errors when sending error response
                    End Try
                End Try
            End If
        End While
    End Sub

    ''' <summary>
    ''' Processes a single HTTP request
    ''' </summary>
    Private Sub ProcessRequest(context As System.Net.HttpListenerContext)
        Dim request As System.Net.HttpListenerRequest = context.Request
        Dim response As System.Net.HttpListenerResponse = context.Response

        Try
            ' Get the requested file path
            Dim requestedPath As String = request.Url.LocalPath

            ' Handle empty path
            If String.IsNullOrWhiteSpace(requestedPath) Then
                requestedPath = "/"
            End If

            ' Decode URL-encoded characters (e.g., %20 for spaces)
            requestedPath = Uri.UnescapeDataString(requestedPath)

            ' Remove leading slash and convert to file path
            Dim relativePath As String = requestedPath.TrimStart("/"c)
            ' For example, "/guide/page.html" becomes "guide\page.html" before it is combined with
            ' rootPath.
            relativePath = relativePath.Replace("/", "\")

            ' Build full file path
            Dim fullPath As String = Path.GetFullPath(Path.Combine(rootPath, relativePath))

            ' SECURITY: Ensure the resolved path is within rootPath to prevent directory traversal
            Dim normalizedRoot As String = Path.GetFullPath(rootPath)
            ' GetFullPath collapses ".." segments, so "/../x.txt" resolves above rootPath. Such a
            ' request gets the same 404 as a missing file.
            If Not IsPathUnderRoot(fullPath, normalizedRoot) Then
                Serve404(response)
                Return
            End If

            ' If it's a directory, look for index.html
            If Directory.Exists(fullPath) Then
                ' For example, "/guide/" serves guide\index.html. A folder with no index.html
                ' falls through to 404.
                fullPath = Path.Combine(fullPath, "index.html")
            End If

            ' Serve the file if it exists
            If File.Exists(fullPath) Then
                ServeFile(response, fullPath)
            Else
                Serve404(response)
            End If

        Catch ex As Exception
            Serve500(response, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Securely checks if candidatePath is within rootPath to prevent directory traversal attacks
    ''' </summary>
    Private Function IsPathUnderRoot(candidatePath As String, rootPath As String) As Boolean
        ' Any exception while resolving a path, for example from illegal characters, returns
        ' False.
        Try
            ' Normalize both paths to resolve any relative segments (.. etc)
            Dim normalizedCandidate As String = Path.GetFullPath(candidatePath)
            Dim normalizedRoot As String = Path.GetFullPath(rootPath)

            ' Ensure the root path ends with directory separator for proper prefix checking
            If Not normalizedRoot.EndsWith(Path.DirectorySeparatorChar) Then
                ' The trailing separator stops a sibling folder that shares the prefix from
                ' matching. For example, with root C:\docs\site, C:\docs\site2\a.html must not
                ' match. Case is ignored because Windows paths are case-insensitive.
                normalizedRoot = normalizedRoot & Path.DirectorySeparatorChar
            End If

            ' Check if the candidate path starts with (is under) the root path
            ' Also allow exact matches in case the root path itself is the target
            Return normalizedCandidate.StartsWith(normalizedRoot, StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(normalizedCandidate, normalizedRoot.TrimEnd(Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase)
        Catch
            ' If any path resolution fails, deny access for security
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Serves a file with appropriate content type
    ''' </summary>
    Private Sub ServeFile(response As System.Net.HttpListenerResponse, filePath As String)
        Try
            ' Lower-cased so ".HTML" and ".html" get the same type.
            Dim fileExtension As String = Path.GetExtension(filePath).ToLowerInvariant()
            Dim contentType As String = GetMimeType(fileExtension)

            response.StatusCode = 200
            response.ContentType = contentType
            ' Browsers may reuse a file for 600 seconds (10 minutes), so edited pages can look
            ' stale until then.
            response.AddHeader("Cache-Control", "public, max-age=600")

            ' The whole file is read into memory. ContentLength64 must be set before the first
            ' write to the output stream.
            Dim content As Byte() = File.ReadAllBytes(filePath)
            response.ContentLength64 = content.Length

            ' Disposing the output stream ends the response.
            Using output As Stream = response.OutputStream
                output.Write(content, 0, content.Length)
            End Using
        Catch ex As Exception
            Serve500(response, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Serves a 404 Not Found response
    ''' </summary>
    Private Sub Serve404(response As System.Net.HttpListenerResponse)
        ' There is no Try here, so a failed write goes back to the caller.
        Dim content As String = "<html><body><h1>404 - File Not Found</h1></body></html>"
        Dim buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(content)

        response.StatusCode = 404
        response.ContentType = "text/html"
        response.ContentLength64 = buffer.Length

        Using output As Stream = response.OutputStream
            output.Write(buffer, 0, buffer.Length)
        End Using
    End Sub

    ''' <summary>
    ''' Serves a 500 Internal Server Error response
    ''' </summary>
    Private Sub Serve500(response As System.Net.HttpListenerResponse, errorMessage As String)
        Try
            Dim content As String = $"<html><body><h1>500 - Internal Server Error</h1><p>{errorMessage}</p></body></html>"
            Dim buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(content)

            response.StatusCode = 500
            response.ContentType = "text/html"
            response.ContentLength64 = buffer.Length

            Using output As Stream = response.OutputStream
                output.Write(buffer, 0, buffer.Length)
            End Using
        Catch
            ' Ignore errors when serving error page
        End Try
    End Sub

    ''' <summary>
    ''' Gets the MIME type for a file extension
    ''' </summary>
    Private Function GetMimeType([extension] As String) As String
        ' Expects a lower-case extension with its leading dot. Anything not listed is sent as
        ' application/octet-stream.
        Select Case [extension]
            Case ".html", ".htm" : Return "text/html"
            Case ".css" : Return "text/css"
            Case ".js" : Return "application/javascript"
            Case ".png" : Return "image/png"
            Case ".jpg", ".jpeg" : Return "image/jpeg"
            Case ".gif" : Return "image/gif"
            Case ".svg" : Return "image/svg+xml"
            Case ".ico" : Return "image/x-icon"
            Case ".json" : Return "application/json"
            Case ".xml" : Return "application/xml"
            Case ".pdf" : Return "application/pdf"
            Case Else : Return "application/octet-stream"
        End Select
    End Function

End Class
End Namespace
