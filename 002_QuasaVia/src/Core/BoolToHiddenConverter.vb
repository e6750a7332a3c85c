' Shows or hides an element from a bound Boolean, using Hidden rather than Collapsed so the
' element keeps its layout space while invisible. ConvertBack maps Visible to True and anything
' else to False.
Imports System.Windows
Imports System.Windows.Data

Namespace Core
Public Class BoolToHiddenConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If CBool(value) Then
            Return Visibility.Visible
        End If

        Return Visibility.Hidden
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        If value = Visibility.Hidden Then Return False
        If value = Visibility.Visible Then Return True

        ' Collapsed, or any non-Visibility value, converts back as False.
        Return False
    End Function
End Class
End Namespace
