' Backs a window that finds files matching a pattern under a chosen folder and exports the
' selected ones as PNG images into another folder. Commands from the view run the search and the
' export through MilesToPngModel. The model is given this view model and calls back into it to
' report progress, add each found file and flag load errors. Folder choices and the subfolder
' option are kept per profile through the VB registry settings calls. When no view window is
' given, the callback methods update the properties directly; otherwise they marshal the updates
' onto the window's dispatcher.
Imports System.Collections.ObjectModel
Imports System.Windows.Threading
Imports System.IO
Imports QuasaVia.MVVM.Model
Imports QuasaVia.MVVM.View
Imports QuasaVia.Core
Imports System.Windows
Imports System.Windows.Controls
Imports MessageBoxButtons = System.Windows.Forms.MessageBoxButtons
Imports MessageBoxIcon = System.Windows.Forms.MessageBoxIcon

Namespace MVVM.ViewModel
Public Class MilesToPngViewModel
    Inherits ObservableObject

    Private Const TITLE As String = "Export Milestones Professional Files as PNG"
    Private Const MLKEY As String = "*.ml*"
    Private Const IMAGE_SCALE_FACTOR As Double = 3.5

#Region "Fields"
    ' UI Properties
    Private _importLocation As String
    Private _exportLocation As String
    Private _searchSubDirectories As Boolean
    Private _isAllSelected As Boolean

    ' Progress Tracking Properties
    Private _searchStatusText As String
    Private _searchProgressValue As Integer
    Private _searchProgressMaximum As Integer
    Private _searchProgressIsIndeterminate As Boolean
    Private _exportStatusText As String
    Private _exportProgressValue As Integer
    Private _exportProgressMaximum As Integer

    ' Running Status Flags
    Private _isRunning As Boolean
    ''' <summary>
    ''' At start only Search is enabled; SetButtonStates later recomputes all three flags, so Stop
    ''' and Export stay off until a search runs or finds files.
    ''' </summary>
    Private _searchEnabled As Boolean = True
    Private _stopEnabled As Boolean = False
    Private _exportEnabled As Boolean = False

    ' State Management Flags
    Private _continueSearch As Boolean = True
    ''' <summary>
    ''' Reset at the start of every search and raised through SetErrorFindFiles while the model
    ''' populates files, so the warning after a search covers only that run.
    ''' </summary>
    Private _errorFindFiles As Boolean = False

    ' Data Collection
    Private _foundFiles As ObservableCollection(Of MilestoneFileData)

    ' Data Model
    Private _model As MilesToPngModel

    ' Reference to the view window
    Private _ViewWindow As MilesToPngView
#End Region

#Region "Existing Properties"
    Public Property ContinueSearch As Boolean
        Get
            Return _continueSearch
        End Get
        Set(value As Boolean)
            _continueSearch = value
        End Set
    End Property
#End Region

#Region "Reference to Child Window"
    ''' <summary>
    ''' May be Nothing; every callback method treats a missing window or dispatcher as a mode
    ''' without a UI and updates properties on the calling thread.
    ''' </summary>
    Private Property ViewWindow() As MilesToPngView
        Get
            Return _ViewWindow
        End Get
        Set(ByVal value As MilesToPngView)
            _ViewWindow = value
        End Set
    End Property
#End Region

#Region "Commands"
    Private _searchIsRunning As Boolean
    Private _exportIsRunning As Boolean

    ''' <summary>
    ''' Also copies the value into IsRunning, so a binding can watch one flag for either a search or
    ''' an export.
    ''' </summary>
    Public Property SearchIsRunning As Boolean
        Get
            Return _searchIsRunning
        End Get
        Set(value As Boolean)
            _searchIsRunning = value
            Me.IsRunning = value
            OnPropertyChanged("SearchIsRunning")
        End Set
    End Property

    Public Property ExportIsRunning As Boolean
        Get
            Return _exportIsRunning
        End Get
        Set(value As Boolean)
            _exportIsRunning = value
            Me.IsRunning = value
            OnPropertyChanged("ExportIsRunning")
        End Set
    End Property
    Public Property ImportLocationCommand As RelayCommand

    Public Property ExportLocationCommand As RelayCommand

    Public Property SearchCommand As RelayCommand

    Public Property StopCommand As RelayCommand

    Public Property ExportCommand As RelayCommand
#End Region

