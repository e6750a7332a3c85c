Namespace MVVM.Model
''' <summary>
''' Values are written as text, so changing a spelling changes the output.
''' </summary>
Public Module ContractorIDCode
    'This refers to certain contractor-provided codes that may be associated with the Organization element.
    Public Const DUNS As String = "DUNS"
    Public Const DUNS_PLUS_4 As String = "DUNS_PLUS_4"
    Public Const CAGE As String = "CAGE"
End Module
End Namespace
