Imports QuasaVia.Core
Imports QuasaVia.MVVM.Model
Imports QuasaVia.MVVM.View
Imports Microsoft.Win32
Imports Office = Microsoft.Office.Core

Namespace MVVM.ViewModel
    ''' <summary>
    ''' ViewModel for the IPMDAR Home View.
    ''' Manages the presentation logic for the simplified export interface.
    ''' </summary>
    Public Class IpmdarHomeViewModel
        Inherits ObservableObject

        Private Const TITLE As String = "IPMDAR - Export"
        Private _model As IpmdarHomeModel
        Private _reportingEndDate As Date
        Private _showDurationInDays As Boolean
        Private _showDurationInHours As Boolean
        Private _useCustomExportLocation As Boolean
        Private _isExporting As Boolean
        Private _statusMessage As String
        Private _viewWindow As IpmdarHomeView

        ''' <summary>
        ''' Gets or sets the reporting end date.
        ''' </summary>
        Public Property ReportingEndDate() As Date
            Get
                Return _reportingEndDate
            End Get
            Set
                _reportingEndDate = Value
                OnPropertyChanged("ReportingEndDate")
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets whether durations are shown in days.
        ''' </summary>
        Public Property ShowDurationInDays() As Boolean
            Get
                Return _showDurationInDays
            End Get
            Set
                _showDurationInDays = Value
                ' Turning one unit on clears the other, and both notifications are raised so the
                ' cleared binding refreshes. Setting one to False does not turn the other on, so
                ' both can be False.
                If Value Then _showDurationInHours = False
                OnPropertyChanged("ShowDurationInDays")
                OnPropertyChanged("ShowDurationInHours")
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets whether durations are shown in hours.
        ''' </summary>
        Public Property ShowDurationInHours() As Boolean
            Get
                Return _showDurationInHours
            End Get
            Set
                _showDurationInHours = Value
                If Value Then _showDurationInDays = False
                OnPropertyChanged("ShowDurationInHours")
                OnPropertyChanged("ShowDurationInDays")
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets whether to use a custom export location.
        ''' </summary>
        Public Property UseCustomExportLocation() As Boolean
            Get
                Return _useCustomExportLocation
            End Get
            Set
                _useCustomExportLocation = Value
                OnPropertyChanged("UseCustomExportLocation")
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets whether an export is currently in progress.
        ''' </summary>
        Public Property IsExporting() As Boolean
            Get
                Return _isExporting
            End Get
            Set
                _isExporting = Value
                OnPropertyChanged("IsExporting")
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the current status message.
        ''' </summary>
        Public Property StatusMessage() As String
            Get
                Return _statusMessage
            End Get
            Set
                _statusMessage = Value
                OnPropertyChanged("StatusMessage")
            End Set
        End Property

        ''' <summary>
        ''' Command to run the export.
        ''' </summary>
        Public ReadOnly Property RunExportCommand() As RelayCommand
            Get
                Return _runExportCommand
            End Get
        End Property
        Private ReadOnly _runExportCommand As RelayCommand

        ''' <summary>
        ''' Command to open the settings view.
        ''' </summary>
        Public ReadOnly Property OpenSettingsCommand() As RelayCommand
            Get
                Return _openSettingsCommand
            End Get
        End Property
        Private ReadOnly _openSettingsCommand As RelayCommand

        ''' <summary>
        ''' Command to exit the application.
        ''' </summary>
        Public ReadOnly Property ExitCommand() As RelayCommand
            Get
                Return _exitCommand
            End Get
        End Property
        Private ReadOnly _exitCommand As RelayCommand

        ''' <summary>
        ''' Initializes a new instance of the <see cref="IpmdarHomeViewModel"/> class.
        ''' </summary>
        ''' <param name="viewWindow">The parent view window.</param>
        Public Sub New(ByVal viewWindow As IpmdarHomeView)
            ' Initializations
            _viewWindow = viewWindow
            _model = New IpmdarHomeModel(_viewWindow)

            ' Initialize commands
            _runExportCommand = New RelayCommand(AddressOf RunExport, AddressOf CanRunExport)
            _openSettingsCommand = New RelayCommand(AddressOf OpenSettings)
            _exitCommand = New RelayCommand(AddressOf ExitApplication)

            ' Initialize properties with default values
            _reportingEndDate = Date.Today
            ' These defaults stand when the default profile cannot be read. LoadMainFormSettings
            ' runs after them, so stored values win.
            _showDurationInHours = True
            _useCustomExportLocation = False

            ' Load the Main Form and UI settings
            LoadMainFormSettings()
        End Sub

        ''' <summary>
        ''' Loads the main form settings from the default settings profile.
        ''' </summary>
        Private Sub LoadMainFormSettings()
            ' Any failure leaves the constructor defaults, plus whatever properties were already
            ' assigned before the error.
            Try
                ' Create a settings object from default settings profile
                Dim settings As New IpmdarSettings("Default Profile")

                ' Get values for relevant main form LCs
                Dim sReportingEndDate As String = settings.ReportingEndDate.ToString
                Dim sDurationInDays As String = settings.DurationInDays
                Dim sUseCustomExportLocation As String = settings.UseCustomExportLocation

                ' Check value for, and populate main form LCs accordingly:
                If IsDate(sReportingEndDate) Then
                    ReportingEndDate = CDate(sReportingEndDate)
                End If
                Dim bDurationInDays As Boolean
                Boolean.TryParse(sDurationInDays, bDurationInDays)
                ' Days is set before Hours so that exactly one unit ends up True. A stored value
                ' that TryParse cannot read leaves False, which selects hours.
                ShowDurationInDays = bDurationInDays
                ShowDurationInHours = Not bDurationInDays

                Dim bUseCustomExportLocation As Boolean
                Boolean.TryParse(sUseCustomExportLocation, bUseCustomExportLocation)
                UseCustomExportLocation = bUseCustomExportLocation

            Catch ex As Exception
                ' Silently handle errors loading defaults - use fallback defaults
            End Try
        End Sub

        ''' <summary>
        ''' Performs the IPMDAR export operation.
        ''' </summary>
        ''' <param name="parameter">The command parameter.</param>
        Private Sub RunExport(ByVal parameter As Object)
            Try
                ' While this is True, CanRunExport blocks a second run. The Finally clears it even
                ' on the early Returns below.
                IsExporting = True
                StatusMessage = "Loading settings profile..."

                ' PHASE 1: Identify the current settings profile
                Dim settings As New IpmdarSettings("Default Profile")
                If settings Is Nothing Then
                    Message.ShowMessage(New ShowMessageBoxArgs("Failed to load the selected settings profile.",
                        TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error), _viewWindow)
                    Return
                End If

                ' PHASE 2: Set the Settings ByRef variables with values from the Home Form
                settings.UseCustomExportLocation = UseCustomExportLocation
                settings.ReportingEndDate = ReportingEndDate
                settings.DurationInDays = ShowDurationInDays

                ' PHASE 3: Perform the Export
                StatusMessage = "Performing export..."
                Dim customSaveLocation As String = ""

                ' A custom save location must be provided when the checkbox is checked.
                If UseCustomExportLocation Then
                    customSaveLocation = AddinModule.CurrentInstance.BrowseForFolder("Choose the folder to export the IPMDAR results to.", "")
                    ' An empty result from the folder browser stops the export, and nothing is
                    ' sent to the model.
                    If String.IsNullOrEmpty(customSaveLocation) Then
                        Message.ShowMessage(New ShowMessageBoxArgs("Custom save location was not provided, so the export cannot continue.",
                            TITLE, MessageBoxButtons.OK, MessageBoxIcon.Warning), _viewWindow)
                        Return
                    End If
                End If

                Dim result As String = _model.PerformExport(settings, ReportingEndDate, ShowDurationInDays, UseCustomExportLocation, customSaveLocation, False)

                ' This is shown only until the Finally block sets "Ready".
                StatusMessage = "Export completed"

                ' Results carry a prefix: "SUCCESS:" and "WARNING:" are eight characters and
                ' "ERRORS:" is seven, which is why Substring(8) or Substring(7) strips them. Any
                ' other string is shown whole as an error.
                If result.StartsWith("SUCCESS:") Then
                    Message.ShowMessage(New ShowMessageBoxArgs(result.Substring(8), TITLE, MessageBoxButtons.OK, MessageBoxIcon.Information), _viewWindow)
                ElseIf result.StartsWith("WARNING:") Then
                    ' Handle warning case - ask user if they want to continue
                    Dim continueMsg As New ShowMessageBoxArgs(result.Substring(8) & vbCrLf & vbCrLf & "Are you sure you want to continue?",
                        TITLE, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                    Message.ShowMessage(continueMsg, _viewWindow)

                    ' The user's answer is read back from the same args object that was passed to
                    ' ShowMessage.
                    If continueMsg.Result = DialogResult.Yes Then
                        StatusMessage = "Continuing export..."
                        ' The second pass reuses the folder chosen above, so the user is not asked
                        ' for it again.
                        result = _model.PerformExport(settings, ReportingEndDate, ShowDurationInDays, UseCustomExportLocation, customSaveLocation, True)
                        HandleFinalResult(result)
                    Else
                        ' Declining the warnings skips the second pass and shows the model's
                        ' errors instead.
                        _model.ShowErrors()
                    End If
                ElseIf result.StartsWith("ERRORS:") Then
                    Message.ShowMessage(New ShowMessageBoxArgs(result.Substring(7), TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error), _viewWindow)
                    _model.ShowErrors()
                Else
                    Message.ShowMessage(New ShowMessageBoxArgs(result, TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error), _viewWindow)
                End If

            Catch ex As Exception
                Message.ShowMessage(New ShowMessageBoxArgs($"Export failed: {ex.Message}", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error), _viewWindow)
            Finally
                IsExporting = False
                StatusMessage = "Ready"
            End Try

        End Sub

        Private Sub HandleFinalResult(ByVal result As String)
            If result.StartsWith("SUCCESS:") Then
                Message.ShowMessage(New ShowMessageBoxArgs(result.Substring(8), TITLE, MessageBoxButtons.OK, MessageBoxIcon.Information), _viewWindow)
            Else
                ' Anything other than a SUCCESS: result is handled as an ERRORS: result and loses
                ' its first seven characters. A result shorter than that makes Substring throw,
                ' and the Catch in RunExport reports it.
                Message.ShowMessage(New ShowMessageBoxArgs(result.Substring(7), TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error), _viewWindow)
                _model.ShowErrors()
            End If
        End Sub

        ''' <summary>
        ''' Determines whether an export can be run.
        ''' </summary>
        ''' <param name="parameter">The command parameter.</param>
        ''' <returns>True if not exporting; otherwise false.</returns>
        Private Function CanRunExport(ByVal parameter As Object) As Boolean
            ' IsExporting is set and cleared only by RunExport.
            Return Not IsExporting
        End Function

        ''' <summary>
        ''' Loads the IPMDAR settings view.
        ''' </summary>
        ''' <param name="parameter">The command parameter.</param>
        Private Sub OpenSettings(ByVal parameter As Object)
            Try
                StatusMessage = "Loading Settings..."

                ' Load the Settings View
                CheckForSettingsExist()
                Dim settingsView As New IpmdarSettingsView()
                ' ShowDialog blocks until the settings view closes.
                settingsView.ShowDialog()

                StatusMessage = "Ready"
            Catch ex As Exception
                Message.ShowMessage(New ShowMessageBoxArgs($"Error opening settings: {ex.Message}", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error), _viewWindow)
                StatusMessage = "Ready"
            End Try
        End Sub

        ''' <summary>
        ''' Exits the application.
        ''' </summary>
        ''' <param name="parameter">The command parameter.</param>
        Private Sub ExitApplication(ByVal parameter As Object)
            ' This closes only the home view window.
            _viewWindow.Close()
        End Sub

        Public Sub CheckForSettingsExist()
            Dim projSettingsExist As Boolean
            Dim schedule As Object
            Dim listRegistryProfiles As New List(Of String)
            Try
                ' Determine if Settings exist for the Project Schedule.
                projSettingsExist = False
                ' With no active project, projSettingsExist stays False, so the legacy check still
                ' runs.
                schedule = AddinModule.CurrentInstance.HostApplication.ActiveProject
                If schedule IsNot Nothing Then
                    ' Any custom document property whose name starts with "IPMUDAR-" counts as a
                    ' stored profile, and the first match is enough.
                    For Each prop As Office.DocumentProperty In schedule.CustomDocumentProperties
                        If prop.Name.StartsWith(IpmdarSettings.PROPERTY_PREFIX) Then
                            projSettingsExist = True
                            Exit For
                        End If
                    Next
                End If

                ' If no Profiles have yet been applied to the Schedule,
                ' then check the User's Registry for *LEGACY IPMDAR Profiles*:
                ' If they exist, then give the option to Convert them by opening the Conversion View.
                If projSettingsExist = False Then
                    ' This is the current-user key where the VB SaveSetting and GetSetting
                    ' functions keep their data, with IPMDAR_Settings as the application name.
                    Dim legacySettingsKeyPath As String = SETTINGS_SUBKEY & LEGACY_DARSETTINGS_SAVE
                    Dim legacySettingsKey As RegistryKey = Registry.CurrentUser.OpenSubKey(legacySettingsKeyPath)
                    Dim legacyProfilesExist As Boolean = False
                    ' Without the legacy key there is nothing to convert, so no prompt is shown.
                    If legacySettingsKey Is Nothing Then Exit Sub

                    For Each childKey As String In legacySettingsKey.GetSubKeyNames()
                        ' A subkey named exactly "Profile: " with nothing after it does not count
                        ' as a profile.
                        If childKey.StartsWith("Profile: ") AndAlso childKey.Length > "Profile: ".Length Then
                            legacyProfilesExist = True
                            Exit For
                        End If
                    Next
                    legacySettingsKey.Close()

                    If legacyProfilesExist Then
                        Dim promptText As String = "Your schedule does not have an IPMDAR Settings Profile saved to it, " &
                                                   "but the tool detects old legacy IPMDAR Settings Profiles established on your device. " &
                                                   "Do you want to convert a legacy Settings Profile and assign it to this schedule?"

                        ' Show prompt message (yes/no):
                        Dim msgArgs As New ShowMessageBoxArgs(promptText, "IPMDAR Settings", MessageBoxButtons.YesNo, MessageBoxIcon.Information)
                        Message.ShowMessage(msgArgs, Nothing)

                        ' Based on prompt message response, open the Conversion View or not:
                        If msgArgs.Result = DialogResult.Yes Then
                            Dim conversionView As New IpmdarConversionView()
                            ' The owner keeps the conversion view tied to the home window while it
                            ' is open.
                            conversionView.Owner = _viewWindow
                            conversionView.ShowDialog()
                        End If

                    End If
                End If

            Catch ex As Exception
                ' The error goes back to the caller; OpenSettings reports it to the user.
                Throw ex
            End Try
        End Sub

    End Class
End Namespace
