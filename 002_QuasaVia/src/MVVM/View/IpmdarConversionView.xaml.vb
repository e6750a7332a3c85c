' Code-behind for a WPF view that creates its view model, passes it this view, and makes it the
' data context.
Imports System.Windows
Imports System.Windows.Controls
Imports QuasaVia.MVVM.ViewModel

Namespace MVVM.View
Public Class IpmdarConversionView
    Private ReadOnly Property _viewModel As IpmdarConversionViewModel
    Public Sub New()
        InitializeComponent()
        _viewModel = New IpmdarConversionViewModel(Me)
        DataContext = _viewModel
    End Sub
End Class
End Namespace
