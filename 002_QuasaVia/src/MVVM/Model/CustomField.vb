' Fixed string identifiers for ten numbered custom field slots; each constant's value equals its
' name, so the text can be compared or written directly.
Namespace MVVM.Model
Public Module CustomField
    Public Const FIELD_01 As String = "FIELD_01"
    Public Const FIELD_02 As String = "FIELD_02"
    Public Const FIELD_03 As String = "FIELD_03"
    Public Const FIELD_04 As String = "FIELD_04"
    Public Const FIELD_05 As String = "FIELD_05"
    Public Const FIELD_06 As String = "FIELD_06"
    Public Const FIELD_07 As String = "FIELD_07"
    Public Const FIELD_08 As String = "FIELD_08"
    Public Const FIELD_09 As String = "FIELD_09"
    Public Const FIELD_10 As String = "FIELD_10"
End Module
End Namespace