#Region "Properties"
    Public Property ImportLocation() As String
        Get
            Return _importLocation
        End Get
        Set(ByVal value As String)
            _importLocation = value
            OnPropertyChanged("ImportLocation")
        End Set
    End Property

    Public Property ExportLocation() As String
        Get
            Return _exportLocation
        End Get
        Set(ByVal value As String)
            _exportLocation = value
            OnPropertyChanged("ExportLocation")
        End Set
    End Property

    Public Property SearchSubDirectories() As Boolean
        Get
            Return _searchSubDirectories
        End Get
        Set(ByVal value As Boolean)
            _searchSubDirectories = value
            OnPropertyChanged("SearchSubDirectories")
        End Set
    End Property

    ''' <summary>
    ''' The setter pushes the new value onto every file already in FoundFiles, so ticking it
    ''' overwrites each file's individual Selected choice.
    ''' </summary>
    Public Property IsAllSelected() As Boolean
        Get
            Return _isAllSelected
        End Get
        Set(ByVal value As Boolean)
            _isAllSelected = value
            OnPropertyChanged("IsAllSelected")
            UpdateAllFileSelection()
        End Set
    End Property

    Public Property SearchStatusText() As String
        Get
            Return _searchStatusText
        End Get
        Set(ByVal value As String)
            _searchStatusText = value
            OnPropertyChanged("SearchStatusText")
        End Set
    End Property

    Public Property SearchProgressValue() As Integer
        Get
            Return _searchProgressValue
        End Get
        Set(ByVal value As Integer)
            _searchProgressValue = value
            OnPropertyChanged("SearchProgressValue")
        End Set
    End Property

    Public Property SearchProgressMaximum() As Integer
        Get
            Return _searchProgressMaximum
        End Get
        Set(ByVal value As Integer)
            _searchProgressMaximum = value
            OnPropertyChanged("SearchProgressMaximum")
        End Set
    End Property

    Public Property SearchProgressIsIndeterminate() As Boolean
        Get
            Return _searchProgressIsIndeterminate
        End Get
        Set(ByVal value As Boolean)
            _searchProgressIsIndeterminate = value
            OnPropertyChanged("SearchProgressIsIndeterminate")
        End Set
    End Property

    Public Property ExportStatusText() As String
        Get
            Return _exportStatusText
        End Get
        Set(ByVal value As String)
            _exportStatusText = value
            OnPropertyChanged("ExportStatusText")
        End Set
    End Property

    Public Property ExportProgressValue() As Integer
        Get
            Return _exportProgressValue
        End Get
        Set(ByVal value As Integer)
            _exportProgressValue = value
            OnPropertyChanged("ExportProgressValue")
        End Set
    End Property

    Public Property ExportProgressMaximum() As Integer
        Get
            Return _exportProgressMaximum
        End Get
        Set(ByVal value As Integer)
            _exportProgressMaximum = value
            OnPropertyChanged("ExportProgressMaximum")
        End Set
    End Property

    ''' <summary>
    ''' Written only through SearchIsRunning and ExportIsRunning in this class, so whichever of the
    ''' two was set last wins.
    ''' </summary>
    Public Property IsRunning() As Boolean
        Get
            Return _isRunning
        End Get
        Set(ByVal value As Boolean)
            _isRunning = value
            OnPropertyChanged("IsRunning")
        End Set
    End Property

    Public Property SearchEnabled() As Boolean
        Get
            Return _searchEnabled
        End Get
        Set(ByVal value As Boolean)
            _searchEnabled = value
            OnPropertyChanged("SearchEnabled")
        End Set
    End Property

    Public Property StopEnabled() As Boolean
        Get
            Return _stopEnabled
        End Get
        Set(ByVal value As Boolean)
            _stopEnabled = value
            OnPropertyChanged("StopEnabled")
        End Set
    End Property

    Public Property ExportEnabled() As Boolean
        Get
            Return _exportEnabled
        End Get
        Set(ByVal value As Boolean)
            _exportEnabled = value
            OnPropertyChanged("ExportEnabled")
        End Set
    End Property

    ''' <summary>
    ''' Read-only so bindings always see the same collection instance; searches clear and refill it
    ''' rather than replacing it.
    ''' </summary>
    Public ReadOnly Property FoundFiles() As ObservableCollection(Of MilestoneFileData)
        Get
            Return _foundFiles
        End Get
    End Property
#End Region


