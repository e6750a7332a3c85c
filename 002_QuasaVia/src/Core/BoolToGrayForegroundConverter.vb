' Dims text for WPF bindings: a true value gives a black foreground and anything else gives gray.
' ConvertBack turns Black into True and every other brush into False.
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Core
Public Class BoolToGrayForegroundConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' The shared static Black and Gray brushes are returned, so ConvertBack below can match
        ' them directly.
        If CBool(value) Then
            Return Brushes.Black
        End If

        Return Brushes.Gray
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        If value = Brushes.Black Then Return True
        If value = Brushes.Gray Then Return False

        ' A custom or differently colored brush falls through to here and reads as False.
        Return False
    End Function
End Class
End Namespace
