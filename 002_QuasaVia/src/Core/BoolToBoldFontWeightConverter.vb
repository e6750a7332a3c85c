' Maps a bound Boolean to a font weight for WPF bindings: true gives Bold and anything else gives
' Normal. ConvertBack reverses that mapping, and any weight other than Bold reads as False.
Imports System.Windows
Imports System.Windows.Data

Namespace Core
Public Class BoolToBoldFontWeightConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' CBool accepts anything the language can convert to Boolean, and an unconvertible value
        ' throws instead of falling through to Normal.
        If CBool(value) Then
            Return FontWeights.Bold
        End If

        Return FontWeights.Normal
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        If value = FontWeights.Bold Then Return True
        If value = FontWeights.Normal Then Return False

        ' Any weight other than Bold or Normal, such as SemiBold, converts back as False.
        Return False
    End Function
End Class
End Namespace
