' Gives WPF bindings a one-way visibility test on text, typically used to show a placeholder only
' while a text value is blank. Converting back is refused, so the binding must stay one-way.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace Core
''' <summary>
''' Return Visibility Visible if the value is blank or whitespace
''' Otherwise return Collapsed.
''' </summary>
Public Class EmptyTextToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' TryCast yields Nothing for a non-string value, so a number or any other type is treated
        ' as blank and also gives Visible.
        Return If(String.IsNullOrWhiteSpace(TryCast(value, String)), Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Throwing here means a TwoWay binding on this converter fails as soon as it tries to
        ' write back.
        Throw New NotSupportedException()
    End Function
End Class
End Namespace
