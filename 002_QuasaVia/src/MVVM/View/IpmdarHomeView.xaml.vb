' Window that creates its own view model, handing it this window, and binds its XAML to it.
Imports System.Windows
Imports QuasaVia.MVVM.ViewModel

Namespace MVVM.View
Public Class IpmdarHomeView
    Inherits Window

    Private _viewModel As IpmdarHomeViewModel

    Public Sub New()
        InitializeComponent()

        _viewModel = New IpmdarHomeViewModel(Me)
        ' The XAML bindings resolve against this view model.
        DataContext = _viewModel
    End Sub
End Class
End Namespace
