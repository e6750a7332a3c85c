' Flips a bound Boolean for WPF bindings, using the same negation in both directions so a two-way
' binding reverses its value each way.
Imports System.Windows.Data

Namespace Core
Public Class BoolNegationConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' With Object operands the Not is resolved at run time, so a non-Boolean value goes
        ' through the language's own Not rules.
        Return Not value
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Not value
    End Function
End Class
End Namespace
