' Stand-in for the Microsoft Excel object library (Microsoft.Office.Interop.Excel): the constants the add-in's
' import models name, with Excel's values.
Namespace Microsoft.Office.Interop.Excel

    Public Enum XlDirection
        xlUp = -4162
        xlDown = -4121
        xlToLeft = -4159
        xlToRight = -4161
    End Enum

    Public Enum XlHAlign
        xlHAlignCenter = -4108
        xlHAlignLeft = -4131
        xlHAlignRight = -4152
    End Enum

    Public Enum XlVAlign
        xlVAlignCenter = -4108
    End Enum

    Public Enum XlPattern
        xlPatternSolid = 1
    End Enum

    Public Enum XlColorIndex
        xlColorIndexAutomatic = -4105
    End Enum

    Public Enum XlLineStyle
        xlContinuous = 1
    End Enum

    ''' <summary>
    ''' Only xlThin here; Excel's XlBorderWeight also has xlHairline, xlMedium and xlThick.
    ''' </summary>
    Public Enum XlBorderWeight
        xlThin = 2
    End Enum

    Public Enum XlFormatConditionType
        xlExpression = 2
    End Enum

    Public Enum XlPasteType
        xlPasteFormats = -4122
    End Enum

    Public Enum XlPasteSpecialOperation
        xlPasteSpecialOperationNone = -4142
    End Enum

End Namespace
