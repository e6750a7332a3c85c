Imports System.Diagnostics
Imports System.IO
Imports System.Windows.Forms

Namespace Core
''' <summary>
''' Manages local documentation access from within the add-in
''' </summary>
Public Class DocumentationManager

    ''' <summary>
    ''' Created lazily by Instance and shared by every caller, so the running server and any path
    ''' the user types stay in effect for later help launches.
    ''' </summary>
    Private Shared _instance As DocumentationManager
    Private _server As LocalDocumentationServer
    Private _documentationPath As String

    ''' <summary>
    ''' Singleton instance of the DocumentationManager
    ''' </summary>
    Public Shared ReadOnly Property Instance As DocumentationManager
        Get
            ' The first read creates the manager and resolves the documentation path once; later
            ' reads reuse it.
            If _instance Is Nothing Then
                _instance = New DocumentationManager()
            End If
            Return _instance
        End Get
    End Property

    ''' <summary>
    ''' Private so that the only instance comes from Instance.
    ''' </summary>
    Private Sub New()
        ' Determine documentation path - check both development and deployment locations
        _documentationPath = GetDocumentationPath()
    End Sub

    ''' <summary>
    ''' Determines the correct documentation path based on environment
    ''' </summary>
    Private Function GetDocumentationPath() As String
        ' Checks the folder next to the assembly, then the Program Files install folder. If
        ' neither exists, the assembly-relative path is still returned so LaunchHelp can detect
        ' the missing folder and prompt.
        Try
            ' Try current assembly location first (for both dev and deployed scenarios)
            Dim assemblyDir As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
            Dim devPath As String = Path.Combine(assemblyDir, "Documentation", "site")

            ' Check if documentation exists next to the assembly
            If Directory.Exists(devPath) Then
                Return devPath
            End If

            ' Try Program Files location
            Dim programFilesPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "BRIDEVIK Utilities", "Documentation", "site")
            If Directory.Exists(programFilesPath) Then
                Return programFilesPath
            End If

            ' Fallback to current assembly location
            Return Path.Combine(assemblyDir, "Documentation", "site")
        Catch ex As Exception
            ' Try Application startup location as last resort
            Dim appStartupPath As String = Path.Combine(Application.StartupPath, "Documentation", "site")
            ' Reached only if resolving the assembly location throws. Whether this folder exists
            ' is not checked here.
            Return appStartupPath
        End Try
    End Function

    ''' <summary>
    ''' Launches the documentation in the default web browser
    ''' </summary>
    Public Sub LaunchHelp()
        Try
            ' Check if local documentation exists
            If Not Directory.Exists(_documentationPath) Then
                ' Try to suggest documentation path if not found
                Dim userPath As String = InputBox("The documentation files were not found in the expected location." & vbNewLine &
                                                "Please enter the path to the documentation folder or click Cancel to open online help:", "Documentation Not Found")

                ' InputBox returns an empty string on Cancel, so Cancel and a blank answer both
                ' fall back to online help.
                If Not String.IsNullOrWhiteSpace(userPath) Then
                    _documentationPath = userPath.Trim()
                    ' The recursive call checks the new path again. A wrong path prompts again,
                    ' until the user gives an existing folder or an empty answer.
                    LaunchHelp() ' Try again with the new path
                    Return
                Else
                    ' User cancelled, fall back to online
                    Process.Start(AddinModule.CurrentInstance.HELPURL)
                    Return
                End If
            End If

            ' Start local documentation server if not already running
            If _server Is Nothing OrElse Not _server.IsRunning Then
                ' A running server is reused. StartDocumentationServer throws on failure, which
                ' lands in the Catch below and opens online help.
                StartDocumentationServer()
            End If

            If _server IsNot Nothing AndAlso _server.IsRunning Then
                ' Open ribbon documentation
                Process.Start(_server.ServerUrl)
            Else
                Process.Start(AddinModule.CurrentInstance.HELPURL)
            End If

        Catch ex As Exception
            ' Log the error
            Dim logger As New ErrorLogger(Nothing)
            ' LogException also shows the user an error notice, without an owner window, before
            ' online help is opened.
            logger.LogException(ex, False)

            ' Fallback to online documentation
            Try
                Process.Start(AddinModule.CurrentInstance.HELPURL)
            Catch ex2 As Exception
                ' Reached only when the online help URL cannot be launched either.
                MessageBox.Show("Unable to launch help documentation. Please contact OBTEREL support.",
                              "Help Documentation Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Starts the local documentation server
    ''' </summary>
    Private Sub StartDocumentationServer()
        ' Any previous server is stopped first so its listener releases its port. 8080 is only the
        ' first port tried and the server may bind a higher one, so callers use ServerUrl rather
        ' than assuming 8080.
        Try
            If _server IsNot Nothing Then
                _server.StopServer()
            End If

            _server = New LocalDocumentationServer(_documentationPath, 8080)
            If Not _server.Start() Then
                _server = Nothing
                Throw New Exception("Failed to start documentation server")
            End If
        Catch ex As Exception
            _server = Nothing
            ' Every failure leaves _server as Nothing and is rethrown carrying only the message.
            ' LaunchHelp relies on this throw to fall back to online help.
            Throw New Exception($"Could not start documentation server: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Stops the local documentation server
    ''' </summary>
    Public Sub StopDocumentationServer()
        ' Can be called when no server was started. Errors are ignored so shutdown can continue.
        Try
            _server?.StopServer()
            _server = Nothing
        Catch ex As Exception
            ' Ignore errors during cleanup
        End Try
    End Sub

    ''' <summary>
    ''' Checks if local documentation is available
    ''' </summary>
    Public Function IsDocumentationAvailable() As Boolean
        ' Requires index.html at the root because the server maps "/" to that file.
        Return Directory.Exists(_documentationPath) AndAlso
               File.Exists(Path.Combine(_documentationPath, "index.html"))
    End Function

    ''' <summary>
    ''' Gets the documentation path being used
    ''' </summary>
    Public ReadOnly Property DocumentationPath As String
        Get
            Return _documentationPath
        End Get
    End Property
End Class
End Namespace
