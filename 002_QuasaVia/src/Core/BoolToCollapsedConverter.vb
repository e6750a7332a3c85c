' Turns a Boolean binding value into a WPF visibility: True shows the element, and anything else
' collapses it so it takes no layout space.
Imports System.Globalization
Imports System.Windows.Data

Namespace Core
Public Class BoolToCollapsedConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, _
        ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' CBool turns Nothing into False, so a null source collapses the element; a value CBool
        ' cannot convert throws.
        If CBool(value) = True Then
            Return Windows.Visibility.Visible
        Else
            Return Windows.Visibility.Collapsed
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, _
        ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If value = Windows.Visibility.Collapsed Then
            Return False
        ElseIf value = Windows.Visibility.Visible Then
            Return True
        Else
            Return False
        End If
    End Function

End Class
End Namespace
