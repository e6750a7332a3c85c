' Plain pair of strings: a custom field identifier and its value.
Namespace MVVM.Model
Public Class IpmdarProjectCustomFieldValues
    Public Property CustomFieldID As String
    Public Property Value As String
End Class
End Namespace
