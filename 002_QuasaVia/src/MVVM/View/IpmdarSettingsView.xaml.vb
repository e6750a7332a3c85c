Imports System.ComponentModel
Imports System.Windows.Controls

Namespace MVVM.View

	Public Class IpmdarSettingsView

		Private _viewModel As MVVM.ViewModel.IpmdarSettingsViewModel

		Public Sub New()

			' This call is required by the designer.
			InitializeComponent()

			' Add any initialization after the InitializeComponent() call.

			_viewModel = New MVVM.ViewModel.IpmdarSettingsViewModel(Me)

			Me.DataContext = _viewModel

		End Sub

		''' <summary>
		''' e.Cancel is never set here, so the window always closes, and answering No discards the
		''' unsaved changes.
		''' </summary>
		Private Sub IpmdarSettingsView_Closing(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

			' Give the user a chance to save their changes if necessary
			If _viewModel.IsDirty.Equals(True) Then
				Dim ShowMessageBoxArgs As New QuasaVia.Core.ShowMessageBoxArgs("You have unsaved changes that will be lost upon exiting. Save your changes now?", "IPMDAR - Settings", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question)
				Core.Message.ShowMessage(ShowMessageBoxArgs, Me)

				' The answer is read back from the args object passed to ShowMessage; any reply
				' other than Yes skips saving.
				If ShowMessageBoxArgs.Result.Equals(System.Windows.Forms.DialogResult.Yes) Then
					_viewModel.SaveCurrentProfile()
				End If
			End If

		End Sub

		Private Sub TextBox_TextChanged(sender As Object, e As TextChangedEventArgs)

		End Sub

	End Class

End Namespace
