' Severity strings; note that CRITICAL's value is the text "ERROR", not "CRITICAL".
Namespace MVVM.Model
Public Module ErrorSeverity
    Public Const CRITICAL As String = "ERROR"
    Public Const WARNING As String = "WARNING"
End Module
End Namespace
