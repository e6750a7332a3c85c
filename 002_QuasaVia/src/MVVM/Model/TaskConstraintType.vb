' Task constraint kinds as string codes whose values equal their names: hard no-earlier and
' no-later limits, must-on dates, the softer SHOULD_ variants, resource-leveling delays, a
' deadline and a catch-all.
Namespace MVVM.Model
Public Module TaskConstraintType
    Public Const START_NO_EARLIER_THAN As String = "START_NO_EARLIER_THAN"
    Public Const FINISH_NO_EARLIER_THAN As String = "FINISH_NO_EARLIER_THAN"
    Public Const START_NO_LATER_THAN As String = "START_NO_LATER_THAN"
    Public Const FINISH_NO_LATER_THAN As String = "FINISH_NO_LATER_THAN"
    Public Const MUST_START_ON As String = "MUST_START_ON"
    Public Const MUST_FINISH_ON As String = "MUST_FINISH_ON"
    Public Const AS_LATE_AS_POSSIBLE As String = "AS_LATE_AS_POSSIBLE"
    Public Const SHOULD_START_NO_LATER_THAN As String = "SHOULD_START_NO_LATER_THAN"
    Public Const SHOULD_FINISH_NO_LATER_THAN As String = "SHOULD_FINISH_NO_LATER_THAN"
    Public Const SHOULD_START_ON As String = "SHOULD_START_ON"
    Public Const SHOULD_FINISH_ON As String = "SHOULD_FINISH_ON"
    Public Const RESOURCE_LEVELING_START_DELAY As String = "RESOURCE_LEVELING_START_DELAY"
    Public Const RESOURCE_LEVELING_FINISH_DELAY As String = "RESOURCE_LEVELING_FINISH_DELAY"
    Public Const DEADLINE As String = "DEADLINE"
    ''' <summary>
    ''' OTHER covers any constraint that none of the listed codes describes.
    ''' </summary>
    Public Const OTHER As String = "OTHER"
End Module
End Namespace
