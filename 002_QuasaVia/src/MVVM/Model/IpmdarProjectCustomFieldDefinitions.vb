Namespace MVVM.Model
''' <summary>
''' Defines one project custom field; its values are in IpmdarProjectCustomFieldValues under the
''' same ID.
''' </summary>
Public Class IpmdarProjectCustomFieldDefinitions
    Public Property CustomFieldID As String
    Public Property Name As String
    Public Property Comments As String
End Class
End Namespace
