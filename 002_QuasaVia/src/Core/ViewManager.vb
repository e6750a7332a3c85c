' Keeps at most one open window per ViewManagerViews value. ShowOrFocusView creates a window
' through reflection when none is recorded for the view, and otherwise restores and activates the
' existing one. Each new window's Closed event calls ResetView, which clears the slot so the next
' request builds a fresh instance. AllForms and CloseAllForms read the same lazily built map, and
' any failure while showing is logged rather than thrown.
Imports QuasaVia.MVVM.View
Imports System.Windows
Imports System.Windows.Threading

Namespace Core
Public Class ViewManager
    ''' <summary>
    ''' These fields only seed each map entry with its starting window, and later instances are
    ''' stored on the entries.
    ''' </summary>
    Private _aboutView As AboutView
    Private _exportBcrView As ExportBcrView
    Private _exportStatusView As ExportStatusView
    Private _importBaselineView As ImportBaselineView
    Private _importStatusView As ImportStatusView
    Private _ipmdarHomeView As IpmdarHomeView
    Private _milesToPngView As MilesToPngView
    Private _settingsView As SettingsView

    Private _viewsToWindows As Dictionary(Of ViewManagerViews, TypeAndWindow)
    ''' <summary>
    ''' Built on first use with one entry per view. Entries are reference objects, so setting Window
    ''' on a looked-up entry updates the map itself.
    ''' </summary>
    Private ReadOnly Property ViewsToWindows As Dictionary(Of ViewManagerViews, TypeAndWindow)
        Get
            If _viewsToWindows Is Nothing Then
                _viewsToWindows = New Dictionary(Of ViewManagerViews, TypeAndWindow) From {
                    {ViewManagerViews.AboutView, New TypeAndWindow(GetType(AboutView), _aboutView)},
                    {ViewManagerViews.ExportBcrView, New TypeAndWindow(GetType(ExportBcrView), _exportBcrView)},
                    {ViewManagerViews.ExportStatusView, New TypeAndWindow(GetType(ExportStatusView), _exportStatusView)},
                    {ViewManagerViews.ImportBaselineView, New TypeAndWindow(GetType(ImportBaselineView), _importBaselineView)},
                    {ViewManagerViews.ImportStatusView, New TypeAndWindow(GetType(ImportStatusView), _importStatusView)},
                    {ViewManagerViews.IpmdarHomeView, New TypeAndWindow(GetType(IpmdarHomeView), _ipmdarHomeView)},
                    {ViewManagerViews.MilesToPngView, New TypeAndWindow(GetType(MilesToPngView), _milesToPngView)},
                    {ViewManagerViews.SettingsView, New TypeAndWindow(GetType(SettingsView), _settingsView)}
                }
            End If
            Return _viewsToWindows
        End Get
    End Property

    ''' <summary>
    ''' Brings an existing window to the front or creates one, optionally modally; it does nothing
    ''' while the add-in module reports not activated.
    ''' </summary>
    Public Sub ShowOrFocusView(view As ViewManagerViews, Optional showAsDialog As Boolean = False)
        Try
            'This prevents exceptions from trying to show a view that Outlook doesn't like (for CreateFolderListTreeView)
            If Not AddinModule.CurrentInstance.IsActivated Then Return

            ' A view value missing from the map raises KeyNotFoundException, which the Catch below
            ' logs.
            Dim t As Type = ViewsToWindows(view).Type
            If t Is Nothing Then Return

            ''--Instantiate and Show Form
            If ViewsToWindows(view).Window IsNot Nothing Then
                'dispatcher ensures the UI updates on the view
                ViewsToWindows(view).Window.Dispatcher.BeginInvoke(
                Sub()
                    ' A minimized window is restored first, so Show and Activate actually bring it
                    ' into view.
                    If ViewsToWindows(view).Window.WindowState = WindowState.Minimized Then
                        ViewsToWindows(view).Window.WindowState = WindowState.Normal
                    End If
                    ' ApplicationIdle priority defers this work until the dispatcher has finished
                    ' pending input and rendering.
                    ViewsToWindows(view).Window.Show()
                    ViewsToWindows(view).Window.Activate()
                End Sub, DispatcherPriority.ApplicationIdle)
            Else
                'INCLUDE LOADING FROM OTHER ASSEMBLY TO USE VIEWS, VIEWMODELS, AND MODELS DLL
                If Application.ResourceAssembly Is Nothing Then Application.ResourceAssembly = ViewsToWindows(view).Type.Assembly

                'Open the associated window
                ViewsToWindows(view).Window = CType(Activator.CreateInstance(t), Window)

                'Call in ResetView before executing code in the window_closed event
                AddHandler ViewsToWindows(view).Window.Closed, Sub(sender2, e2) ResetView(view)

                ' ShowDialog blocks until the window closes, and by then the Closed handler has
                ' already cleared the entry.
                If showAsDialog Then
                    ViewsToWindows(view).Window.Dispatcher.Invoke(Sub() ViewsToWindows(view).Window.ShowDialog())
                Else
                    ViewsToWindows(view).Window.Show()
                    ViewsToWindows(view).Window.Dispatcher.BeginInvoke(Sub() ViewsToWindows(view).Window.Activate(),
                    DispatcherPriority.ApplicationIdle)
                End If

            End If

        Catch ex As Exception
            ' Errors are logged without rethrowing, so callers never see a failed show.
            Dim el As New ErrorLogger(Nothing)
            el.LogException(ex, False)
        End Try
    End Sub

    Public Sub ResetView(view As ViewManagerViews)
        ' Clearing the slot means the next ShowOrFocusView call creates a new window instead of
        ' reusing a closed one.
        ViewsToWindows(view).Window = Nothing

        For Each win As Window In AllForms
            If win IsNot Nothing Then
                If Not win.IsLoaded Then Continue For
            Else
                Continue For
            End If
        Next
    End Sub

    Public Sub CloseAllForms()
        For Each win As Window In AllForms
            ' AllForms returns a fresh list, so ResetView clearing entries during each Close does
            ' not disturb this loop.
            If win IsNot Nothing AndAlso win.IsLoaded Then win.Close()
        Next
    End Sub

    Public ReadOnly Property AllForms As List(Of Object)
        Get
            ' Yields one element per view, and views that are not open contribute Nothing.
            Return ViewsToWindows.Values.Select(Function(tw) CObj(tw.Window)).ToList()
        End Get
    End Property

    ''' <summary>
    ''' Pairs a view's window class with its current instance. Window is settable so the manager can
    ''' replace or clear it.
    ''' </summary>
    Private Class TypeAndWindow
        Public Property Type As Type
        Public Property Window As Window
        Public Sub New(type As Type, window As Window)
            Me.Type = type
            Me.Window = window
        End Sub
    End Class
End Class
End Namespace
