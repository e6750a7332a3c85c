' The four predecessor-successor link types as string codes whose values equal their names.
Namespace MVVM.Model
Public Module TaskRelationshipType
    Public Const FINISH_TO_START As String = "FINISH_TO_START"
    Public Const START_TO_START As String = "START_TO_START"
    Public Const FINISH_TO_FINISH As String = "FINISH_TO_FINISH"
    Public Const START_TO_FINISH As String = "START_TO_FINISH"
End Module
End Namespace
