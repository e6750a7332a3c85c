' Code-behind for an about panel that shows the running version and an update status, and opens
' external links. On load, the version comes from the application info, and
' Model.Common.UpdatePage decides between an "Up to Date" label and an "Update Available" link to
' that page. The email and update links open their URI with Process.Start. The help link calls
' Core.DocumentationManager. Each launch shows a busy cursor and restores the arrow in Finally,
' even if the launch throws.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Forms = System.Windows.Forms

Namespace MVVM.View
Public Class AboutView

#Region "Fields"

    Private Property UpdateURL As String

#End Region

#Region "Events"

    Private Sub linkEmail_RequestNavigate(sender As Object, e As Navigation.RequestNavigateEventArgs) Handles linkEmail.RequestNavigate

        Try

            ' Shows the busy cursor while the mail client starts. The Finally block resets it on
            ' both success and failure.
            Cursor = Cursors.AppStarting
            Process.Start(e.Uri.AbsoluteUri)

        Catch ex As Exception

            ' Process.Start throws when no handler is registered for the link's scheme, so the
            ' user gets a warning instead of an unhandled exception.
            Core.Message.ShowMessage(New Core.ShowMessageBoxArgs("Failed to launch email link. You may not have a default Mail application set on your device.", AddinModule.CurrentInstance.AddinName, Forms.MessageBoxButtons.OK, Forms.MessageBoxIcon.Warning), Nothing)

        Finally

            Cursor = Cursors.Arrow

        End Try
    End Sub

    Private Sub AboutView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        txtVersion.Text = $"{My.Application.Info.Version.Major}.{My.Application.Info.Version.Minor}.{My.Application.Info.Version.Revision}"

        ' An empty value and the "Not Connected" marker both count as no update, and in that case
        ' NavigateUri stays unset.
        If String.IsNullOrEmpty(Model.Common.UpdatePage) OrElse Model.Common.UpdatePage = "Not Connected" Then
            txtUpdateHyperlink.Text = "Up to Date"
        Else
            txtUpdateHyperlink.Text = "Update Available"
            ' UpdatePage must be an absolute URI string, because the Uri constructor throws
            ' otherwise.
            linkUpdate.NavigateUri = New Uri(Model.Common.UpdatePage)
        End If
    End Sub
    Private Sub linkHelp_Click(sender As Object, e As EventArgs) Handles linkHelp.Click


        Try

            Cursor = Cursors.AppStarting
            Core.DocumentationManager.Instance.LaunchHelp()

        Catch ex As Exception

        Finally

            Cursor = Cursors.Arrow

        End Try

    End Sub

    Private Sub linkUpdate_RequestNavigate(sender As Object, e As Navigation.RequestNavigateEventArgs) Handles linkUpdate.RequestNavigate
        Try

            Cursor = Cursors.AppStarting

            ' This uses the same busy-cursor and warning pattern as the email link, but opens the
            ' update page in the default browser.
            Process.Start(e.Uri.AbsoluteUri)

        Catch ex As Exception

            Core.Message.ShowMessage(New Core.ShowMessageBoxArgs("Failed to launch update link. You may not have a default web browser set on your device.", AddinModule.CurrentInstance.AddinName, Forms.MessageBoxButtons.OK, Forms.MessageBoxIcon.Warning), Nothing)

        Finally

            Cursor = Cursors.Arrow

        End Try
    End Sub

#End Region

End Class
End Namespace
