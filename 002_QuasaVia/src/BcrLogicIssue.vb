''' <summary>
''' Record of one BCR logic issue whose equality and hash use only UID and Cause, so issues
''' differing just in ID or Type collapse together in hash sets and dictionaries.
''' </summary>
Public Class BcrLogicIssue
    Property ID As Integer
    Property UID As String
    Property Cause As String
    Property Type As String

    Public Overrides Function Equals(obj As Object) As Boolean
        If (obj Is Nothing OrElse Not TypeOf obj Is BcrLogicIssue) Then
            Return False
        End If

        Dim other As BcrLogicIssue = CType(obj, BcrLogicIssue)
        Return Me.UID = other.UID AndAlso Me.Cause = other.Cause
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return If(Me.UID, "").GetHashCode() Xor If(Me.Cause, "").GetHashCode()
    End Function
End Class
