' Runs the IPMDAR settings window: it lists the task fields of the host Microsoft Project
' application, fills the dropdowns, and edits one IpmdarSettings profile. The constructor needs an
' order: Project is resolved first, the lists are filled, a default profile is created, and only
' then is the list without N/A copied from the full field list. Once the Settings setter
' subscribes to a profile, every profile edit sets IsDirty and re-raises the matching
' lookup-enabled property. Those getters ask Project whether the mapped field has a value list,
' and they switch off lookups that cannot work. The save command saves the profile and closes the
' window; any other close goes through a Closing handler that offers to save unsaved edits.
Imports System.Collections.ObjectModel
Imports QuasaVia.Core
Imports QuasaVia.MVVM.Model
Imports QuasaVia.MVVM.View
Imports Microsoft.Office.Interop

Namespace MVVM.ViewModel
    Public Class IpmdarSettingsViewModel
        Inherits ObservableObject

#Region "Constants"
        ''' <summary>
        ''' Name given to the profile that InitializeData creates each time the window opens.
        ''' </summary>
        Private Const DEFAULT_NAME As String = "Default Profile"
        ''' <summary>
        ''' Caption used on every message box this view model shows, so all errors and prompts
        ''' appear under one title.
        ''' </summary>
        Private Const TITLE As String = "IPMDAR - Settings"
#End Region

#Region "Private Fields"
        ''' <summary>
        ''' The profile being edited, reached only through the Settings property, whose setter keeps
        ''' the PropertyChanged subscription in step with this field.
        ''' </summary>
        Private _settings As IpmdarSettings
        ''' <summary>
        ''' Holds the N/A entry first and Notes second, then the numbered fields in prefix order;
        ''' LoadAvailableFields is the only method that fills it.
        ''' </summary>
        Private _availableFields As ObservableCollection(Of FieldItem)
        ''' <summary>
        ''' Built once in the constructor, after InitializeData, by copying every item whose FieldId
        ''' is not 0; later changes to AvailableFields do not reach it.
        ''' </summary>
        Private _availableFieldsNoNA As ObservableCollection(Of FieldItem)  ' the same fields without N/A
        Private _securityMarkingOptions As ObservableCollection(Of String)
        Private _contractorIdTypes As ObservableCollection(Of String)
        Private _isDirty As Boolean
        ''' <summary>
        ''' Host Project instance, used for every field-name, custom-name and value-list query in
        ''' this class.
        ''' </summary>
        Private _projectApp As MSProject.Application
        ''' <summary>
        ''' Owner window for message boxes, and the target of Close for both commands.
        ''' </summary>
        Private _viewWindow As IpmdarSettingsView
        ''' <summary>
        ''' Kept in a field because the parameterless OnViewWindowClosing only fits
        ''' CancelEventHandler through relaxed delegate conversion, and each such AddressOf makes a
        ''' new wrapper; RemoveHandler must get this same instance, or the handler stays attached.
        ''' </summary>
        Private _viewClosingHandler As System.ComponentModel.CancelEventHandler = AddressOf OnViewWindowClosing

#Region "Private Fields"
        ' Create a private shared instance of N/A field
        Private Shared ReadOnly NA_FIELD As New FieldItem(CBNAVAL, 0)
#End Region

#End Region

#Region "Constructor and Initialization"
        ''' <summary>
        ''' Initializes a new instance of the IpmdarSettingsViewModel class
        ''' </summary>
        ''' <param name="viewWindow">The view window instance that owns this view model</param>
        Public Sub New(viewWindow As IpmdarSettingsView)
            ' Store view reference and initialize project app
            _viewWindow = viewWindow
            ' Resolved before InitializeData because loading the fields queries Project; a host
            ' that is not MSProject.Application makes this CType throw, and construction fails.
            _projectApp = CType(AddinModule.CurrentInstance.HostApplication, MSProject.Application)

            ' Initialize collections
            _availableFields = New ObservableCollection(Of FieldItem)()
            _securityMarkingOptions = New ObservableCollection(Of String)()
            _contractorIdTypes = New ObservableCollection(Of String)()

            ' Initialize commands
            _exitCommand = New RelayCommand(AddressOf ExitSettings)
            ' SaveSettingsCommand saves and then closes; ExitCommand only closes, and relies on
            ' the Closing handler to offer the save.
            _saveSettingsCommand = New RelayCommand(AddressOf SaveAndExit)

            ' Load initial data
            InitializeData()

            ' Create _availableFieldsNoNA
            _availableFieldsNoNA = New ObservableCollection(Of FieldItem)(
                _availableFields.Where(Function(f) f.FieldId <> 0))

            ' Subscribe to window closing event
            AddHandler viewWindow.Closing, _viewClosingHandler
        End Sub

        ''' <summary>
        ''' Every PropertyChanged raised by the current profile arrives here, including the
        ''' UseLookup resets made by the lookup getters, so those resets also mark the profile
        ''' dirty.
        ''' </summary>
        Private Sub OnSettingsPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            ' Any change to the profile is an unsaved edit until SaveCurrentProfile clears the flag.
            IsDirty = True
            ' A change to a FieldId re-raises only the matching Is…LookupEnabled property, so the
            ' view reads that getter again and it can clear a UseLookup flag the new field cannot
            ' support. Other property names only set the dirty flag.
            Select Case e.PropertyName
                Case NameOf(IpmdarSettings.TaskSubtypeFieldId)
                    OnPropertyChanged(NameOf(IsTaskSubtypeLookupEnabled))
                Case NameOf(IpmdarSettings.PlanningLevelFieldId)
                    OnPropertyChanged(NameOf(IsPlanningLevelLookupEnabled))
                Case NameOf(IpmdarSettings.WbsElementFieldId)
                    OnPropertyChanged(NameOf(IsWbsElementLookupEnabled))
                Case NameOf(IpmdarSettings.EarnedValueTechniqueFieldId)
                    OnPropertyChanged(NameOf(IsEarnedValueTechniqueLookupEnabled))
                Case NameOf(IpmdarSettings.ObsAssignmentFieldId)
                    OnPropertyChanged(NameOf(IsObsAssignmentLookupEnabled))
                Case NameOf(IpmdarSettings.SowReferenceFieldId)
                    OnPropertyChanged(NameOf(IsSowReferenceLookupEnabled))
                Case NameOf(IpmdarSettings.ControlAccountFieldId)
                    OnPropertyChanged(NameOf(IsControlAccountLookupEnabled))
                Case NameOf(IpmdarSettings.ImpElementFieldId)
                    OnPropertyChanged(NameOf(IsImpElementLookupEnabled))
                Case NameOf(IpmdarSettings.WorkPackageIdFieldId)
                    OnPropertyChanged(NameOf(IsWorkPackageIdLookupEnabled))
                Case NameOf(IpmdarSettings.SubcontractorFieldId)
                    OnPropertyChanged(NameOf(IsSubcontractorLookupEnabled))
                Case NameOf(IpmdarSettings.IpmdarCommentsFieldId)
                    OnPropertyChanged(NameOf(IsIpmdarCommentsLookupEnabled))
                Case NameOf(IpmdarSettings.TaskField1_FieldId)
                    OnPropertyChanged(NameOf(IsTaskField1LookupEnabled))
                Case NameOf(IpmdarSettings.TaskField2_FieldId)
                    OnPropertyChanged(NameOf(IsTaskField2LookupEnabled))
                Case NameOf(IpmdarSettings.TaskField3_FieldId)
                    OnPropertyChanged(NameOf(IsTaskField3LookupEnabled))
                Case NameOf(IpmdarSettings.TaskField4_FieldId)
                    OnPropertyChanged(NameOf(IsTaskField4LookupEnabled))
                Case NameOf(IpmdarSettings.TaskField5_FieldId)
                    OnPropertyChanged(NameOf(IsTaskField5LookupEnabled))
                Case NameOf(IpmdarSettings.TaskField6_FieldId)
                    OnPropertyChanged(NameOf(IsTaskField6LookupEnabled))
                Case NameOf(IpmdarSettings.TaskField7_FieldId)
                    OnPropertyChanged(NameOf(IsTaskField7LookupEnabled))
                Case NameOf(IpmdarSettings.TaskField8_FieldId)
                    OnPropertyChanged(NameOf(IsTaskField8LookupEnabled))
                Case NameOf(IpmdarSettings.TaskField9_FieldId)
                    OnPropertyChanged(NameOf(IsTaskField9LookupEnabled))
                Case NameOf(IpmdarSettings.TaskField10_FieldId)
                    OnPropertyChanged(NameOf(IsTaskField10LookupEnabled))
            End Select
        End Sub

        ''' <summary>
        ''' Runs on every close, whether started by either command or by the window's own close
        ''' button. The CancelEventArgs is never used, so the close is never cancelled; the prompt
        ''' can only save or discard.
        ''' </summary>
        Public Sub OnViewWindowClosing()
            CheckForUnsavedChanges()
            ' Detaches itself after the prompt so the view does not keep a reference back to this
            ' view model.
            RemoveHandler _viewWindow.Closing, _viewClosingHandler
        End Sub

        ''' <summary>
        ''' Initializes all required data for the view model
        ''' </summary>
        Private Sub InitializeData()
            ' Any exception from the steps below leaves the rest unrun; Settings may then stay
            ' Nothing and IsDirty keeps its earlier value.
            Try
                ' Initialize dropdowns
                PopulateDropdownOptions()

                ' Load available fields from schedule
                LoadAvailableFields()

                ' Create default profile
                Settings = New IpmdarSettings(DEFAULT_NAME)
                ' Creating the profile through the Settings setter does not mark anything dirty by
                ' itself, but this reset makes the fresh default profile start clean whatever was
                ' raised while it was wired up.
                IsDirty = False
            Catch ex As Exception
                Message.ShowMessage(New ShowMessageBoxArgs($"Error initializing settings: {ex.Message}", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error), _viewWindow)
            End Try
        End Sub

        ''' <summary>
        ''' Populates the dropdown options for security marking and contractor ID types
        ''' </summary>
        Private Sub PopulateDropdownOptions()
            ' Add security marking options
            SecurityMarkingOptions.Clear()
            ' Cleared first, so calling this again rebuilds the lists without duplicate entries.
            SecurityMarkingOptions.Add("UNCLASSIFIED")
            SecurityMarkingOptions.Add("CLASSIFIED")

            ' Add contractor ID type options
            ContractorIdTypes.Clear()
            ' ContractorIDCode members are added directly to a string collection, so the view
            ' offers exactly these three values in this order.
            ContractorIdTypes.Add(ContractorIDCode.CAGE)
            ContractorIdTypes.Add(ContractorIDCode.DUNS)
            ContractorIdTypes.Add(ContractorIDCode.DUNS_PLUS_4)
        End Sub

#End Region


#Region "Field Management"
        ''' <summary>
        ''' Loads available fields from the project that can be used for mapping
        ''' </summary>
        Private Sub LoadAvailableFields()
            Try
                ' Cleared first so a reload cannot duplicate entries. If an exception comes
                ' partway through the scan, the list keeps what was added before the failure and
                ' only a warning is shown.
                AvailableFields.Clear()
                ' Add N/A option first
                AvailableFields.Add(NA_FIELD)
                ' Add the Notes field
                Dim notesFieldId As Long = _projectApp.FieldNameToFieldConstant("Notes", MSProject.PjFieldType.pjTask)
                ' Notes is looked up by name and added without a display-text check, so it stays
                ' the second entry even when it has a custom name.
                AvailableFields.Add(New FieldItem("Notes", notesFieldId))
                ' Handle numbered fields (Text1, Text2, Number1, etc)
                Dim numberedFields As String() = {"Text", "Number", "Date", "Outline Code", "Flag"}
                ' Each prefix is probed from 1 upward until ProjectFieldExists returns False. For
                ' example, if Text1 to Text30 exist and Text31 does not, the Text entries stop at
                ' Text30 and the scan moves on to Number1. A missing middle number ends that
                ' prefix early.
                For Each fieldPrefix As String In numberedFields
                    Dim index As Integer = 1
                    ' Prefixes are joined with no space, so the probed names are "Text1", "Outline
                    ' Code1", "Flag1" and so on.
                    While IpmdarConstants.ProjectFieldExists(_projectApp, fieldPrefix & index)
                        Dim fieldName As String = fieldPrefix & index
                        Dim fieldID As Long = _projectApp.FieldNameToFieldConstant(fieldName, MSProject.PjFieldType.pjTask)
                        Dim displayText As String = GetFieldDisplayText(fieldName, fieldID)
                        ' GetFieldDisplayText returns "ERROR" when Project cannot supply the
                        ' custom name; that field is skipped but the index still advances, so the
                        ' scan goes on.
                        If displayText <> "ERROR" Then
                            AvailableFields.Add(New FieldItem(displayText, fieldID))
                        End If
                        ' The index moves forward on every pass, skipped fields included; without
                        ' this the While loop would never end.
                        index += 1
                    End While
                Next

            Catch ex As Exception
                ' Only a warning, because the window can still open with whatever fields were
                ' loaded.
                Message.ShowMessage(New ShowMessageBoxArgs($"Error loading available fields: {ex.Message}", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Warning), _viewWindow)
            End Try
        End Sub

        ''' <summary>
        ''' Gets the display text for a field, including custom field names if available
        ''' </summary>
        ''' <param name="fieldName">The base field name</param>
        ''' <param name="fieldId">The field's ID constant</param>
        ''' <returns>Formatted display text for the field</returns>
        Private Function GetFieldDisplayText(fieldName As String, fieldId As Long) As String
            ' For example, Text1 with the custom name "Cost Center" shows as "Text1 (Cost
            ' Center)", and Text1 with no custom name shows as "Text1".
            Try
                ' Try to get custom field name
                Dim customName As String = _projectApp.CustomFieldGetName(fieldId)
                ' A Nothing or empty custom name means the field keeps its built-in name alone.
                If Not String.IsNullOrEmpty(customName) Then
                    Return $"{fieldName} ({customName})"
                End If
                Return fieldName
            Catch
                ' Sentinel checked by LoadAvailableFields to leave the field out of the list; any
                ' exception from Project ends up here.
                Return "ERROR"
            End Try
        End Function