#Region "Constructor"
    ''' <summary>
    ''' Order matters here: _foundFiles and _model must exist before LoadSettings, because it asks
    ''' the model for a default path and sets IsAllSelected, which iterates FoundFiles.
    ''' </summary>
    Public Sub New(ByVal viewWindow As MilesToPngView)
        Me.ViewWindow = viewWindow

        ' Initialize command objects
        Me.ImportLocationCommand = New RelayCommand(AddressOf BrowseImportLocation)
        Me.ExportLocationCommand = New RelayCommand(AddressOf BrowseExportLocation)
        Me.SearchCommand = New RelayCommand(AddressOf SearchFiles)
        Me.StopCommand = New RelayCommand(AddressOf StopSearch)
        Me.ExportCommand = New RelayCommand(AddressOf ExportFiles)

        ' Initiate Data Structures
        _foundFiles = New ObservableCollection(Of MilestoneFileData)()
        ' The model receives this instance so it can call UpdateSearchProgress,
        ' UpdateExportProgress, AddFoundFile and SetErrorFindFiles.
        _model = New MilesToPngModel(Me)

        LoadSettings()
        CheckMilestonesInstallation()

    End Sub

    ''' <summary>
    ''' Falls back in steps for the import folder: the stored value, then the model's save location,
    ''' then a prompt text shown in place of a path. Any failure only warns, leaving whatever
    ''' properties were already set.
    ''' </summary>
    Private Sub LoadSettings()
        Try
            Dim currentProfileTag As String = AddinModule.CurrentInstance.GetProfileTag()
            ' Settings are stored under a section named by the current profile tag, so each
            ' profile keeps its own folders and options.
            Dim importLoc As String = GetSetting("SharedFlds_ObbeRex", currentProfileTag, "ImportLoc", "")

            If String.IsNullOrEmpty(importLoc) Then
                ImportLocation = _model.GetCriticalPathSaveLocation()
            Else
                ImportLocation = importLoc
            End If

            ' Checked again because the model's fallback may also return nothing.
            If String.IsNullOrEmpty(ImportLocation) Then
                ImportLocation = "Select the folder containing your Milestones Pro files"
            End If

            ExportLocation = GetSetting("SharedFlds_ObbeRex", currentProfileTag, "ExportLoc", "Select the folder to save PNG files to")

            Dim searchSubDirs As String = GetSetting("SharedFlds_ObbeRex", currentProfileTag, "SearchSubDirs", "False")
            ' Passing the property ByRef lets VB write the parsed result back through the setter;
            ' an unparseable stored value yields False.
            Boolean.TryParse(searchSubDirs, SearchSubDirectories)

            'Always default Select All to True on load
            IsAllSelected = True
        Catch ex As Exception
            Message.ShowMessage(New ShowMessageBoxArgs($"Error loading settings: {ex.Message}", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Warning), ViewWindow)
        End Try
    End Sub
    ''' <summary>
    ''' Only warns; the window stays usable when the installation check fails.
    ''' </summary>
    Private Sub CheckMilestonesInstallation()
        If Not _model.IsMilesInstalled() Then
            Message.ShowMessage(New ShowMessageBoxArgs("We were unable to detect an installed version of Milestones Professional on your computer. The utility may not work as expected.", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Warning), ViewWindow)
        End If
    End Sub

#End Region

