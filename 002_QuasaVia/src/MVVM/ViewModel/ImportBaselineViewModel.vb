' Runs a baseline import from a WPF window. The import command plays the window's SlideIn
' storyboard, waits briefly, then builds Model.ImportBaselineModel from the host application, the
' window and this view model and calls ImportBaseline. Any exception is logged, and SlideOut and
' clearing IsRunning follow every run. UpdateProgress sets the bound progress and status
' properties, on the window's dispatcher when there is one. There is no cancellation, no check
' before a run and no progress reset after it.
Imports System.Windows.Media.Animation
Imports System.Windows.Threading

Namespace MVVM.ViewModel
Public Class ImportBaselineViewModel
    Inherits Core.ObservableObject

    Private _statusText As String
    Private _isRunning As Boolean
    Private _progressValue As Integer
    Private _progressMaximum As Integer

    ''' <summary>
    ''' The ViewWindow that is bound to this ViewModel
    ''' </summary>
    Public Property ViewWindow As View.ImportBaselineView
    Public Property StatusText As String
        Get
            Return _statusText
        End Get
        Set(ByVal Value As String)
            _statusText = Value
            OnPropertyChanged("StatusText")
        End Set
    End Property
    Public Property IsRunning As Boolean
        Get
            Return _isRunning
        End Get
        Set
            _isRunning = Value
            OnPropertyChanged("IsRunning")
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
    Public Property ImportCommand As Core.RelayCommand
    Public Sub New(ByVal viewWindow As View.ImportBaselineView)

        Me.StatusText = ""
        Me.IsRunning = False
        Me.ProgressValue = 0
        Me.ProgressMaximum = 100

        Me.ImportCommand = New Core.RelayCommand(AddressOf RunImport)
        Me.ViewWindow = viewWindow

    End Sub
    Public Sub UpdateProgress(ByVal current As Integer,
                              ByVal total As Integer,
                              ByVal status As String)

        ' The step prefix is always added here. With no window or dispatcher the properties are
        ' set on the caller's thread; otherwise they are set synchronously on the window's thread
        ' at Background priority.
        If ViewWindow?.Dispatcher Is Nothing Then

            ProgressMaximum = total

            If ProgressMaximum = 0 Then

                ProgressValue = 0
                StatusText = ""

            Else

                ' ProgressMaximum equals total here, so the value works out to current: current 1
                ' and total 3 give 1 / 3 * 3 = 1.0, stored as 1. A total of 0 takes the branch
                ' above and skips the division.
                ProgressValue = current / total * Me.ProgressMaximum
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

                                                 ProgressValue = current / total * Me.ProgressMaximum
                                                 StatusText = $"Step {current} of {total}: {status}"

                                             End If

                                         End Sub))

        End If

    End Sub
    Private Async Sub RunImport()

        Try

            ' Set inside the Try, so the Finally block clears it whether the import succeeds or
            ' throws.
            IsRunning = True

            If (Not Me.ViewWindow Is Nothing) Then

                Await Me.ViewWindow.Dispatcher.InvokeAsync(New Action(AddressOf Me.SlideIn), DispatcherPriority.Render)

            End If

            Await Task.Delay(75)

            ' The host application is read at run time, not stored. ImportBaseline is not awaited,
            ' so errors it throws reach the Catch.
            Dim m As New Model.ImportBaselineModel(AddinModule.CurrentInstance.HostApplication, Me.ViewWindow, Me)
            m.ImportBaseline()

        Catch ex As Exception

            Dim e As New Core.ErrorLogger(Me.ViewWindow)
            e.LogException(ex, False)

        Finally

            If (Not Me.ViewWindow Is Nothing) Then

                ' Plays SlideOut after success or failure; progress values stay as the last update
                ' left them.
                Me.ViewWindow.Dispatcher.Invoke(New Action(AddressOf Me.SlideOut), DispatcherPriority.Render)

            End If

            IsRunning = False

        End Try

    End Sub
    Private Sub SlideIn()
        ' A missing key or non-Storyboard resource leaves sb Nothing, and Begin is skipped;
        ' callers check ViewWindow first.
        Dim sb = TryCast(ViewWindow.Resources("SlideIn"), Storyboard)
        sb?.Begin(ViewWindow, True)
    End Sub
    Private Sub SlideOut()
        Dim sb = TryCast(ViewWindow.Resources("SlideOut"), Storyboard)
        sb?.Begin(ViewWindow, True)
    End Sub
End Class
End Namespace
