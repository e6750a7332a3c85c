Namespace MVVM.Model
Public Module EarnedValueTechnique
    'This element refers to the earned value technique used to evaluate
    'task progress and determine earned value.
    Public Const APPORTIONED_EFFORT As String = "APPORTIONED_EFFORT"
    Public Const LEVEL_OF_EFFORT As String = "LEVEL_OF_EFFORT"
    Public Const MILESTONE As String = "MILESTONE"
    Public Const FIXED_0_100 As String = "FIXED_0_100"
    Public Const FIXED_100_0 As String = "FIXED_100_0"
    ''' <summary>
    ''' FIXED_X_Y covers fixed splits other than 0/100 and 100/0, which have their own values.
    ''' </summary>
    Public Const FIXED_X_Y As String = "FIXED_X_Y"
    Public Const PERCENT_COMPLETE As String = "PERCENT_COMPLETE"
    Public Const STANDARDS As String = "STANDARDS"
    Public Const UNITS As String = "UNITS"
    Public Const OTHER_DISCRETE As String = "OTHER_DISCRETE"
End Module
End Namespace