#Region "Command Implementations"
    ''' <summary>
    ''' Cancelling the folder dialog yields an empty string, which leaves both the property and the
    ''' stored setting unchanged; a real choice is saved at once.
    ''' </summary>
    Private Sub BrowseImportLocation(ByVal parameter As Object)
        Try
            Dim selectedFolder As String = Message.GetUserFolder("Please select the folder containing your Milestones Pro files", ImportLocation)

            If Not String.IsNullOrEmpty(selectedFolder) Then
                ImportLocation = selectedFolder
                SaveSetting("SharedFlds_ObbeRex", AddinModule.CurrentInstance.GetProfileTag(), "ImportLoc", ImportLocation)
            End If
        Catch ex As Exception
            Message.ShowMessage(New ShowMessageBoxArgs($"Error selecting import folder: {ex.Message}", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error), ViewWindow)
        End Try
    End Sub

    Private Sub BrowseExportLocation(ByVal parameter As Object)
        Try
            Dim selectedFolder As String = Message.GetUserFolder("Please select the folder to save PNG files to", ExportLocation)

            If Not String.IsNullOrEmpty(selectedFolder) Then
                ExportLocation = selectedFolder
                SaveSetting("SharedFlds_ObbeRex", AddinModule.CurrentInstance.GetProfileTag(), "ExportLoc", ExportLocation)
            End If
        Catch ex As Exception
            Message.ShowMessage(New ShowMessageBoxArgs($"Error selecting export folder: {ex.Message}", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error), ViewWindow)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the search on the calling thread and resets all per-run state first; the Finally block
    ''' restores button states whether the search succeeds or throws.
    ''' </summary>
    Private Sub SearchFiles(ByVal parameter As Object)
        Try
            ' State: Disable buttons, clear collections, set running flags
            SetButtonStates(False)
            ' Both flags are reset before the model starts, so a previous Stop or error does not
            ' carry into this run.
            _continueSearch = True
            _errorFindFiles = False
            FoundFiles.Clear()
            SearchProgressIsIndeterminate = True
            ' The subfolder option is persisted at search time rather than when it is ticked.
            SaveSetting("SharedFlds_ObbeRex", AddinModule.CurrentInstance.GetProfileTag(), "SearchSubDirs", SearchSubDirectories.ToString())
            ' Start Search
            SearchIsRunning = True
            ' The model fills FoundFiles through AddFoundFile and reports progress through
            ' UpdateSearchProgress while this call runs.
            _model.PopulateMilestoneFiles(ImportLocation, SearchSubDirectories, _continueSearch)

            ' Reapplying IsAllSelected marks every newly added file as selected, since files added
            ' during the search keep their own default.
            If FoundFiles.Count > 0 Then
                ExportEnabled = True
                ' Select all files by default
                IsAllSelected = True
            End If

            If _errorFindFiles Then
                Message.ShowMessage(New ShowMessageBoxArgs("Some directories and files were not loaded due to permissions or other file directory issues. If you do not see the desired file loaded, please try moving it to a new location.", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Warning), ViewWindow)
            End If

            ' Cleanup state variables
            SearchStatusText = ""
            SearchProgressIsIndeterminate = False
            SearchIsRunning = False

        Catch ex As Exception
            Message.ShowMessage(New ShowMessageBoxArgs($"Error during search: {ex.Message}", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error), ViewWindow)
            SearchProgressIsIndeterminate = False
            SearchIsRunning = False
        Finally
            ' SetButtonStates(True) recalculates ExportEnabled from the file count, so an empty
            ' result leaves Export disabled.
            SetButtonStates(True)
        End Try
    End Sub
    ''' <summary>
    ''' Clears the continue flag the search reads, disables Stop and halts the indeterminate
    ''' progress animation.
    ''' </summary>
    Private Sub StopSearch(ByVal parameter As Object)
        _continueSearch = False
        StopEnabled = False
        SearchProgressIsIndeterminate = False
    End Sub

    ''' <summary>
    ''' Both checks return before any state changes; the Finally block still runs on those returns
    ''' and simply re-enables the buttons.
    ''' </summary>
    Private Sub ExportFiles(ByVal parameter As Object)
        Try

            ' This also rejects the prompt text shown when no export folder has been saved, since
            ' it is not an existing directory.
            If Not System.IO.Directory.Exists(ExportLocation) Then
                Message.ShowMessage(New ShowMessageBoxArgs("The export location does not exist. Please ensure it is a valid path, or contact OBTEREL for assistance.", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error), ViewWindow)
                Return
            End If

            If FoundFiles.Count = 0 Then
                Message.ShowMessage(New ShowMessageBoxArgs("You must use the 'Search' button to locate files, and then select the files to export.", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error), ViewWindow)
                Return
            End If

            SetButtonStates(False)
            ExportIsRunning = True

            ' Only export files that are selected
            Dim selectedFiles = FoundFiles.Where(Function(f) f.Selected).ToList()

            _model.ExportSelectedFiles(selectedFiles, ExportLocation)
            ExportIsRunning = False

            Message.ShowMessage(New ShowMessageBoxArgs("Export process complete!", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Information), ViewWindow)

        Catch ex As Exception
            Message.ShowMessage(New ShowMessageBoxArgs($"Error during export: {ex.Message}", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error), ViewWindow)
            ExportIsRunning = False
        Finally
            SetButtonStates(True)
        End Try
    End Sub
#End Region


