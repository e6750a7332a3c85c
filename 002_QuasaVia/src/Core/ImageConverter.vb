' Builds a bitmap image from a path string supplied by the binding, for use as an image source.
Imports System.Globalization
Imports System.Windows.Data

Namespace Core
Public Class ImageConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, _
         ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert

        Dim imagePath = TryCast(value, String)

        ' Nothing, an empty string or a non-string value yields no image; New Uri throws on a
        ' relative path, so paths must be absolute.
        If String.IsNullOrEmpty(imagePath) Then
            Return Nothing
        End If

        Return New System.Windows.Media.Imaging.BitmapImage(New Uri(imagePath))
    End Function


    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, _
     ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack

        Throw New NotImplementedException()

    End Function
End Class
End Namespace
