' String codes for the two duration units, days and hours.
Namespace MVVM.Model
Public Module DurationUnits
    Public Const DAYS As String = "DAYS"
    Public Const HOURS As String = "HOURS"
End Module
End Namespace
