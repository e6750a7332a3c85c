' Binding converter that puts a configurable text prefix in front of the string form of the bound
' value.
Imports System.Globalization
Imports System.Windows.Data

Namespace Core

    Public Class PrefixValueConverter
        Implements IValueConverter

        Public Property Prefix() As String


        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, _
             ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' With Prefix set to "Task ", a value of 5 gives "Task 5"; a null value leaves just
            ' the prefix.
            Return Prefix + (value?.ToString)

        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, _
            ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack

            Throw New NotImplementedException()

        End Function

    End Class

End Namespace
