Imports System.Windows
Imports System.Windows.Controls
Imports QuasaVia.MVVM.ViewModel

Namespace MVVM.View
Public Class ExportBcrView

#Region "Fields"

    Private _viewModel As ExportBcrViewModel

#End Region

#Region "Constructor"

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _viewModel = New ExportBcrViewModel(Me)
        DataContext = _viewModel

    End Sub

#End Region

#Region "UI Events"

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)

        ' Focus moves to the BCR box once the window shows, so the user can type without clicking
        ' first.
        txtBCR.Focus()

    End Sub

#End Region

End Class
End Namespace
