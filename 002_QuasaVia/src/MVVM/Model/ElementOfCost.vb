Namespace MVVM.Model
''' <summary>
''' Defines four shared string constants, each holding text that matches its own constant name
''' exactly.
''' </summary>
Public Module ElementOfCost
    Public Const LABOR As String = "LABOR"
    Public Const MATERIAL As String = "MATERIAL"
    Public Const OTHER_DIRECT_COSTS As String = "OTHER_DIRECT_COSTS"
    Public Const SUBCONTRACT As String = "SUBCONTRACT"
End Module
End Namespace