#End Region

#Region "Command Implementations"
        ''' <summary>
        ''' Saves current profile and closes the window
        ''' </summary>
        Private Sub SaveAndExit(parameter As Object)
            ' SaveCurrentProfile clears IsDirty before Close runs, so the Closing handler finds
            ' nothing unsaved and asks no question.
            Try
                SaveCurrentProfile()
                ' Close is reached only when the save returns normally.
                _viewWindow.Close()
            Catch ex As Exception
                ' A failed save skips Close, so the window stays open with the profile still dirty
                ' and can be saved again.
                Message.ShowMessage(New ShowMessageBoxArgs($"Error saving settings: {ex.Message}", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error), _viewWindow)
            End Try
        End Sub

        ''' <summary>
        ''' Closes the settings window
        ''' </summary>
        Private Sub ExitSettings(parameter As Object)
            ' No save here; if IsDirty is set, the Closing handler asks the user whether to save.
            _viewWindow.Close()
        End Sub

        ''' <summary>
        ''' Saves the current profile to the project file
        ''' </summary>
        Public Sub SaveCurrentProfile()
            ' With no profile loaded (for example after a failed initialisation) this does nothing
            ' and leaves IsDirty alone.
            If Settings IsNot Nothing Then
                Settings.SaveSettingsToSchedule()
                ' Cleared only after SaveSettingsToSchedule returns, so an exception from the save
                ' leaves the profile marked dirty.
                IsDirty = False
            End If
        End Sub

        ''' <summary>
        ''' Checks if there are unsaved changes and prompts to save
        ''' </summary>
        Private Sub CheckForUnsavedChanges()
            ' A clean profile closes with no prompt.
            If IsDirty Then
                Dim args As New ShowMessageBoxArgs(
                    "You have unsaved changes in the current profile. Would you like to save now?",
                    TITLE,
                    MessageBoxButtons.YesNo,
                    MessageBoxIcon.Question)

                ' The answer is read back from args after the call, so ShowMessage must store the
                ' chosen button in args.Result before it returns.
                Message.ShowMessage(args, _viewWindow)
                ' Only Yes saves; No closes the window and the unsaved edits are dropped. An
                ' exception from the save is not caught in this method.
                If args.Result = DialogResult.Yes Then
                    SaveCurrentProfile()
                End If
            End If
        End Sub

