' Shows a list of arbitrary error objects, copies them to the clipboard as a tab-separated table,
' and moves Microsoft Project's selection to a task named by a command parameter. The constructor
' wires both RelayCommands and copies the given sequence into an ObservableCollection. Each
' property setter raises a change notification. Copying reads columns by reflection from the first
' item's type. Selection parses the parameter, confirms the task exists, then locates it with
' Find.
Imports QuasaVia.Core
Imports QuasaVia.MVVM.Model
Imports QuasaVia.MVVM.View
Imports System.Collections.ObjectModel

Namespace MVVM.ViewModel
    Partial Public Class ErrorViewModel
        Inherits ObservableObject

        ' Properties
        Private _errorList As ObservableCollection(Of Object)
        Private _copyToClipboardCommand As RelayCommand
        Private _selectTaskCommand As RelayCommand

        Public Property CopyToClipboardCommand As RelayCommand
            Get
                Return _copyToClipboardCommand
            End Get
            Set(value As RelayCommand)
                _copyToClipboardCommand = value
                ' The string passed must match the property name exactly, or bindings to this
                ' property are not refreshed.
                OnPropertyChanged("CopyToClipboardCommand")
            End Set
        End Property

        Public Property SelectTaskCommand As RelayCommand
            Get
                Return _selectTaskCommand
            End Get
            Set(value As RelayCommand)
                _selectTaskCommand = value
                OnPropertyChanged("SelectTaskCommand")
            End Set
        End Property

        Public Property ErrorList As ObservableCollection(Of Object)
            Get
                Return _errorList
            End Get
            Set(value As ObservableCollection(Of Object))
                _errorList = value
                OnPropertyChanged("ErrorList")
            End Set
        End Property

        ' Constructor
        Public Sub New(errors As IEnumerable(Of Object))
            ' Initialize commands
            CopyToClipboardCommand = New RelayCommand(AddressOf CopyToClipboard)
            SelectTaskCommand = New RelayCommand(AddressOf SelectTask)

            ' Initialize the error list
            ErrorList = New ObservableCollection(Of Object)(errors)
        End Sub

        Private Sub CopyToClipboard()
            ' With a missing or empty list nothing is copied and the clipboard keeps its previous
            ' contents.
            If ErrorList Is Nothing OrElse ErrorList.Count = 0 Then Return

            ' Create a tab-delimited string for clipboard
            Dim itemType = ErrorList(0).GetType()
            ' Both the header and every row use this same property list, so columns stay aligned
            ' with the headers.
            Dim propertyList = itemType.GetProperties()

            ' Add headers
            Dim clipboardText As String = String.Join(vbTab, propertyList.Select(Function(p) Common.SplitCamelCase(p.Name))) & vbCrLf

            ' Add data rows
            Dim rows = ErrorList.Select(Function(item) String.Join(vbTab, propertyList.Select(Function(p) p.GetValue(item)?.ToString())))
            ' Rows are joined with CRLF, so no line break follows the last row.
            clipboardText &= String.Join(vbCrLf, rows)

            ' Set clipboard text
            System.Windows.Clipboard.SetText(clipboardText)
        End Sub

        Private Sub SelectTask(param As Object)
            If param IsNot Nothing Then
                Dim paramStr As String = param.ToString()
                ' A "UID:" prefix in any letter case selects lookup by unique ID. Any other prefix
                ' means lookup by ID.
                Dim isUniqueId As Boolean = paramStr.StartsWith("UID:", StringComparison.OrdinalIgnoreCase)
                ' The text is split at the first colon only, so "UID:42" gives "UID" and "42".
                ' Text without a colon gives one part and is ignored.
                Dim parts() As String = paramStr.Split({":"c}, 2)

                Dim taskId As Long
                If parts.Length >= 2 AndAlso Long.TryParse(parts(1), taskId) Then
                    ' Any exception during navigation is swallowed, leaving Project's selection
                    ' wherever it stopped.
                    Try
                        Dim projApp As Microsoft.Office.Interop.MSProject.Application = AddinModule.CurrentInstance.HostApplication
                        ' Nothing happens while Common.InEditMode returns True for the host.
                        If Common.InEditMode(projApp) Then Exit Sub

                        Dim proj As Microsoft.Office.Interop.MSProject.Project = projApp.ActiveProject
                        Dim tsk As Microsoft.Office.Interop.MSProject.Task = Nothing

                        ' A failed lookup, including a value too large for CInt, leaves tsk as
                        ' Nothing, and the method ends quietly.
                        If isUniqueId Then
                            ' it is a unique ID
                            Try
                                tsk = proj.Tasks.UniqueID(CInt(taskId))
                            Catch ex As Exception
                                tsk = Nothing
                            End Try
                        Else
                            ' it is an ID
                            Try
                                tsk = proj.Tasks(CInt(taskId))
                            Catch ex As Exception
                                tsk = Nothing
                            End Try

                        End If

                        If tsk Is Nothing Then Exit Sub

                        ' The selection is moved to the start so that the forward Find that
                        ' follows searches the whole view.
                        projApp.SelectBeginning()

                        If isUniqueId Then
                            projApp.Find("Unique ID", "equals", taskId, True, False)
                            ' If Find did not land on the target, for example because a filter or
                            ' collapsed outline hides it, the filter is cleared, the outline is
                            ' expanded to the task, and the search runs again.
                            If projApp.ActiveCell Is Nothing OrElse projApp.ActiveCell.Task Is Nothing OrElse projApp.ActiveCell.Task.UniqueID <> taskId Then
                                projApp.FilterApply("All Tasks")
                                Common.ExpandToTask(tsk)
                                projApp.SelectBeginning()
                                projApp.Find("Unique ID", "equals", taskId, True, False)
                            End If
                        Else
                            projApp.Find("ID", "equals", taskId, True, False)
                            ' This is the same recovery as the unique ID branch, but it compares
                            ' the task's ID.
                            If projApp.ActiveCell Is Nothing OrElse projApp.ActiveCell.Task Is Nothing OrElse projApp.ActiveCell.Task.ID <> taskId Then
                                projApp.FilterApply("All Tasks")
                                Common.ExpandToTask(tsk)
                                projApp.SelectBeginning()
                                projApp.Find("ID", "equals", taskId, True, False)
                            End If
                        End If

                    Catch ex As Exception

                    End Try

                End If
            End If
        End Sub

    End Class
End Namespace
