Imports QuasaVia.MVVM.ViewModel

Namespace MVVM.View
Public Class SettingsView
    Dim _viewModel As SettingsViewModel

    ''' <summary>
    ''' The view model gets this window only after InitializeComponent has built its controls.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _viewModel = New SettingsViewModel(Me)
        Me.DataContext = _viewModel

    End Sub

End Class
End Namespace
