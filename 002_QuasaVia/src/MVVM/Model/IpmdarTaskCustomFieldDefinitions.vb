Imports Newtonsoft.Json

Namespace MVVM.Model
''' <summary>
''' Defines one task custom field. UseLookup is the profile's choice for the field and is not
''' exported.
''' </summary>
Public Class IpmdarTaskCustomFieldDefinitions
    Public Property CustomFieldID As String
    Public Property Name As String
    Public Property Comments As String
    <JsonIgnore()>
    Public Property UseLookup As Boolean
End Class
End Namespace