#Region "UI Helper Methods"
    ''' <summary>
    ''' Example: enabled False gives Search off, Export off and Stop on; enabled True with 3 files
    ''' gives Search on, Export on and Stop off, and with 0 files Export stays off.
    ''' </summary>
    Private Sub SetButtonStates(ByVal enabled As Boolean)
        SearchEnabled = enabled
        ExportEnabled = enabled AndAlso FoundFiles.Count > 0
        StopEnabled = Not enabled
    End Sub

    ''' <summary>
    ''' Called from the IsAllSelected setter. It does nothing while the collection is empty.
    ''' </summary>
    Private Sub UpdateAllFileSelection()
        For Each file In FoundFiles
            file.Selected = IsAllSelected
        Next
    End Sub
#End Region


#Region "Thread-Safe Callback Methods for Views"
    ' Thread-safe method to update search progress
    Public Sub UpdateSearchProgress(ByVal current As Integer, ByVal total As Integer, ByVal status As String)
        ' Values need to be evaluated even in CLI
        If ViewWindow Is Nothing OrElse ViewWindow.Dispatcher Is Nothing Then
            ' CLI Mode
            SearchProgressMaximum = total
            ' Guards the zero total; otherwise current divided by 0 would produce a non-finite
            ' value that CInt cannot convert.
            If SearchProgressMaximum = 0 Then
                SearchProgressValue = 0
                SearchStatusText = ""
            Else
                ' Because the maximum equals total, this reduces to current: with current 3 and
                ' total 10, 3 / 10 * 10 = 3.0, so the value is 3. The "/" operator divides as
                ' Double, so nothing is truncated before CInt.
                SearchProgressValue = CInt((current / total) * SearchProgressMaximum)
                SearchStatusText = status
            End If
            Return
        End If

        ' GUI Mode
        ViewWindow.Dispatcher.Invoke(
            DispatcherPriority.Background,
            New Action(
                Sub()
                    ' Invoke blocks the caller until the dispatcher runs this at Background
                    ' priority, keeping bound properties changed on the window's thread.
                    SearchProgressMaximum = total
                    If SearchProgressMaximum = 0 Then
                        SearchProgressValue = 0
                        SearchStatusText = ""
                    Else
                        SearchProgressValue = CInt((current / total) * SearchProgressMaximum)
                        SearchStatusText = status
                    End If
                End Sub
            )
        )
    End Sub

    ' Thread-safe method to update export progress
    Public Sub UpdateExportProgress(ByVal current As Integer, ByVal total As Integer, ByVal status As String)
        ' Values need to be evaluated even in CLI
        If ViewWindow Is Nothing OrElse ViewWindow.Dispatcher Is Nothing Then
            ' CLI Mode
            ExportProgressMaximum = total
            ' Same logic as the search progress. A zero total clears the value and status instead
            ' of dividing.
            If ExportProgressMaximum = 0 Then
                ExportProgressValue = 0
                ExportStatusText = ""
            Else
                ExportProgressValue = CInt((current / total) * ExportProgressMaximum)
                ExportStatusText = status
            End If
            Return
        End If

        ' GUI Mode
        ViewWindow.Dispatcher.Invoke(
            DispatcherPriority.Background,
            New Action(
                Sub()
                    ExportProgressMaximum = total
                    If ExportProgressMaximum = 0 Then
                        ExportProgressValue = 0
                        ExportStatusText = ""
                    Else
                        ExportProgressValue = CInt((current / total) * ExportProgressMaximum)
                        ExportStatusText = status
                    End If
                End Sub
            )
        )
    End Sub

    ' Thread-safe method to add a file to the collection
    Public Sub AddFoundFile(ByVal fileData As MilestoneFileData)
        ' Without a window there is no UI thread to protect, so the file is added directly.
        If ViewWindow Is Nothing OrElse ViewWindow.Dispatcher Is Nothing Then
            FoundFiles.Add(fileData)
            Return
        End If

        ' A collection bound to the view must change on the dispatcher thread, so the add is
        ' marshalled there and the caller waits for it.
        ViewWindow.Dispatcher.Invoke(
            New Action(
                Sub()
                    FoundFiles.Add(fileData)
                End Sub
            )
        )
    End Sub

    ' Thread-safe method to set _errorFindFiles flag
    Public Sub SetErrorFindFiles()
        ' Only ever sets the flag. SearchFiles clears it at the start of each run and reads it
        ' once the model returns.
        _errorFindFiles = True
    End Sub

    ' Thread-safe method to set _continueSearch flag
    Public Sub SetContinueSearch(ByVal value As Boolean)
        ' Lets code outside this class write the same flag that StopSearch clears and SearchFiles
        ' resets to True.
        _continueSearch = value
    End Sub
#End Region



End Class
End Namespace
