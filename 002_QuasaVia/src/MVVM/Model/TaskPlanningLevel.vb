' Planning levels for tasks as string codes, listed from the summary-level planning package down
' to the individual activity.
Namespace MVVM.Model
Public Module TaskPlanningLevel
    Public Const SUMMARY_LEVEL_PLANNING_PACKAGE As String = "SUMMARY_LEVEL_PLANNING_PACKAGE"
    Public Const CONTROL_ACCOUNT As String = "CONTROL_ACCOUNT"
    Public Const PLANNING_PACKAGE As String = "PLANNING_PACKAGE"
    Public Const WORK_PACKAGE As String = "WORK_PACKAGE"
    Public Const ACTIVITY As String = "ACTIVITY"
End Module
End Namespace
