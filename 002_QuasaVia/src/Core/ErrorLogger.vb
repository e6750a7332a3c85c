' Records exceptions in an append-only text log in the Logs folder under the application data
' path, then tells the user where that log is. LogException writes a timestamped header for the
' outer exception and calls itself once for each inner exception, indenting each nested entry with
' a tab. The innermost call closes the entry with a dashed line and calls NotifyUser, so the user
' sees one message for each chain. The optional owner window is passed to Message.ShowMessage for
' every message box.
Imports System.IO
Imports System.Windows

Namespace Core
''' <summary>
''' class for handling errors and exceptions.
''' </summary>
Public Class ErrorLogger
    Private _title As String = "BRIDEVIK Utilities Error"
    Private _ownerWindow As Window

    Private ReadOnly Property HasOwner() As Boolean
        Get
            Return _ownerWindow IsNot Nothing
        End Get
    End Property

    Private ReadOnly Property LogDir() As String
        Get
            Return Path.Combine(MVVM.Model.Common.AppDataBasePath(), "Logs")
        End Get
    End Property
    Private ReadOnly Property LogFileName() As String
        Get
            Return "error_log.txt"
        End Get
    End Property

    Private Const DASHES As String = "---------------------------------------------------"

    'Constructor for dialog window
    Public Sub New(viewWindow As Window)
        _ownerWindow = viewWindow
    End Sub

    ''' <summary>
    ''' Writes out all the details of a specified exception to file.
    ''' </summary>
    ''' <param name="logEx">The exception to be logged</param>
    ''' <param name="innerExceptionRecurse">Flag to detect if this is a standard, or subsequent inner exception</param>
    Public Sub LogException(logEx As System.Exception, Optional innerExceptionRecurse As Boolean = False)
        ' Ensure log directory exists, if not, create it
        If IO.Directory.Exists(LogDir) = False Then
            ' Any missing parent folders are created as well, because StreamWriter does not create
            ' the directory for the log file.
            IO.Directory.CreateDirectory(LogDir)
        End If

        Dim LogFile As String = Path.Combine(LogDir, LogFileName)
        ' Passing True asks for file and line data. Frame 0 is the frame nearest the throw point.
        ' GetFrame returns Nothing when the trace has no frames, for example when the exception
        ' was never thrown, and the null checks below handle that case.
        Dim st As New StackTrace(logEx, True)
        Dim sf As StackFrame = st.GetFrame(0)

        Dim MessageString As String = $"Message: {logEx.Message}"
        Dim SourceString As String = $"Source: {logEx.Source}"
        Dim FunctionNameString As String = $"Location: {If(sf?.GetMethod()?.Name, "Unknown")} in {If(sf?.GetFileName(), "Unknown")} (Line {If(sf IsNot Nothing, sf.GetFileLineNumber(), 0)})"
        Dim StackTraceString As String = $"Stack Trace: {logEx.StackTrace}"

        'Add tabs to inner exceptions to scope wich exceptions belong to which function
        If innerExceptionRecurse = True Then
            MessageString = vbTab & MessageString
            SourceString = vbTab & SourceString
            FunctionNameString = vbTab & FunctionNameString
            StackTraceString = vbTab & StackTraceString
        End If

        Try
            ' The second argument makes the writer append, and it creates the file if it does not
            ' exist yet, so entries build up across sessions.
            Using writer As StreamWriter = New StreamWriter(LogFile, True)
                If innerExceptionRecurse = False Then
                    writer.WriteLine(DASHES)
                    writer.WriteLine($"Error Occured: {Date.Now.ToString("yyyy-MM-dd HH:mm:ss")}")
                    writer.WriteLine(DASHES)
                End If
                writer.WriteLine()
                writer.WriteLine(MessageString)
                writer.WriteLine(SourceString)
                writer.WriteLine(FunctionNameString)
                writer.WriteLine(StackTraceString)
                writer.WriteLine()
                ' Only the last exception in the chain draws the closing line, so an outer
                ' exception and its inner ones form one block in the file.
                If logEx.InnerException Is Nothing Then
                    writer.WriteLine(DASHES)
                    writer.WriteLine()
                End If
            End Using
            ' The recursive call runs after the Using block has closed the writer, so the nested
            ' call can open the same file again. With three chained exceptions, LogException runs
            ' three times and NotifyUser runs once, from the third call.
            If logEx.InnerException IsNot Nothing Then
                LogException(logEx.InnerException, True)
            Else
                NotifyUser()
            End If
        Catch ex As System.Exception
            ' Each call catches only its own write failure. If logging an inner exception fails,
            ' that nested call reports it here, and NotifyUser is not shown.
            Message.ShowMessage(New ShowMessageBoxArgs("An error was encountered, and the error log file could not be created. " &
                                                       "Please contact OBTEREL support with the error details below:" &
                                                       vbNewLine & vbNewLine & "Message: " & ex.Message, _title, MessageBoxButtons.OK, MessageBoxIcon.Error), _ownerWindow)
        End Try

    End Sub

    Public Sub NotifyUser()

        Dim logFile As String = Path.Combine(LogDir, LogFileName)
        Dim MessageBoxText As String =
            "The BRIDEVIK Utilities encountered an unexpected error. " &
            "Please contact OBTEREL support with the error log file detailing this problem. " &
            "You can find it here: " & vbNewLine & vbNewLine &
            logFile


        ' Any exception from clearing Topmost is ignored, so the message is still shown.
        If HasOwner Then
            Try
                'Set topmost to false so message box appears over the mvvm tool
                _ownerWindow.Topmost = False
            Catch ex As System.Exception

            End Try
        End If
        Message.ShowMessage(New ShowMessageBoxArgs(MessageBoxText, _title, MessageBoxButtons.OK, MessageBoxIcon.Error), _ownerWindow)
    End Sub

End Class
End Namespace
