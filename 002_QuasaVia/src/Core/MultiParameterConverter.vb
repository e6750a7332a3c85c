' Gathers the values of a WPF MultiBinding into a single object array, so several bound values can
' travel as one parameter. It works one-way only.
Imports System.Globalization
Imports System.Windows.Data

Namespace Core
''' <summary>
''' Converter to allow multiple parameters to be set.
''' </summary>
Public Class MultiParameterConverter
    Implements IMultiValueConverter
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' Clone gives a shallow copy: the receiver gets its own array, but the element objects are
        ' shared with the binding.
        Return values.Clone()
    End Function
    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        ' Any write-back through this converter throws.
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
