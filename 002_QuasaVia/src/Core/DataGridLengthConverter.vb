' Converts a numeric width from the binding into a DataGrid column length in pixels, and falls
' back to automatic sizing otherwise.
Imports System.Globalization
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace Core
Public Class DataGridLengthConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, _
        ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Only a boxed Double qualifies: 120.0 becomes 120 pixels, while an Integer 120 or Nothing
        ' falls through to Auto.
        If TypeOf value Is Double Then
            Return New DataGridLength(CDbl(value), DataGridLengthUnitType.Pixel)
        End If
        Return DataGridLength.Auto
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, _
        ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack

        Throw New NotImplementedException()

    End Function
End Class
End Namespace
