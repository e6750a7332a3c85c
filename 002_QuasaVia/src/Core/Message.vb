' Holds the dialogs the add-in shows to its user: message boxes, file open and save pickers, a
' folder picker, and a helper that lets the user choose a Project file and opens it read-only.
' Dialogs with a WPF owner run through that window's Dispatcher, so they execute on the window's
' thread and block the caller until closed. They also wrap the window's handle in a NativeWindow
' so a Windows Forms dialog can be modal over it. Each picker returns an empty string when nothing
' was chosen.
Imports System.Windows
Imports Microsoft.WindowsAPICodePack.Dialogs

Namespace Core
Friend Module Message
    ''' <summary>
    ''' Displays standard BRIDEVIK messages for program GUI options 
    ''' </summary>
    Public Sub ShowMessage(ByVal messageBoxArgs As ShowMessageBoxArgs, Optional ByVal viewWindow As Window = Nothing)
        ' Without an owner window, the box is shown on the calling thread with no owner.
        If viewWindow Is Nothing Then
            messageBoxArgs.Result = MessageBox.Show(messageBoxArgs.Message,
                                                    messageBoxArgs.Title,
                                                    messageBoxArgs.Buttons,
                                                    messageBoxArgs.Icon)
        Else
            ' Invoke runs the lambda synchronously on the window's thread. Result therefore
            ' already holds the clicked button when ShowMessage returns, and callers can read it
            ' from the same args object.
            viewWindow.Dispatcher.Invoke(Sub()
                                             messageBoxArgs.Result = MessageBox.Show(viewWindow,
                                                                                     messageBoxArgs.Message,
                                                                                     messageBoxArgs.Title,
                                                                                     messageBoxArgs.Buttons,
                                                                                     messageBoxArgs.Icon)
                                         End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Returns the opened project, or Nothing when the user cancels or picks a file whose name
    ''' matches the active project. Other failures are passed on to the caller.
    ''' </summary>
    Public Function GetProjectFileFromUser(ByRef parentWindow As Window, ByVal projectApp As Microsoft.Office.Interop.MSProject.Application, ByVal dialogTitle As String) As Microsoft.Office.Interop.MSProject.Project
        Try
            ' Filter index 1 selects the only filter, and the dialog starts in the active
            ' project's folder.
            Dim ResourceFile As String = GetUserFile(parentWindow,
                                                         dialogTitle,
                                                         "Microsoft Project Files (*.mpp)|*.mpp",
                                                         1,
                                                         projectApp.ActiveProject.Path & "\")
            If ResourceFile = "" Then
                Return Nothing
            End If
            ' Get name of schedule
            Dim projectName As String = System.IO.Path.GetFileName(ResourceFile)
            'Look for schedule is same as current one
            If (projectName = projectApp.ActiveProject.Name) Then
                ShowMessage(New ShowMessageBoxArgs("The file selected has the same filename as the currently open schedule. " &
                                                   "Please select a different project file or rename one of the schedules.",
                                           dialogTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation),
                            parentWindow)
                Return Nothing
            End If

            'Get original security level
            Dim previousState As Microsoft.Office.Core.MsoAutomationSecurity = projectApp.AutomationSecurity
            'Lower security level
            projectApp.AutomationSecurity = Microsoft.Office.Core.MsoAutomationSecurity.msoAutomationSecurityForceDisable
            Try
                'Open prospective schedule in read only
                projectApp.FileOpenEx(ResourceFile,
                                      ReadOnly:=True)
            Finally
                'Return security level back to previous, also when the file fails to open
                projectApp.AutomationSecurity = previousState
            End Try
            'Work with schedule and close
            Return projectApp.Projects(ResourceFile)

        Catch ex As System.Exception
            Throw ex
        End Try
    End Function

    Public Function GetUserFile(ByVal parentView As Window,
                                ByVal title As String,
                                ByVal fileFilter As String,
                                ByVal filterIndex As Integer,
                                Optional ByVal initialDir As String = "") As String
        ' NativeWindow adapts the WPF window's handle to the IWin32Window owner that ShowDialog
        ' expects, so the file dialog stays modal over that window.
        Dim parentWindow As New System.Windows.Forms.NativeWindow()
        Dim selectedFile As String = ""

        Try
            ' The handle lookup and the dialog both run inside the window's Dispatcher, because
            ' WPF objects may only be used from the thread that owns them.
            parentView.Dispatcher.Invoke(Sub()
                                             parentWindow.AssignHandle(New System.Windows.Interop.WindowInteropHelper(parentView).Handle)
                                             selectedFile = ""

                                             'Show file dialog
                                             Using dlg As New System.Windows.Forms.OpenFileDialog
                                                 'Initilize values
                                                 dlg.CheckFileExists = True
                                                 dlg.CheckPathExists = True
                                                 'Dialog title
                                                 dlg.Title = title
                                                 'Filters
                                                 dlg.Filter = fileFilter
                                                 dlg.FilterIndex = filterIndex

                                                 ' An empty initialDir leaves the starting folder to
                                                 ' the dialog's own default.
                                                 dlg.InitialDirectory = initialDir

                                                 'Get file
                                                 If dlg.ShowDialog(parentWindow) = Forms.DialogResult.OK Then
                                                     selectedFile = dlg.FileName
                                                 End If
                                             End Using
                                         End Sub)
        Catch ex As System.Exception

        Finally
            ' Lets go of the window's handle, which the dialog only needed as its owner.
            parentWindow.ReleaseHandle()
        End Try

        ' Empty when the user cancelled, or when an exception was caught before a file was chosen.
        Return selectedFile
    End Function

    ''' <summary>
    ''' Follows the same pattern as GetUserFile, but for choosing a file name to save to. When
    ''' initialFullFileName is given, it is split into the starting folder and the suggested name.
    ''' </summary>
    Public Function GetUserSaveFile(ByVal parentView As Window,
                                    ByVal title As String,
                                    ByVal fileFilter As String,
                                    ByVal filterIndex As Integer,
                                    Optional ByVal initialFullFileName As String = "") As String
        Dim selectedFile As String = ""
        Dim parentWindow As New System.Windows.Forms.NativeWindow()

        Try
            parentView.Dispatcher.Invoke(Sub()
                                             Using saveDialog As New System.Windows.Forms.SaveFileDialog()
                                                 saveDialog.Title = title
                                                 saveDialog.Filter = fileFilter
                                                 saveDialog.FilterIndex = filterIndex

                                                 If Not String.IsNullOrEmpty(initialFullFileName) Then
                                                     saveDialog.InitialDirectory = IO.Path.GetDirectoryName(initialFullFileName)
                                                     saveDialog.FileName = IO.Path.GetFileName(initialFullFileName)
                                                 End If

                                                 parentWindow.AssignHandle(New System.Windows.Interop.WindowInteropHelper(parentView).Handle)

                                                 If saveDialog.ShowDialog(parentWindow) = System.Windows.Forms.DialogResult.OK Then
                                                     selectedFile = saveDialog.FileName
                                                 End If
                                             End Using
                                         End Sub)
        Catch ex As System.Exception
            ' Returning here still runs the Finally block, so the handle is released on failure as
            ' well.
            Return selectedFile
        Finally
            parentWindow.ReleaseHandle()
        End Try

        Return selectedFile
    End Function

    ''' <summary>
    ''' Uses the Code Pack folder picker with no owner window and no Dispatcher call, so it runs on
    ''' the caller's thread. It starts in initialDirectory, or in the desktop when that is blank,
    ''' and returns the chosen folder or an empty string on cancel.
    ''' </summary>
    Public Function GetUserFolder(ByVal dialogTitle As String, Optional ByVal initialDirectory As String = Nothing) As String

        'Create
        Dim userFolder As String

        Using dlg As New CommonOpenFileDialog
            If Not String.IsNullOrWhiteSpace(initialDirectory) Then
                userFolder = initialDirectory
            Else
                userFolder = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
            End If
            dlg.InitialDirectory = userFolder
            dlg.IsFolderPicker = True
            dlg.Title = dialogTitle

            If dlg.ShowDialog = CommonFileDialogResult.Ok Then
                Return dlg.FileName
            Else
                Return ""
            End If
        End Using
    End Function

End Module
End Namespace
