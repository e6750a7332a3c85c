' Pairs a display name with a numeric field id, and ToString returns the name so list controls
' show it.
Namespace MVVM.Model
Public Class FieldItem
    Public Property DisplayName As String
    Public Property FieldId As Long
    Public Sub New(displayName As String, fieldId As Long)
        Me.DisplayName = displayName
        Me.FieldId = fieldId
    End Sub
    Public Overrides Function ToString() As String
        Return DisplayName
    End Function
End Class

End Namespace
