' Basic task kinds as string codes; ACTIVITY has the same text as the TaskPlanningLevel constant.
Namespace MVVM.Model
Public Module TaskType
    Public Const ACTIVITY As String = "ACTIVITY"
    Public Const MILESTONE As String = "MILESTONE"
    Public Const SUMMARY As String = "SUMMARY"
    Public Const HAMMOCK As String = "HAMMOCK"
End Module
End Namespace
