Imports System.Windows
Imports System.Windows.Controls
Imports QuasaVia.MVVM.ViewModel

Namespace MVVM.View
Public Class ImportStatusView

#Region "Fields"

    Private _viewModel As ImportStatusViewModel

#End Region

#Region "Constructor"

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _viewModel = New ImportStatusViewModel(Me)
        ' The view model gets this window and also serves as its data context for bindings.
        DataContext = _viewModel

    End Sub

#End Region

End Class
End Namespace
