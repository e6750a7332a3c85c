Namespace MVVM.Model
''' <summary>
''' The value of one task custom field for one task. With a lookup the field text is replaced by
''' its code from the profile's lookup table; text not in the table gives Nothing.
''' </summary>
Public Class IpmdarTaskCustomFieldValues
    Public Property TaskID As String
    Public Property CustomFieldID As String
    Public Property Value As String

    Public Sub Gather(ByVal settings As IpmdarSettings, ByVal msTask As Microsoft.Office.Interop.MSProject.Task, ByVal sCustomFieldID As String, ByVal sFieldName As String, ByVal lFieldConstant As Long, ByVal useGuid As Boolean, ByVal useLookup As Boolean)
        Try
            Me.TaskID = TaskKey(msTask, useGuid)
            Me.CustomFieldID = sCustomFieldID

            Dim sFieldText As String = msTask.GetField(lFieldConstant)
            If useLookup AndAlso settings.DictLookupFieldTables.ContainsKey(sFieldName) Then
                If settings.DictLookupFieldTables(sFieldName).ContainsKey(sFieldText) Then Me.Value = settings.DictLookupFieldTables(sFieldName)(sFieldText)
            Else
                Me.Value = sFieldText
            End If

            IpmdarConstants.TrimAllProperties(Me)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
End Class
End Namespace
