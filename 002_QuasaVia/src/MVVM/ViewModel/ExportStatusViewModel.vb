' Runs a status export for the active Microsoft Project document from a WPF window. The export
' command first checks the project's status date and the settings profile. It then plays the
' window's SlideIn storyboard and hands the host application, this view model, the window and a
' cancellation source to Model.ExportStatusModel. When the run ends it plays SlideOut and resets
' progress. UpdateProgress sets the bound progress properties, on the window's dispatcher when
' there is one. The cancel command and the window's Closing handler share the one
' CancellationTokenSource field, which each run replaces.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows.Forms
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports Newtonsoft.Json.Linq

Namespace MVVM.ViewModel
Public Class ExportStatusViewModel
    Inherits Core.ObservableObject

    Private Const TITLE As String = "Export Status"

    Private _cancelTokenSource As CancellationTokenSource
    ''' <summary>
    ''' Kept in a field so that RemoveHandler gets the exact delegate instance that AddHandler
    ''' registered. The target takes no parameters and is bound to CancelEventHandler through VB's
    ''' relaxed delegate conversion.
    ''' </summary>
    Private _viewClosingHandler As CancelEventHandler = New CancelEventHandler(AddressOf ViewWindowClosingCleanup)

    Private _statusText As String
    Private _progressValue As Integer
    Private _progressMaximum As Integer
    Private _isRunning As Boolean

    ''' <summary>
    ''' The application to export data from.
    ''' </summary>
    Private Property ProjectApp As Microsoft.Office.Interop.MSProject.Application
    ''' <summary>
    ''' The project to export data from.
    ''' </summary>
    Private Property ThisProject As Microsoft.Office.Interop.MSProject.Project

    ''' <summary>
    ''' The ViewWindow object for this ViewModel
    ''' </summary>
    Private Property ViewWindow As View.ExportStatusView

    ''' <summary>
    ''' True from the start of a validated export until its Finally block, and the Closing handler
    ''' reads it to decide whether to cancel.
    ''' </summary>
    Public Property IsRunning As Boolean
        Get
            Return _isRunning
        End Get
        Set
            _isRunning = Value
            OnPropertyChanged("IsRunning")
        End Set
    End Property
    Public Property ExportStatusCommand As Core.RelayCommand
    Public Property CancelCommand As Core.RelayCommand
    Public Property StatusText As String
        Get
            Return _statusText
        End Get
        Set(ByVal Value As String)
            _statusText = Value
            OnPropertyChanged("StatusText")
        End Set
    End Property
    Public Property ProgressValue As Integer
        Get
            Return _progressValue
        End Get
        Set(ByVal Value As Integer)
            _progressValue = Value
            OnPropertyChanged("ProgressValue")
        End Set
    End Property
    Public Property ProgressMaximum As Integer
        Get
            Return _progressMaximum
        End Get
        Set(ByVal Value As Integer)
            _progressMaximum = Value
            OnPropertyChanged("ProgressMaximum")
        End Set
    End Property

    Public Sub New(ByVal viewWindow As View.ExportStatusView)

        Me.ViewWindow = viewWindow
        Me.ProjectApp = AddinModule.CurrentInstance.HostApplication
        ' Host and project are captured once here; if no project was active, ThisProject stays
        ' Nothing and the export command later returns without any message.
        Me.ThisProject = Me.ProjectApp.ActiveProject

        Me.ExportStatusCommand = New Core.RelayCommand(AddressOf RunExportStatus)
        Me.CancelCommand = New Core.RelayCommand(AddressOf CancelRun)
        ' Replaced by RunExportStatus at the start of each run, so cancelling before a run has no
        ' effect on it.
        _cancelTokenSource = New CancellationTokenSource()

        AddHandler viewWindow.Closing, _viewClosingHandler

        IsRunning = False
        StatusText = String.Empty
        ProgressValue = 0
        ProgressMaximum = 100

    End Sub

    ''' <summary>
    ''' Performs cleanup tasks when the view window is closed.
    ''' </summary>
    Private Sub ViewWindowClosingCleanup()

        Try

            ' Unhooked first, so this cleanup runs only once for the window.
            RemoveHandler ViewWindow.Closing, _viewClosingHandler

            If (IsRunning = True) Then

                ' Only signals the token held by the running export; stopping is left to the code
                ' that observes it.
                CancelRun()

            End If

            If (Not Me.ProjectApp Is Nothing) Then

                ' Turns the host's screen updating and alert dialogs back on, whatever state the
                ' export left them in; any exception in this method is swallowed by the empty
                ' Catch.
                Me.ProjectApp.ScreenUpdating = True
                Me.ProjectApp.DisplayAlerts = True

            End If

        Catch

        End Try

    End Sub
    Private Sub CancelRun()
        Me._cancelTokenSource.Cancel()
    End Sub
    Public Sub UpdateProgress(ByVal current As Integer,
                              ByVal total As Integer,
                              ByVal status As String,
                              Optional ByVal prependStepText As Boolean = True)

        ' With no window or no dispatcher the properties are set on the calling thread; otherwise
        ' the same logic runs synchronously on the window's thread at Background priority.
        If ViewWindow?.Dispatcher Is Nothing Then

            ProgressMaximum = total

            If ProgressMaximum = 0 Then

                ProgressValue = 0
                StatusText = ""

            Else

                ' ProgressMaximum was just set to total, so this works out to current: for current
                ' 3 and total 4, 3 / 4 is 0.75, and times 4 gives 3.0, stored as 3. The / operator
                ' divides as Double before the result is converted to Integer.
                ProgressValue = current / total * Me.ProgressMaximum

                If prependStepText = True Then

                    StatusText = $"Step {current} of {total}: {status}"

                Else

                    StatusText = status

                End If

            End If

        Else

            ViewWindow.Dispatcher.Invoke(DispatcherPriority.Background, New Action(
                                         Sub()

                                             ProgressMaximum = total

                                             If ProgressMaximum = 0 Then

                                                 ProgressValue = 0
                                                 StatusText = ""

                                             Else

                                                 ProgressValue = current / total * Me.ProgressMaximum

                                                 If prependStepText = True Then

                                                     StatusText = $"Step {current} of {total}: {status}"

                                                 Else

                                                     StatusText = status

                                                 End If

                                             End If

                                         End Sub))

        End If

    End Sub
    ''' <summary>
    ''' Exports status from the active MS Project file.
    ''' </summary>
    Private Async Sub RunExportStatus()

        ' An active project is required; without one the command returns silently.
        If (Not Me.ThisProject Is Nothing) Then

            Dim statusDate As Date

            ' StatusDate is converted to a string and parsed, and a value that is not a date stops
            ' the run before IsRunning is set.
            If (Date.TryParse(CStr(Me.ThisProject.StatusDate), statusDate) = False) Then

                Core.Message.ShowMessage(New Core.ShowMessageBoxArgs("The active project does not have a Status Date. Please assign one to export the status.", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error), Me.ViewWindow)
                Return

            End If

        Else

            Return

        End If

        Try

            Dim settingsProfile As New SettingsProfile()

            If (settingsProfile.IsValid() = False) Then

                Core.Message.ShowMessage(New Core.ShowMessageBoxArgs("The settings profile is not valid. Please check your settings.", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error), Me.ViewWindow)
                ' Returning inside the Try still runs Finally, so SlideOut plays and progress is
                ' reset even though SlideIn never ran.
                Return

            End If

            IsRunning = True

            If (Not Me.ViewWindow Is Nothing) Then

                ' Awaited so the SlideIn storyboard has started before the short pause and the
                ' export work that follows.
                Await Me.ViewWindow.Dispatcher.InvokeAsync(New Action(AddressOf Me.SlideIn), DispatcherPriority.Render)

            End If

            Await Task.Delay(75)

            Dim m As New Model.ExportStatusModel(Me.ProjectApp, Me, ViewWindow)
            ' A fresh source per run, so a cancellation set earlier is not already signalled when
            ' this export starts.
            Me._cancelTokenSource = New CancellationTokenSource()

            ' Not awaited: the call runs to completion inside the Try, so its exceptions reach the
            ' Catch.
            m.ExportStatus(_cancelTokenSource)

        Catch ex As Exception

            Dim e As New Core.ErrorLogger(Me.ViewWindow)
            e.LogException(ex, False)

        Finally

            If (Not Me.ViewWindow Is Nothing) Then

                Me.ViewWindow.Dispatcher.Invoke(New Action(AddressOf Me.SlideOut), DispatcherPriority.Render)

            End If

            ' With the default prependStepText this leaves ProgressMaximum 1, ProgressValue 0 and
            ' StatusText "Step 0 of 1: ".
            Me.UpdateProgress(0, 1, "")
            IsRunning = False

        End Try

    End Sub
    Private Sub SlideIn()
        ' A missing key or a non-Storyboard resource leaves sb Nothing, and nothing plays. Passing
        ' True makes the storyboard controllable. ViewWindow is not checked here, so callers test
        ' it first.
        Dim sb = TryCast(ViewWindow.Resources("SlideIn"), Storyboard)
        sb?.Begin(ViewWindow, True)
    End Sub
    Private Sub SlideOut()
        Dim sb = TryCast(ViewWindow.Resources("SlideOut"), Storyboard)
        sb?.Begin(ViewWindow, True)
    End Sub

End Class
End Namespace
