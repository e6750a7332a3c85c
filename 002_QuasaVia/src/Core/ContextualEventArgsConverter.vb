' Binding converter that wraps an incoming EventArgs in a ContextualEventArgs, using the converter
' parameter as the context object.
Imports System.Globalization
Imports System.Windows.Data

Namespace Core
Public Class ContextualEventArgsConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, _
         ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert

        If TypeOf value Is EventArgs Then

            Return New ContextualEventArgs(DirectCast(value, EventArgs), parameter)

        End If

        ' Any value that is not an EventArgs, including Nothing, returns Binding.DoNothing, so the
        ' binding leaves its target unchanged.
        Return Binding.DoNothing
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, _
        ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack

        Throw New NotImplementedException()

    End Function
End Class
End Namespace
