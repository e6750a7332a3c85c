' Stand-in for Milestones Professional's chart document, the automation object that opening a chart file
' (.ml*) gives: what MilesToPngModel calls on it, late bound. It draws no chart: every chart file has one page,
' and saving a page writes a blank PNG image.
Imports System.Drawing
Imports System.Drawing.Imaging

Namespace Milestones

    Public Class ChartDocument

        Private Const PageCount As Integer = 1
        Private _currentPage As Integer = 1
        Private _closed As Boolean

        Public Sub SetInternetPublishingOptions(option1 As Object, option2 As Object, option3 As Object, option4 As Object,
                                                option5 As Object, option6 As Object, option7 As Object, option8 As Object,
                                                option9 As Object, option10 As Object, option11 As Object, option12 As Object,
                                                option13 As Object, option14 As Object, option15 As Object, option16 As Object)
            CheckOpen() ' nothing is published here
        End Sub

        Public Function GetNumberOfPages() As Integer
            CheckOpen()
            Return PageCount
        End Function

        Public Sub SetCurrentPage(page As Integer)
            CheckOpen()
            If page < 1 OrElse page > PageCount Then Throw New ArgumentOutOfRangeException(NameOf(page), page, "No such page in the chart.")
            _currentPage = page
        End Sub

        ''' <summary>Writes the current page to path as a (blank) PNG image, replacing any file there.</summary>
        Public Sub SaveBitmap(path As String)
            CheckOpen()
            Using image As New Bitmap(16, 16)
                Using g As Graphics = Graphics.FromImage(image)
                    g.Clear(Color.White)
                End Using
                image.Save(path, ImageFormat.Png)
            End Using
        End Sub

        ''' <summary>Closes the document; "NoSave" (the only option used) leaves the chart file as it was.</summary>
        Public Sub Close(saveOption As String)
            _closed = True
        End Sub

        Private Sub CheckOpen()
            If _closed Then Throw New InvalidOperationException("The chart document is closed.")
        End Sub
    End Class

End Namespace
