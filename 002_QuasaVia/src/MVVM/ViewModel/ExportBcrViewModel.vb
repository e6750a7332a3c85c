' Drives the Export BCR window. It checks a typed BCR number against the active Microsoft Project
' plan, gathers task data, and hands the matching tasks to ExportBcrModel for logic checks. From
' the export command, it writes the export once validation passes. The commands share one path:
' RunExportBcr awaits RunValidateBcr, which calls CheckInput to fill the task lists and settings
' profile that the model then reads. Each validation run creates a new CancellationTokenSource and
' passes it to the model, so CancelRun or closing the window stops the current run, while bound
' properties report progress and busy state to the view.
Imports Microsoft.Office.Interop
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports WF = System.Windows.Forms
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports QuasaVia.Core
Imports QuasaVia.MVVM.Model
Imports QuasaVia.MVVM.View

Namespace MVVM.ViewModel

    Public Class ExportBcrViewModel
        Inherits ObservableObject

        Private Const TITLE As String = "Export BCR"

        ''' <summary>
        ''' Replaced at the start of every validation run. CancelRun and the model always see the
        ''' current run's source; the one made in the constructor only keeps CancelRun from hitting
        ''' Nothing before the first run.
        ''' </summary>
        Private _cancelTokenSource As CancellationTokenSource
        Private _viewClosingHandler As CancelEventHandler
        Private _bcrNumberText As String
        Private _statusText As String
        Private _progressValue As Integer
        Private _progressMaximum As Integer
        Private _topMost As Boolean
        Private _userFilter As String
        Private _profileTag As String

        ''' <summary>
        ''' Filled by CheckInput with every non-Nothing task in the active project. _tasksInScope
        ''' keeps only those whose Bcr text equals BcrNumberText exactly.
        ''' </summary>
        Private _allTasks As List(Of TaskData)
        Private _tasksInScope As List(Of TaskData)
        Private _settingsProfile As SettingsProfile

        'Model
        Private _model As ExportBcrModel
        Private _isRunning As Boolean
        Private _validateBcrCommand As RelayCommand
        Private _exportBcrCommand As RelayCommand
        Private _cancelCommand As RelayCommand
        Private Property ProjectApp As MSProject.Application
        Private Property ViewWindow As ExportBcrView
        Public Property Cancel As Boolean

        Public Sub New(viewWindow As ExportBcrView)
            ' The lambda is kept in a field so RemoveHandler can detach the same delegate instance
            ' later. A second lambda written inline would not match and would stay attached.
            _viewClosingHandler = Sub(a, b) ViewWindowClosingCleanup()
            ProjectApp = AddinModule.CurrentInstance.HostApplication
            Me.ViewWindow = viewWindow
            ValidateBcrCommand = New RelayCommand(AddressOf RunValidateBcr)
            ExportBcrCommand = New RelayCommand(AddressOf RunExportBcr)
            CancelCommand = New RelayCommand(AddressOf CancelRun)
            _cancelTokenSource = New CancellationTokenSource

            BcrNumberText = String.Empty
            StatusText = String.Empty
            ProgressValue = 0
            ProgressMaximum = 100
            AddHandler viewWindow.Closing, _viewClosingHandler
        End Sub

        ''' <summary>
        ''' Runs once when the window starts closing, because it unhooks itself first. A running
        ''' validation is asked to cancel, and Project's screen updating and alerts are switched
        ''' back on whatever state they were left in. Errors are swallowed so closing is never
        ''' blocked.
        ''' </summary>
        Private Sub ViewWindowClosingCleanup()
            Try
                RemoveHandler ViewWindow.Closing, _viewClosingHandler
                If IsRunning Then CancelRun()
                If ProjectApp IsNot Nothing Then
                    ProjectApp.ScreenUpdating = True
                    ProjectApp.DisplayAlerts = True
                End If
            Catch
                ' Ignore any errors during cleanup.
            End Try
        End Sub

        ''' <summary>
        ''' Only signals the token. The work stops where CheckInput or the model next checks
        ''' IsCancellationRequested, and each then returns Nothing.
        ''' </summary>
        Private Sub CancelRun()
            _cancelTokenSource.Cancel()
        End Sub

        ''' <summary>
        ''' True for the whole of a validation run, from its start through the Finally block. The
        ''' close handler reads it to decide whether to cancel.
        ''' </summary>
        Public Property IsRunning As Boolean
            Get
                Return _isRunning
            End Get
            Set(value As Boolean)
                _isRunning = value
                OnPropertyChanged("IsRunning")
            End Set
        End Property

        Public Property ValidateBcrCommand As RelayCommand
            Get
                Return _validateBcrCommand
            End Get
            Set(value As RelayCommand)
                _validateBcrCommand = value
                OnPropertyChanged("ValidateBcrCommand")
            End Set
        End Property

        Public Property ExportBcrCommand As RelayCommand
            Get
                Return _exportBcrCommand
            End Get
            Set(value As RelayCommand)
                _exportBcrCommand = value
                OnPropertyChanged("ExportBcrCommand")
            End Set
        End Property

        Public Property CancelCommand As RelayCommand
            Get
                Return _cancelCommand
            End Get
            Set(value As RelayCommand)
                _cancelCommand = value
                OnPropertyChanged("CancelCommand")
            End Set
        End Property

        Public Property BcrNumberText As String
            Get
                Return _bcrNumberText
            End Get
            Set(value As String)
                _bcrNumberText = value
                OnPropertyChanged("BcrNumberText")
            End Set
        End Property

        Public Property StatusText As String
            Get
                Return _statusText
            End Get
            Set(value As String)
                _statusText = value
                OnPropertyChanged("StatusText")
            End Set
        End Property

        Public Property ProgressValue As Integer
            Get
                Return _progressValue
            End Get
            Set(value As Integer)
                _progressValue = value
                OnPropertyChanged("ProgressValue")
            End Set
        End Property

        Public Property ProgressMaximum As Integer
            Get
                Return _progressMaximum
            End Get
            Set(value As Integer)
                _progressMaximum = value
                OnPropertyChanged("ProgressMaximum")
            End Set
        End Property

        ''' <summary>
        ''' Held True while a run is in progress so the window stays above the Project window during
        ''' the work.
        ''' </summary>
        Public Property TopMost As Boolean
            Get
                Return _topMost
            End Get
            Set(value As Boolean)
                _topMost = value
                OnPropertyChanged("TopMost")
            End Set
        End Property

        ''' <summary>
        ''' Returns Failure for bad input, Success when tasks for the BCR exist, or Nothing if
        ''' cancelled mid-scan. Along the way it fills _settingsProfile, _allTasks and
        ''' _tasksInScope, which RunValidateBcr and the model read next.
        ''' </summary>
        Private Function CheckInput(cancelToken As CancellationTokenSource) As ValidationResult
            Dim valResult As ValidationResult = ValidationResult.Success()
            Try
                'Validate BCR number
                If Not IsNumeric(BcrNumberText) Or Not Len(BcrNumberText) = 7 Or InStr(BcrNumberText, ".") > 0 Or InStr(BcrNumberText, ",") > 0 Then
                    valResult = ValidationResult.Failure($"The BCR Number must be a 7-digit whole number without any decimals or commas.")
                    Return valResult
                End If

                'Perform initial error checks here and display warning if approriate
                If ProjectApp.ActiveWindow.TopPane.View.Screen <> MSProject.PjViewScreen.pjTaskSheet And ProjectApp.ActiveWindow.TopPane.View.Screen <> MSProject.PjViewScreen.pjGantt Then
                    valResult = ValidationResult.Failure($"The active project is not currently in a task-based view, and the utility cannot proceed. " &
                                                    "Please check your view to ensure filters can be applied.")
                    Return valResult
                End If
                _userFilter = ProjectApp.ActiveProject.CurrentFilter
                _profileTag = AddinModule.CurrentInstance.GetProfileTag()

                'Make sure we have a valid settings profile
                _settingsProfile = New SettingsProfile
                If Not _settingsProfile.IsValid() Then
                    valResult = ValidationResult.Failure($"The settings profile is not valid. " &
                        "Please check your settings profile to ensure it is set up correctly.")
                    Return valResult
                End If

                'Gather task data and update the progress
                _allTasks = New List(Of TaskData)
                _tasksInScope = New List(Of TaskData)
                Dim totalTasks As Long = ProjectApp.ActiveProject.Tasks.Count
                Dim currentTask As Long = 0
                ' Progress and the cancel check come before the Nothing test, so blank entries
                ' still count as a step. For example, row 3 of 10 shows "Step 3 of 10: Gathering
                ' task data..." even if that row is skipped.
                For Each task As MSProject.Task In ProjectApp.ActiveProject.Tasks
                    currentTask += 1
                    UpdateProgress(currentTask, totalTasks, "Gathering task data...")
                    If cancelToken.IsCancellationRequested Then
                        Return Nothing
                    End If
                    If task Is Nothing Then Continue For

                    Dim tData As TaskData = New TaskData(task, _settingsProfile)
                    _allTasks.Add(tData)
                    ' A plain string comparison, so the match depends on the Bcr value's exact
                    ' text, with no numeric conversion.
                    If tData.Bcr = BcrNumberText Then
                        _tasksInScope.Add(tData)
                    End If
                Next

                ' A well-formed number that matches no task still fails here, so the model is
                ' never called with an empty scope.
                If _tasksInScope.Count = 0 Then
                    valResult = ValidationResult.Failure($"The BCR number provided was not found in the active project. " &
                                                    "Please check your 'BCR #' field value to ensure the BCR number is valid.")
                End If
                Return valResult
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Sets the progress bar maximum to the total, the value to the current step, and builds
        ''' the step text. A total of 0 clears the bar and text instead. With no dispatcher the
        ''' properties are set directly; otherwise Invoke runs the same update on the UI thread at
        ''' Background priority and blocks the caller until it finishes.
        ''' </summary>
        Public Sub UpdateProgress(current As Long, total As Long, status As String)
            If ViewWindow?.Dispatcher Is Nothing Then
                ProgressMaximum = total

                If ProgressMaximum = 0 Then
                    ProgressValue = 0
                    StatusText = ""
                    Exit Sub
                Else
                    ProgressValue = Convert.ToInt32(current)
                    StatusText = $"Step {current} of {total}: {status}"
                End If
            Else
                ViewWindow.Dispatcher.Invoke(DispatcherPriority.Background, New Action(
                                          Sub()
                                              ProgressMaximum = total
                                              If ProgressMaximum = 0 Then
                                                  ProgressValue = 0
                                                  StatusText = ""
                                              Else
                                                  ProgressValue = Convert.ToInt32(current)
                                                  StatusText = $"Step {current} of {total}: {status}"
                                              End If
                                          End Sub))
            End If
        End Sub

        ''' <summary>
        ''' Returns True only when the caller may go on to export. runFromExportButton changes the
        ''' outcome: when validation starts from the export button, any logged issue, warnings
        ''' included, takes the error branch and returns False, and a clean log shows no message.
        ''' Any exception is logged and the function returns False. The Finally block always plays
        ''' SlideOut and clears TopMost and IsRunning.
        ''' </summary>
        Private Async Function RunValidateBcr(runFromExportButton As Boolean) As Task(Of Boolean)
            Dim acceptableWarningsExist As Boolean = True
            Try
                IsRunning = True
                TopMost = True
                _cancelTokenSource = New CancellationTokenSource
                If ViewWindow IsNot Nothing Then
                    ' InvokeAsync at Render priority starts the SlideIn storyboard on the UI
                    ' thread, and the await waits until the dispatcher has run it.
                    Await ViewWindow.Dispatcher.InvokeAsync(New Action(
                                          Sub()
                                              Dim storyboard As Storyboard = TryCast(ViewWindow.Resources("SlideIn"), Storyboard)
                                              storyboard?.Begin(ViewWindow, True)
                                          End Sub), DispatcherPriority.Render)

                    'Begin by allowing for the progress bar to render on the screen before beginning to work
                    '   - Minor delay to allow the main thread to yield to the UI thread so the Busy Panel shows up
                    '   - This has to be called from the utility view to avoid returning a control that executes on a different context
                    Await Task.Delay(75)
                End If

                'Start of the work
                Dim valResult As ValidationResult = CheckInput(_cancelTokenSource)
                ' Nothing here means CheckInput saw a cancel request, so the run ends quietly with
                ' no message.
                If valResult Is Nothing Then Return False

                If Not valResult.IsValid Then
                    valResult.Show(ViewWindow, TITLE)
                    Return False
                End If

                UpdateProgress(0, 1, "Validating BCR...")
                ' A new model for every run, wired to the host app, the window and this view
                ' model. RunExportBcr later calls export on this same instance.
                _model = New ExportBcrModel()
                _model.ProjectApp = ProjectApp
                _model.ViewWindow = ViewWindow
                _model.ViewModel = Me
                Dim bcrIssueLog As List(Of BcrLogicIssue) = _model.ValidateBcr(_tasksInScope, _allTasks, _settingsProfile, _cancelTokenSource)

                'If the log is nothing, then the process was canceled
                If bcrIssueLog Is Nothing Then Return False

                'Process what is showing in the log here
                '   Warning 1: WF.MessageBoxIcon.Exclamation -> Dialogresult: YesNo
                '   Error 1: WF.MessageBoxIcon.Error -> Dialogresult: OK
                Dim msgBoxIcon As WF.MessageBoxIcon = WF.MessageBoxIcon.None
                Dim messageValue As String = ""
                Dim btn As MessageBoxButton = MessageBoxButton.OK
                If bcrIssueLog.Count > 0 Then
                    ' Only a warnings-only log from the validate command offers the Yes/No choice.
                    ' A log with any entry typed other than "WARNING" falls to the error branch.
                    If bcrIssueLog.TrueForAll(Function(t) t.Type = "WARNING") And Not runFromExportButton Then
                        messageValue = $"Potential issues detected! Do you want to review the warnings " &
                                                $"before continuing the export?"
                        msgBoxIcon = WF.MessageBoxIcon.Warning
                        btn = MessageBoxButton.YesNo
                    Else
                        messageValue = $"Errors detected! Please resolve the errors before continuing the export."
                        msgBoxIcon = WF.MessageBoxIcon.Error
                        btn = MessageBoxButton.OK
                        acceptableWarningsExist = False
                    End If
                Else
                    If Not runFromExportButton Then
                        messageValue = $"Validation complete with no errors!"
                        msgBoxIcon = WF.MessageBoxIcon.Information
                        btn = MessageBoxButton.OK
                    End If
                End If
                ' Covers the only case that leaves no message: an empty log during an export run,
                ' which counts as passing.
                If String.IsNullOrEmpty(messageValue) Then acceptableWarningsExist = True

                'Show the results if appropriate
                If btn = MessageBoxButton.YesNo Then
                    Dim args As New ShowMessageBoxArgs(messageValue, TITLE, btn, msgBoxIcon)
                    ' The message is shown without an owner window, and the user's choice is read
                    ' back from args.Result after the call returns.
                    Call Message.ShowMessage(args, Nothing)
                    ' "No" means the user declines to review, so the warnings are accepted. "Yes"
                    ' opens the issue list and returns False.
                    acceptableWarningsExist = args.Result = WF.DialogResult.No
                    If Not acceptableWarningsExist Then
                        Dim errView As New ErrorView(bcrIssueLog)
                        errView.Owner = ViewWindow
                        errView.ShowDialog()
                    End If
                ElseIf Not String.IsNullOrEmpty(messageValue) Then
                    ' In the error branch the message is followed by the modal issue list. For a
                    ' clean validate-only run, just the information message appears and True is
                    ' returned.
                    Call Message.ShowMessage(New ShowMessageBoxArgs(messageValue, TITLE, btn, msgBoxIcon), ViewWindow)
                    If Not acceptableWarningsExist Then
                        Dim errView As New ErrorView(bcrIssueLog)
                        errView.Owner = ViewWindow
                        errView.ShowDialog()
                    End If
                End If
                Return acceptableWarningsExist

            Catch ex As Exception
                Dim logger As New Core.ErrorLogger(ViewWindow)
                logger.LogException(ex, False)
            Finally
                If ViewWindow IsNot Nothing Then
                    'Allow for background work to take place before hiding the loading panel.
                    ViewWindow.Dispatcher.Invoke(New Action(
                                          Sub()
                                              Dim storyboard As Storyboard = TryCast(ViewWindow.Resources("SlideOut"), Storyboard)
                                              storyboard?.Begin(ViewWindow, True)
                                          End Sub), DispatcherPriority.Render)
                End If
                TopMost = False
                IsRunning = False
            End Try
        End Function

        ''' <summary>
        ''' Blocked while Project is in Edit Mode, checked before validation so no task scan starts.
        ''' The export runs only when RunValidateBcr(True) returns True. It uses the _tasksInScope
        ''' list and the model built by that run, and it reuses that run's token source, so a cancel
        ''' during validation also applies here.
        ''' </summary>
        Private Async Sub RunExportBcr()
            If Common.InEditMode(ProjectApp) Then
                Const EDIT_MODE_MESSAGE As String = "The export cannot continue while Project is in Edit Mode."
                Call Message.ShowMessage(New ShowMessageBoxArgs(EDIT_MODE_MESSAGE, TITLE, WF.MessageBoxButtons.OK, WF.MessageBoxIcon.Warning), ViewWindow)
                Exit Sub
            End If

            Dim acceptableWarningsExist As Boolean = Await RunValidateBcr(True)
            If acceptableWarningsExist Then
                _model.ExportBcrCsv(_tasksInScope, _cancelTokenSource)

                ' ShowSuccess and ExportLocation are read from the model after ExportBcrCsv
                ' returns. When ShowSuccess is False, no message is shown.
                If _model.ShowSuccess Then
                    Dim args As ShowMessageBoxArgs = New ShowMessageBoxArgs($"Export complete! Export Location: {_model.ExportLocation}",
                                                                        TITLE, WF.MessageBoxButtons.OK, WF.MessageBoxIcon.Information)
                    Call Message.ShowMessage(args, Nothing)
                End If
            End If
        End Sub

    End Class

End Namespace
