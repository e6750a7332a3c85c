' Holds one issue record with two numeric identifiers and a description, all set by the
' constructor.
Namespace MVVM.Model
    Public Class StatusLogicIssue
        Public Property ID As Long
        Public Property UID As Long
        Public Property Description As String

        Public Sub New(id As Long, uid As Long, description As String)
            Me.ID = id
            Me.UID = uid
            Me.Description = description
        End Sub
    End Class
End Namespace
