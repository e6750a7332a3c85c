' Stand-in for the Windows API Code Pack's common file dialog (Microsoft.WindowsAPICodePack.Dialogs), which is
' not to be had here: the folder picker Core.Message.GetUserFolder shows, over the Windows Forms
' FolderBrowserDialog.
Imports System.Windows.Forms

Namespace Microsoft.WindowsAPICodePack.Dialogs

    Public Enum CommonFileDialogResult
        Ok = 1
        Cancel = 2
    End Enum

    Public Class CommonOpenFileDialog
        Implements IDisposable

        Public Property InitialDirectory As String
        Public Property IsFolderPicker As Boolean
        Public Property Title As String
        ''' <summary>The folder chosen by the last ShowDialog that returned Ok.</summary>
        Public Property FileName As String

        Public Function ShowDialog() As CommonFileDialogResult
            Using dialog As New FolderBrowserDialog()
                dialog.Description = Title
                dialog.SelectedPath = InitialDirectory
                dialog.ShowNewFolderButton = True
                If dialog.ShowDialog() <> DialogResult.OK Then Return CommonFileDialogResult.Cancel
                FileName = dialog.SelectedPath
                Return CommonFileDialogResult.Ok
            End Using
        End Function

        ''' <summary>The dialog is made and freed inside ShowDialog, so nothing is held here.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
