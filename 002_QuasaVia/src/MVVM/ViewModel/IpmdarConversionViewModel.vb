Imports QuasaVia.Core
Imports QuasaVia.MVVM.Model
Imports QuasaVia.MVVM.View
Imports Microsoft.Office.Interop.MSProject
Imports Microsoft.Win32

Namespace MVVM.ViewModel
    Partial Public Class IpmdarConversionViewModel
        Inherits ObservableObject

        Private WithEvents ViewWindow As IpmdarConversionView
        Private _profiles As List(Of String)
        Private _profile As String
        Private _convertCommand As RelayCommand
        Private _viewClosingHandler As ComponentModel.CancelEventHandler = AddressOf OnViewWindowClosing
        ''' <summary>
        ''' Stays False until Convert runs; the closing prompt checks this flag.
        ''' </summary>
        Private _convertActionTriggered As Boolean = False

        Public Property Settings As IpmdarSettings

        Public Property Profile As String
            Get
                Return _profile
            End Get
            Set(value As String)
                _profile = value
                OnPropertyChanged("Profile")
            End Set
        End Property

        Public Property Profiles As List(Of String)
            Get
                Return _profiles
            End Get
            Set(value As List(Of String))
                _profiles = value
                OnPropertyChanged("Profiles")
            End Set
        End Property

        ' Commands
        Public ReadOnly Property ConvertCommand As RelayCommand
            Get
                If _convertCommand Is Nothing Then
                    _convertCommand = New RelayCommand(Sub() ConvertProfile())
                End If
                Return _convertCommand
            End Get
        End Property

        Sub New(viewWindow As IpmdarConversionView)
            Me.ViewWindow = viewWindow
            LoadLegacyProfiles()

            AddHandler viewWindow.Closing, _viewClosingHandler
        End Sub

        ''' <summary>
        ''' Closing without a conversion asks for confirmation. No cancels the close, and Yes leaves
        ''' Settings as Nothing.
        ''' </summary>
        Private Sub OnViewWindowClosing(sender As Object, e As System.ComponentModel.CancelEventArgs)
            If Not _convertActionTriggered Then
                ' Prompt user for confirmation
                Dim args As New ShowMessageBoxArgs("No profile was converted. Are you sure you want to exit?", "IPMDAR Settings Conversion", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
                Message.ShowMessage(args, Nothing)
                If args.Result = DialogResult.No Then
                    e.Cancel = True
                Else
                    Settings = Nothing
                End If
            End If
        End Sub

        Private Sub LoadLegacyProfiles()
            ' Expects this key to exist, because OpenSubKey gives Nothing when it is absent.
            ' Profiles are stored as subkeys named "Profile: <name>".
            Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey(SETTINGS_SUBKEY & LEGACY_DARSETTINGS_SAVE)
            Profiles = New List(Of String)

            For Each subkey As String In key.GetSubKeyNames()
                ' Only names with text after the prefix are listed, e.g. "Profile: Monthly" gives
                ' "Monthly" and a bare "Profile: " is skipped.
                If subkey.StartsWith("Profile: ") AndAlso subkey.Length > "Profile: ".Length Then
                    Profiles.Add(subkey.Substring("Profile: ".Length))
                End If
            Next

            key.Close()
        End Sub

        Private Sub ConvertProfile()
            ' This action has been triggered (true) - this will allows the current working set of ipmdarSettings
            ' to be set (even if null).
            _convertActionTriggered = True
            ' MigrateRegistryProfile always returns an object, so Settings is never Nothing at the
            ' save below.
            Settings = MigrateRegistryProfile(Profile)

            ' Since we have specifically converted this profile to the schedule, save it
            ' so can bypass the conversion of it at the first load.
            Settings.SaveSettingsToSchedule()

            ' Close raises Closing, and the flag set above skips the prompt.
            ViewWindow.Close()
        End Sub

        Public Function MigrateRegistryProfile(profileName As String) As IpmdarSettings
            Dim migratedSettings As New IpmdarSettings(profileName)
            ' If loading, cleansing or saving throws, the defaults are set but not saved here;
            ' ConvertProfile saves them afterwards.
            Try
                migratedSettings.LoadFromRegistry(AddinModule.CurrentInstance.HostApplication)
                migratedSettings.CleanseLegacyDefaultValues()

                ' This will trigger the save of any new values.  Kind of sucks that we have to do this.
                ' That being said, we need to do INTENTIONALLY because otherwise the code will run
                ' an automatic conversion EVERY time the input form is loaded, not just the first time.
                migratedSettings.SaveSettingsToSchedule()

            Catch ex As System.Exception
                ' Must not have been a registry based entry OR it lost it's settings.
                ' So, Load defaults and save (thereby adding the information).
                migratedSettings.InitializeDefaultValues()
            End Try
            Return migratedSettings
        End Function

    End Class
End Namespace
