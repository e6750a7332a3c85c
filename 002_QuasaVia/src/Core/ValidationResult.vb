' Holds the result of a validation check, plus helpers that show its message in a box owned by the
' given window.
Namespace Core
Public Class ValidationResult
    Public Shared Function Success() As ValidationResult
        Return New ValidationResult With {.IsValid = True}
    End Function

    Public Shared Function Failure(ByVal message As String) As ValidationResult
        Return New ValidationResult With {.IsValid = False, .Message = message}
    End Function


    ''' <summary>
    ''' A warning is still valid but carries a message, so callers tell it apart from Success by
    ''' Message rather than by IsValid.
    ''' </summary>
    Public Shared Function Warning(ByVal message As String) As ValidationResult
        Return New ValidationResult With {.IsValid = True, .Message = message}
    End Function

    Public Property IsValid() As Boolean
    Public Property Message() As String

    Public Sub Show(viewWindow As System.Windows.Window, windowTitle As String)
        Core.Message.ShowMessage(New ShowMessageBoxArgs(Me.Message, windowTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation), viewWindow)
    End Sub

    Public Function WarnUserAndGetResult(viewWindow As System.Windows.Window, windowTitle As String) As System.Windows.MessageBoxResult
        Dim showMsgBoxArg As New ShowMessageBoxArgs(Me.Message, windowTitle, System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Exclamation)
        Core.Message.ShowMessage(showMsgBoxArg, viewWindow)
        ' Returns whatever Result ShowMessage left on the args, which is how the Yes/No choice
        ' reaches the caller.
        Return showMsgBoxArg.Result
    End Function


End Class
End Namespace
