Imports QuasaVia.MVVM.ViewModel

Namespace MVVM.View
Public Class MilesToPngView
    Private _viewModel As MilesToPngViewModel

    ''' <summary>
    ''' The view model is created after InitializeComponent, so the window's named controls already
    ''' exist.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        _viewModel = New MilesToPngViewModel(Me)
        DataContext = _viewModel
    End Sub

End Class
End Namespace