#End Region

#Region "Task Field Lookup Enabled"
        ''' <summary>
        ''' Shared test behind every Is…LookupEnabled getter. A field can offer a lookup only if it
        ''' is mapped (id not 0), it is not an Outline Code or Date field, and Project returns a
        ''' first value-list item for it. Any exception while checking counts as not enabled.
        ''' </summary>
        Private Function IsFieldLookupEnabled(ByVal fieldId As Long) As Boolean
            ' 0 is the unmapped (N/A) id, so no call is made to Project.
            If fieldId = 0 Then
                Return False
            End If

            Dim isEnabled As Boolean
            Try
                Dim fieldName As String = _projectApp.FieldConstantToFieldName(fieldId)

                ' Checked by name prefix, so every Outline Code and Date field is refused here,
                ' whatever value list it has. Text, Number, Flag and Notes fields go on to the
                ' value-list test.
                If fieldName.StartsWith("Outline Code") OrElse fieldName.StartsWith("Date") Then
                    isEnabled = False
                Else
                    ' For example, Text5 whose first value-list item can be read gives True; Text5
                    ' where that read throws gives False.
                    isEnabled = IsLookupField(fieldId)
                End If
            Catch
                isEnabled = False
            End Try

            Return isEnabled
        End Function

        ''' <summary>
        ''' Probes value-list item 1 of the custom field; the value read is discarded. A successful
        ''' read counts as having a lookup list, and any exception counts as not having one.
        ''' </summary>
        Private Function IsLookupField(ByVal projFieldID As Long) As Boolean
            Try
                ' Item index 1 is the first entry, so a list with at least one readable value is
                ' enough to return True.
                Dim checkLookup As String = _projectApp.CustomFieldValueListGetItem(projFieldID, MSProject.PjValueListItem.pjValueListValue, 1).ToString()
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' This getter has a side effect. When the mapped field cannot offer a lookup, it forces
        ''' TaskSubtype_UseLookup to False, so the profile never asks for a lookup on a field
        ''' without a value list; a flag that is already False is left alone, so merely reading the
        ''' getter marks nothing dirty. Changing a UseLookup flag raises no FieldId case in
        ''' OnSettingsPropertyChanged, so the getter does not re-enter itself.
        ''' </summary>
        Public ReadOnly Property IsTaskSubtypeLookupEnabled As Boolean
            Get
                Dim isEnabled As Boolean = IsFieldLookupEnabled(Settings?.TaskSubtypeFieldId)

                If Not isEnabled AndAlso Settings IsNot Nothing AndAlso Settings.TaskSubtype_UseLookup Then
                    Settings.TaskSubtype_UseLookup = False
                End If
                Return isEnabled
            End Get
        End Property

        ''' <summary>
        ''' Same guard as the task subtype getter, for PlanningLevelFieldId and
        ''' PlanningLevel_UseLookup. It is re-read when OnSettingsPropertyChanged sees
        ''' PlanningLevelFieldId change, and when Settings is replaced.
        ''' </summary>
        Public ReadOnly Property IsPlanningLevelLookupEnabled As Boolean
            Get
                Dim isEnabled As Boolean = IsFieldLookupEnabled(Settings?.PlanningLevelFieldId)

                If Not isEnabled AndAlso Settings IsNot Nothing AndAlso Settings.PlanningLevel_UseLookup Then
                    Settings.PlanningLevel_UseLookup = False
                End If

                Return isEnabled
            End Get
        End Property

        ''' <summary>
        ''' Each of the getters from here on follows the same check-then-reset pattern, paired with
        ''' its own FieldId and UseLookup members; a new mapped field needs a getter, a case in
        ''' OnSettingsPropertyChanged and a notification in the Settings setter.
        ''' </summary>
        Public ReadOnly Property IsWbsElementLookupEnabled As Boolean
            Get
                Dim isEnabled As Boolean = IsFieldLookupEnabled(Settings?.WbsElementFieldId)

                If Not isEnabled AndAlso Settings IsNot Nothing AndAlso Settings.WbsElement_UseLookup Then
                    Settings.WbsElement_UseLookup = False
                End If

                Return isEnabled
            End Get
        End Property

        Public ReadOnly Property IsEarnedValueTechniqueLookupEnabled As Boolean
            Get
                Dim isEnabled As Boolean = IsFieldLookupEnabled(Settings?.EarnedValueTechniqueFieldId)

                If Not isEnabled AndAlso Settings IsNot Nothing AndAlso Settings.EarnedValueTechnique_UseLookup Then
                    Settings.EarnedValueTechnique_UseLookup = False
                End If

                Return isEnabled
            End Get
        End Property

        Public ReadOnly Property IsObsAssignmentLookupEnabled As Boolean
            Get
                Dim isEnabled As Boolean = IsFieldLookupEnabled(Settings?.ObsAssignmentFieldId)

                If Not isEnabled AndAlso Settings IsNot Nothing AndAlso Settings.ObsAssignment_UseLookup Then
                    Settings.ObsAssignment_UseLookup = False
                End If

                Return isEnabled
            End Get
        End Property

        Public ReadOnly Property IsSowReferenceLookupEnabled As Boolean
            Get
                Dim isEnabled As Boolean = IsFieldLookupEnabled(Settings?.SowReferenceFieldId)

                If Not isEnabled AndAlso Settings IsNot Nothing AndAlso Settings.SowReference_UseLookup Then
                    Settings.SowReference_UseLookup = False
                End If

                Return isEnabled
            End Get
        End Property

        Public ReadOnly Property IsControlAccountLookupEnabled As Boolean
            Get
                Dim isEnabled As Boolean = IsFieldLookupEnabled(Settings?.ControlAccountFieldId)

                If Not isEnabled AndAlso Settings IsNot Nothing AndAlso Settings.ControlAccount_UseLookup Then
                    Settings.ControlAccount_UseLookup = False
                End If

                Return isEnabled
            End Get
        End Property

        Public ReadOnly Property IsImpElementLookupEnabled As Boolean
            Get
                Dim isEnabled As Boolean = IsFieldLookupEnabled(Settings?.ImpElementFieldId)

                If Not isEnabled AndAlso Settings IsNot Nothing AndAlso Settings.ImpElement_UseLookup Then
                    Settings.ImpElement_UseLookup = False
                End If

                Return isEnabled
            End Get
        End Property

        Public ReadOnly Property IsWorkPackageIdLookupEnabled As Boolean
            Get
                Dim isEnabled As Boolean = IsFieldLookupEnabled(Settings?.WorkPackageIdFieldId)

                If Not isEnabled AndAlso Settings IsNot Nothing AndAlso Settings.WorkPackageId_UseLookup Then
                    Settings.WorkPackageId_UseLookup = False
                End If

                Return isEnabled
            End Get
        End Property

        Public ReadOnly Property IsSubcontractorLookupEnabled As Boolean
            Get
                Dim isEnabled As Boolean = IsFieldLookupEnabled(Settings?.SubcontractorFieldId)

                If Not isEnabled AndAlso Settings IsNot Nothing AndAlso Settings.Subcontractor_UseLookup Then
                    Settings.Subcontractor_UseLookup = False
                End If

                Return isEnabled
            End Get
        End Property

        Public ReadOnly Property IsIpmdarCommentsLookupEnabled As Boolean
            Get
                Dim isEnabled As Boolean = IsFieldLookupEnabled(Settings?.IpmdarCommentsFieldId)

                If Not isEnabled AndAlso Settings IsNot Nothing AndAlso Settings.IpmdarComments_UseLookup Then
                    Settings.IpmdarComments_UseLookup = False
                End If

                Return isEnabled
            End Get
        End Property

        ''' <summary>
        ''' The ten generic task-field slots use the same pattern; their members carry an underscore
        ''' before FieldId and UseLookup, which the NameOf cases in OnSettingsPropertyChanged must
        ''' match exactly.
        ''' </summary>
        Public ReadOnly Property IsTaskField1LookupEnabled As Boolean
            Get
                Dim isEnabled As Boolean = IsFieldLookupEnabled(Settings?.TaskField1_FieldId)

                If Not isEnabled AndAlso Settings IsNot Nothing AndAlso Settings.TaskField1_UseLookup Then
                    Settings.TaskField1_UseLookup = False
                End If

                Return isEnabled
            End Get
        End Property

        Public ReadOnly Property IsTaskField2LookupEnabled As Boolean
            Get
                Dim isEnabled As Boolean = IsFieldLookupEnabled(Settings?.TaskField2_FieldId)

                If Not isEnabled AndAlso Settings IsNot Nothing AndAlso Settings.TaskField2_UseLookup Then
                    Settings.TaskField2_UseLookup = False
                End If

                Return isEnabled
            End Get
        End Property

        Public ReadOnly Property IsTaskField3LookupEnabled As Boolean
            Get
                Dim isEnabled As Boolean = IsFieldLookupEnabled(Settings?.TaskField3_FieldId)

                If Not isEnabled AndAlso Settings IsNot Nothing AndAlso Settings.TaskField3_UseLookup Then
                    Settings.TaskField3_UseLookup = False
                End If

                Return isEnabled
            End Get
        End Property

        Public ReadOnly Property IsTaskField4LookupEnabled As Boolean
            Get
                Dim isEnabled As Boolean = IsFieldLookupEnabled(Settings?.TaskField4_FieldId)

                If Not isEnabled AndAlso Settings IsNot Nothing AndAlso Settings.TaskField4_UseLookup Then
                    Settings.TaskField4_UseLookup = False
                End If

                Return isEnabled
            End Get
        End Property

        Public ReadOnly Property IsTaskField5LookupEnabled As Boolean
            Get
                Dim isEnabled As Boolean = IsFieldLookupEnabled(Settings?.TaskField5_FieldId)

                If Not isEnabled AndAlso Settings IsNot Nothing AndAlso Settings.TaskField5_UseLookup Then
                    Settings.TaskField5_UseLookup = False
                End If

                Return isEnabled
            End Get
        End Property

        Public ReadOnly Property IsTaskField6LookupEnabled As Boolean
            Get
                Dim isEnabled As Boolean = IsFieldLookupEnabled(Settings?.TaskField6_FieldId)

                If Not isEnabled AndAlso Settings IsNot Nothing AndAlso Settings.TaskField6_UseLookup Then
                    Settings.TaskField6_UseLookup = False
                End If

                Return isEnabled
            End Get
        End Property

        Public ReadOnly Property IsTaskField7LookupEnabled As Boolean
            Get
                Dim isEnabled As Boolean = IsFieldLookupEnabled(Settings?.TaskField7_FieldId)

                If Not isEnabled AndAlso Settings IsNot Nothing AndAlso Settings.TaskField7_UseLookup Then
                    Settings.TaskField7_UseLookup = False
                End If

                Return isEnabled
            End Get
        End Property

        Public ReadOnly Property IsTaskField8LookupEnabled As Boolean
            Get
                Dim isEnabled As Boolean = IsFieldLookupEnabled(Settings?.TaskField8_FieldId)

                If Not isEnabled AndAlso Settings IsNot Nothing AndAlso Settings.TaskField8_UseLookup Then
                    Settings.TaskField8_UseLookup = False
                End If

                Return isEnabled
            End Get
        End Property

        Public ReadOnly Property IsTaskField9LookupEnabled As Boolean
            Get
                Dim isEnabled As Boolean = IsFieldLookupEnabled(Settings?.TaskField9_FieldId)

                If Not isEnabled AndAlso Settings IsNot Nothing AndAlso Settings.TaskField9_UseLookup Then
                    Settings.TaskField9_UseLookup = False
                End If

                Return isEnabled
            End Get
        End Property

        ''' <summary>
        ''' Last of the twenty-one lookup getters; the Settings setter raises a notification for
        ''' each of them.
        ''' </summary>
        Public ReadOnly Property IsTaskField10LookupEnabled As Boolean
            Get
                Dim isEnabled As Boolean = IsFieldLookupEnabled(Settings?.TaskField10_FieldId)

                If Not isEnabled AndAlso Settings IsNot Nothing AndAlso Settings.TaskField10_UseLookup Then
                    Settings.TaskField10_UseLookup = False
                End If

                Return isEnabled
            End Get
        End Property

#End Region

#Region "Public Properties"
        ''' <summary>
        ''' Bound by the view as the full choice list, N/A included, for mappings that may be left
        ''' empty.
        ''' </summary>
        Public ReadOnly Property AvailableFields As ObservableCollection(Of FieldItem)
            Get
                Return _availableFields
            End Get
        End Property

        ''' <summary>
        ''' Gets the collection of available fields excluding the N/A option
        ''' </summary>
        Public ReadOnly Property AvailableFieldsNoNA As ObservableCollection(Of FieldItem)
            Get
                ' Used for mappings that must name a real field, since its copy was taken with the
                ' FieldId 0 entry filtered out.
                Return _availableFieldsNoNA
            End Get
        End Property

        Public ReadOnly Property SecurityMarkingOptions As ObservableCollection(Of String)
            Get
                Return _securityMarkingOptions
            End Get
        End Property

        Public ReadOnly Property ContractorIdTypes As ObservableCollection(Of String)
            Get
                Return _contractorIdTypes
            End Get
        End Property

        ''' <summary>
        ''' Replacing the profile moves the PropertyChanged subscription to the new object, so edits
        ''' from the old profile stop reaching this view model.
        ''' </summary>
        Public Property Settings As IpmdarSettings
            Get
                Return _settings
            End Get
            Set(value As IpmdarSettings)
                ' Unsubscribe from old object if exists
                If _settings IsNot Nothing Then
                    ' Removed before the swap; otherwise edits to the old object would still set
                    ' IsDirty and re-raise lookup properties for the new profile.
                    RemoveHandler _settings.PropertyChanged, AddressOf OnSettingsPropertyChanged
                End If

                _settings = value

                ' Subscribe to new object
                If _settings IsNot Nothing Then
                    AddHandler _settings.PropertyChanged, AddressOf OnSettingsPropertyChanged
                End If

                ' The setter does not change IsDirty itself; callers such as InitializeData decide
                ' whether the new profile starts clean.
                OnPropertyChanged(NameOf(Settings))
                ' All twenty-one lookup properties are raised so the bound view reads each getter
                ' again for the new profile; those reads can clear UseLookup flags that the new
                ' mappings cannot support.
                OnPropertyChanged(NameOf(IsTaskSubtypeLookupEnabled))
                OnPropertyChanged(NameOf(IsPlanningLevelLookupEnabled))
                OnPropertyChanged(NameOf(IsWbsElementLookupEnabled))
                OnPropertyChanged(NameOf(IsEarnedValueTechniqueLookupEnabled))
                OnPropertyChanged(NameOf(IsObsAssignmentLookupEnabled))
                OnPropertyChanged(NameOf(IsSowReferenceLookupEnabled))
                OnPropertyChanged(NameOf(IsControlAccountLookupEnabled))
                OnPropertyChanged(NameOf(IsImpElementLookupEnabled))
                OnPropertyChanged(NameOf(IsWorkPackageIdLookupEnabled))
                OnPropertyChanged(NameOf(IsSubcontractorLookupEnabled))
                OnPropertyChanged(NameOf(IsIpmdarCommentsLookupEnabled))
                OnPropertyChanged(NameOf(IsTaskField1LookupEnabled))
                OnPropertyChanged(NameOf(IsTaskField2LookupEnabled))
                OnPropertyChanged(NameOf(IsTaskField3LookupEnabled))
                OnPropertyChanged(NameOf(IsTaskField4LookupEnabled))
                OnPropertyChanged(NameOf(IsTaskField5LookupEnabled))
                OnPropertyChanged(NameOf(IsTaskField6LookupEnabled))
                OnPropertyChanged(NameOf(IsTaskField7LookupEnabled))
                OnPropertyChanged(NameOf(IsTaskField8LookupEnabled))
                OnPropertyChanged(NameOf(IsTaskField9LookupEnabled))
                OnPropertyChanged(NameOf(IsTaskField10LookupEnabled))
            End Set
        End Property

        ''' <summary>
        ''' Set by any profile change and cleared only by a completed save or by InitializeData; the
        ''' Closing handler reads it to decide whether to prompt.
        ''' </summary>
        Public Property IsDirty As Boolean
            Get
                Return _isDirty
            End Get
            Set(value As Boolean)
                ' Notification is raised on every assignment, even when the value does not change.
                _isDirty = value
                OnPropertyChanged(NameOf(IsDirty))
            End Set
        End Property

#Region "Command Properties"
        Public ReadOnly Property SaveCommand As RelayCommand
        ''' <summary>
        ''' Closes the settings view
        ''' </summary>
        Public ReadOnly Property ExitCommand As RelayCommand
        ''' <summary>
        ''' Save settings to schedule and close settings view
        ''' </summary>
        Public ReadOnly Property SaveSettingsCommand As RelayCommand
#End Region
#End Region

    End Class
End Namespace
