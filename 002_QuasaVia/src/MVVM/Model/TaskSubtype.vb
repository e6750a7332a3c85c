' Task subtypes as string codes: risk mitigation, schedule visibility, schedule margin and
' contractual milestone.
Namespace MVVM.Model
Public Module TaskSubtype
    Public Const RISK_MITIGATION_TASK As String = "RISK_MITIGATION_TASK"
    Public Const SCHEDULE_VISIBILITY_TASK As String = "SCHEDULE_VISIBILITY_TASK"
    Public Const SCHEDULE_MARGIN As String = "SCHEDULE_MARGIN"
    Public Const CONTRACTUAL_MILESTONE As String = "CONTRACTUAL_MILESTONE"
End Module
End Namespace
