' View model for the import-status window. The constructor fills four lists of task fields from
' the host Project application, offers their combined list as the choice source for five
' custom-field slots, migrates an older registry-backed profile if one is detected, and then
' restores the five selections and the UseCustomFields flag from custom document properties named
' with the "IPMU-IS-" prefix. The import command saves the current selections back to the schedule
' and plays a slide-in storyboard. It then passes the chosen fields, or five empty slots, to
' ImportStatusModel and plays a slide-out storyboard when the import finishes. UpdateProgress
' drives the progress bar and status text, running on the view's dispatcher when one exists.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.MSProject
Imports Microsoft.Win32
Imports QuasaVia.Core
Imports QuasaVia.MVVM.Model
Imports QuasaVia.MVVM.View
Imports System.Text.RegularExpressions
Imports System.Windows.Threading
Imports System.Windows.Media.Animation
Imports AddinExpress.MSO

Namespace MVVM.ViewModel

    Public Class ImportStatusViewModel
        Inherits ObservableObject

#Region "Backing Fields"

#Region "Public Properties"

        Private _isRunning As Boolean = False
        Private _statusText As String
        Private _progressValue As Integer
        Private _progressMaximum As Integer
        ''' <summary>
        ''' The command ignores its parameter and always starts RunImportStatus; it is created when
        ''' the field is initialized, so it exists before the constructor body runs.
        ''' </summary>
        Private _importCommand As RelayCommand = New RelayCommand(Sub(param) RunImportStatus())

        Private _setPhysPcToCamPc As Boolean = False
        Private _overrideIssues As Boolean = False
        Private _useCustomFields As Boolean = False

        ''' <summary>
        ''' Five slot selections; Nothing means no field is chosen, and SaveCustomFieldsToSchedule
        ''' stores Nothing as an empty string.
        ''' </summary>
        Private _customField1 As ProjFieldData
        Private _customField2 As ProjFieldData
        Private _customField3 As ProjFieldData
        Private _customField4 As ProjFieldData
        Private _customField5 As ProjFieldData

        ''' <summary>
        ''' Created in GetComboBoxListsFromProject and read afterwards by SetComboBoxItemsSource and
        ''' ReadCustomFieldsFromSchedule, both of which concatenate them in text, date, number, flag
        ''' order.
        ''' </summary>
        Private _textList As List(Of ProjFieldData)
        Private _dateList As List(Of ProjFieldData)
        Private _numberList As List(Of ProjFieldData)
        Private _flagList As List(Of ProjFieldData)

#End Region

#Region "Private pseudo-Properties"

        ''' <summary>
        ''' Prefix for every document property this class writes; CheckForLegacyProfile tests only
        ''' for "IPMU-IS" without the trailing dash, so any property containing that text counts as
        ''' already converted.
        ''' </summary>
        Private Const PROPERTY_PREFIX As String = "IPMU-IS-"
        Private Property ViewWindow As ImportStatusView
        Private Property ProjectApp As MSProject.Application
        ''' <summary>
        ''' Keyed 0 to 4, one key per slot; all five keys point to the same list instance.
        ''' </summary>
        Private _CustomFieldsSource As Dictionary(Of Integer, List(Of ProjFieldData))

#End Region

#End Region

#Region "Public Properties"

        Public Property CustomFieldsSource As Dictionary(Of Integer, List(Of ProjFieldData))
            Get
                Return _CustomFieldsSource
            End Get
            Set(value As Dictionary(Of Integer, List(Of ProjFieldData)))
                _CustomFieldsSource = value
            End Set
        End Property


        Public Property CustomField1 As ProjFieldData
            Get
                Return _customField1
            End Get
            Set(value As ProjFieldData)
                ' IsNot compares references, so assigning a different object with the same FieldID
                ' still raises PropertyChanged.
                If _customField1 IsNot value Then
                    _customField1 = value
                    OnPropertyChanged(NameOf(CustomField1))
                End If
            End Set
        End Property

        Public Property CustomField2 As ProjFieldData
            Get
                Return _customField2
            End Get
            Set(value As ProjFieldData)
                If _customField2 IsNot value Then
                    _customField2 = value
                    OnPropertyChanged(NameOf(CustomField2))
                End If
            End Set
        End Property

        Public Property CustomField3 As ProjFieldData
            Get
                Return _customField3
            End Get
            Set(value As ProjFieldData)
                If _customField3 IsNot value Then
                    _customField3 = value
                    OnPropertyChanged(NameOf(CustomField3))
                End If
            End Set
        End Property

        Public Property CustomField4 As ProjFieldData
            Get
                Return _customField4
            End Get
            Set(value As ProjFieldData)
                If _customField4 IsNot value Then
                    _customField4 = value
                    OnPropertyChanged(NameOf(CustomField4))
                End If
            End Set
        End Property

        Public Property CustomField5 As ProjFieldData
            Get
                Return _customField5
            End Get
            Set(value As ProjFieldData)
                If _customField5 IsNot value Then
                    _customField5 = value
                    OnPropertyChanged(NameOf(CustomField5))
                End If
            End Set
        End Property

        Public Property StatusText As String
            Get
                Return _statusText
            End Get
            Set(value As String)
                ' VB string comparison treats Nothing and "" as equal, so switching between them
                ' raises no notification.
                If _statusText <> value Then
                    _statusText = value
                    OnPropertyChanged(NameOf(StatusText))
                End If
            End Set
        End Property

        Public Property ProgressValue As Integer
            Get
                Return _progressValue
            End Get
            Set(value As Integer)
                If _progressValue <> value Then
                    _progressValue = value
                    OnPropertyChanged(NameOf(ProgressValue))
                End If
            End Set
        End Property

        Public Property ProgressMaximum As Integer
            Get
                Return _progressMaximum
            End Get
            Set(value As Integer)
                If _progressMaximum <> value Then
                    _progressMaximum = value
                    OnPropertyChanged(NameOf(ProgressMaximum))
                End If
            End Set
        End Property

        Public Property ImportCommand As RelayCommand
            Get
                Return _importCommand
            End Get
            Set(value As RelayCommand)
                If _importCommand IsNot value Then
                    _importCommand = value
                    OnPropertyChanged(NameOf(ImportCommand))
                End If
            End Set
        End Property


        Public Property SetPhysPcToCamPc As Boolean
            Get
                Return _setPhysPcToCamPc
            End Get
            Set(value As Boolean)
                If _setPhysPcToCamPc <> value Then
                    _setPhysPcToCamPc = value
                    OnPropertyChanged(NameOf(SetPhysPcToCamPc))
                End If
            End Set
        End Property

        Public Property OverrideIssues As Boolean
            Get
                Return _overrideIssues
            End Get
            Set(value As Boolean)
                If _overrideIssues <> value Then
                    _overrideIssues = value
                    OnPropertyChanged(NameOf(OverrideIssues))
                End If
            End Set
        End Property

        Public Property UseCustomFields As Boolean
            Get
                Return _useCustomFields
            End Get
            Set(value As Boolean)
                If _useCustomFields <> value Then
                    _useCustomFields = value
                    OnPropertyChanged(NameOf(UseCustomFields))
                End If
            End Set
        End Property

        Public Property IsRunning As Boolean
            Get
                Return _isRunning
            End Get
            Set(value As Boolean)
                If _isRunning <> value Then
                    _isRunning = value
                    OnPropertyChanged("IsRunning")
                End If
            End Set
        End Property

#End Region


        ''' <summary>
        ''' The order matters: the field lists must exist before the items source is built and
        ''' before saved IDs are resolved, because both steps concatenate the lists. The legacy
        ''' conversion runs before the read, so converted values are first written to the schedule
        ''' and then read back and matched against the current lists.
        ''' </summary>
        Sub New(viewWindow As ImportStatusView)
            Me.ViewWindow = viewWindow
            ' The Project application is taken from the running add-in instance rather than being
            ' passed in.
            ProjectApp = AddinModule.CurrentInstance.HostApplication

            GetComboBoxListsFromProject()
            SetComboBoxItemsSource()

            CheckForLegacyProfile()

            'Now read the schedule properties and update our ViewModel properties
            ReadCustomFieldsFromSchedule()
        End Sub

#Region "Public Methods"

        ''' <summary>
        ''' With no active project nothing happens. A profile counts as legacy only when
        ''' "BRIDEVIK_Profile" exists and no property name contains "IPMU-IS". Because the
        ''' conversion saves prefixed properties, it runs at most once per schedule.
        ''' </summary>
        Sub CheckForLegacyProfile()
            Dim project As MSProject.Project
            Dim profileName As String
            Dim dProps As Microsoft.Office.Core.DocumentProperties
            Dim profileFound As Boolean
            Dim newPropsFound As Boolean
            Dim prop As Microsoft.Office.Core.DocumentProperty

            project = ProjectApp.ActiveProject
            If project Is Nothing Then Exit Sub

            dProps = project.CustomDocumentProperties

            profileFound = False
            newPropsFound = False
            For Each prop In dProps
                If prop.Name = "BRIDEVIK_Profile" Then profileFound = True
                If prop.Name.Contains("IPMU-IS") Then newPropsFound = True
            Next

            If profileFound AndAlso Not newPropsFound Then
                'The Profile property exists and no new properties have been added yet, 
                '  so this is of a legacy version that needs to be upgraded
                profileName = dProps("BRIDEVIK_Profile").Value
                ' The profile name read from the document selects the registry section that
                ' ConvertOldProfile reads.
                ConvertOldProfile(profileName)
            End If
        End Sub


        ''' <summary>
        ''' Reads six per-user registry settings through GetSetting, where a missing value yields
        ''' "". Indexes 0 to 4 fill the five slots and index 5 sets the UseCustomFields flag. Slots
        ''' with blank values, or whose field name Project cannot resolve, keep their current value,
        ''' which is Nothing at construction.
        ''' </summary>
        Private Sub ConvertOldProfile(profileName As String)
            Dim propertyList() As String
            Dim fldStr As String
            Dim fldName As String
            Dim fldConst As Long
            propertyList = {"cbCustField1", "cbCustField2", "cbCustField3", "cbCustField4", "cbCustField5", "chkUseCustomFields"}

            For i = 0 To propertyList.GetUpperBound(0)
                fldStr = GetSetting("SharedFlds_BRIDEVIKUtils",
                                    profileName, propertyList(i), "")
                If Not String.IsNullOrWhiteSpace(fldStr) Then
                    ' Stored values may carry a suffix in parentheses; "Text5 (Owner)" gives the
                    ' field name "Text5", while the full string is kept as the third constructor
                    ' argument.
                    If fldStr.Contains(" (") Then
                        fldName = fldStr.Substring(0, fldStr.IndexOf(" ("))
                    Else
                        fldName = fldStr
                    End If

                    ' Index 5 is the checkbox value, not a field, so no field-constant lookup is
                    ' made for it.
                    If i <> 5 Then
                        Try
                            ' If Project rejects the name, Continue For skips only this slot and
                            ' leaves the remaining settings to be converted.
                            fldConst = ProjectApp.FieldNameToFieldConstant(fldName, MSProject.PjFieldType.pjTask)
                        Catch ex As Exception
                            Continue For
                        End Try
                    End If

                    Select Case i
                        Case 0
                            CustomField1 = New ProjFieldData(fldConst, fldName, fldStr)
                        Case 1
                            CustomField2 = New ProjFieldData(fldConst, fldName, fldStr)
                        Case 2
                            CustomField3 = New ProjFieldData(fldConst, fldName, fldStr)
                        Case 3
                            CustomField4 = New ProjFieldData(fldConst, fldName, fldStr)
                        Case 4
                            CustomField5 = New ProjFieldData(fldConst, fldName, fldStr)
                        Case 5
                            ' Only the exact, case-sensitive text "True" turns the flag on.
                            UseCustomFields = (fldStr = "True")
                    End Select
                End If
            Next

            ' Writes all five slots and the flag. Unresolved slots are saved as empty strings, and
            ' the new prefixed properties stop CheckForLegacyProfile from converting again.
            SaveCustomFieldsToSchedule()

        End Sub


        ''' <summary>
        ''' The lists start empty and reach ProjFieldDataList only through the mapping, so any
        ''' entries in them come from that object.
        ''' </summary>
        Private Sub GetComboBoxListsFromProject()
            _textList = New List(Of ProjFieldData)     'Text fields
            _dateList = New List(Of ProjFieldData)     'Start and Finish fields
            _numberList = New List(Of ProjFieldData)     'Number fields
            _flagList = New List(Of ProjFieldData)     'Flag fields

            ' Anchored patterns match whole constant names with a numeric suffix, such as
            ' "pjTaskNumber3", and nothing longer.
            Dim numberRegex = New Regex("^pjTaskNumber[0-9]+$")
            Dim textRegex = New Regex("^pjTaskText[0-9]+$")
            Dim dateRegex = New Regex("^pjTaskDate[0-9]+$")
            Dim flagRegex = New Regex("^pjTaskFlag[0-9]+$")

            Dim fieldMapping As New Dictionary(Of Regex, List(Of ProjFieldData)) From {
                {numberRegex, _numberList},
                {textRegex, _textList},
                {dateRegex, _dateList},
                {flagRegex, _flagList}
            }

            Dim projFieldDataList As New ProjFieldDataList(ProjectApp, fieldMapping)
            projFieldDataList.GetDisplayNames()
        End Sub


        Private Sub SetComboBoxItemsSource()
            Dim customFieldOptionList As List(Of ProjFieldData)

            CustomFieldsSource = New Dictionary(Of Integer, List(Of ProjFieldData))()

            ' The concatenation order sets the order of the combo-box entries: text fields first,
            ' then date, number and flag fields.
            customFieldOptionList = (_textList.Concat(_dateList).Concat(_numberList).Concat(_flagList)).ToList()

            ' All five slots share one list instance, so a change to it would show in every slot.
            For index As Integer = 0 To 4
                CustomFieldsSource.Add(index, customFieldOptionList)
            Next
        End Sub

        ''' <summary>
        ''' Slots are matched by FieldID. A saved ID that is no longer among the current field lists
        ''' resolves to Nothing, which clears that slot.
        ''' </summary>
        Private Sub ReadCustomFieldsFromSchedule()
            ' Combine all available field lists into one master list for matching
            Dim masterFieldList = _textList.Concat(_dateList).Concat(_numberList).Concat(_flagList).ToList()

            ' Resolve each custom field from the schedule and assign it to the corresponding ViewModel property
            CustomField1 = ResolveFieldFromSchedule("CustomField1", masterFieldList)
            CustomField2 = ResolveFieldFromSchedule("CustomField2", masterFieldList)
            CustomField3 = ResolveFieldFromSchedule("CustomField3", masterFieldList)
            CustomField4 = ResolveFieldFromSchedule("CustomField4", masterFieldList)
            CustomField5 = ResolveFieldFromSchedule("CustomField5", masterFieldList)

            ' Read the "UseCustomFields" flag from schedule; default to False if missing or invalid
            Dim propValue = Common.GetCustomDocumentProperty(PROPERTY_PREFIX & "UseCustomFields")

            ' A missing or blank value means False; any non-blank value other than the exact text
            ' "True" also gives False.
            If String.IsNullOrWhiteSpace(propValue) Then
                UseCustomFields = False
            Else
                UseCustomFields = (propValue.ToString = "True")
            End If
        End Sub

        ''' <summary>
        ''' Returns Nothing when the property is missing, empty or not a whole number. Otherwise it
        ''' returns the first list entry with that FieldID, or Nothing if none matches; a stored
        ''' "12", for example, yields the entry whose FieldID is 12.
        ''' </summary>
        Private Function ResolveFieldFromSchedule(propertyKey As String, masterList As List(Of ProjFieldData)) As ProjFieldData
            Dim fieldId As Long

            ' Retrieve the schedule property value for the specified custom field
            Dim propertyValue = Common.GetCustomDocumentProperty(PROPERTY_PREFIX & propertyKey)

            ' Exit if the property is missing, empty, or cannot be parsed into a valid FieldID
            If propertyValue Is Nothing OrElse String.IsNullOrEmpty(propertyValue.ToString) _
            OrElse Not Long.TryParse(propertyValue.ToString(), fieldId) Then
                Return Nothing
            End If

            ' Attempt to find a ProjFieldData object with the parsed FieldID
            Return masterList.FirstOrDefault(Function(f) f.FieldID = fieldId)
        End Function


        ''' <summary>
        ''' Always writes six string properties, with names running from "IPMU-IS-CustomField1" to
        ''' "IPMU-IS-CustomField5" plus "IPMU-IS-UseCustomFields". Empty slots are overwritten with
        ''' "", so earlier selections cannot linger.
        ''' </summary>
        Private Sub SaveCustomFieldsToSchedule()
            ' Define the list of custom fields stored as a temp array for processing
            Dim customFields = New ProjFieldData() {CustomField1, CustomField2, CustomField3, CustomField4, CustomField5}

            ' Loop through each custom field and persist its FieldID to the schedule
            For i = 0 To customFields.Length - 1
                Dim propertyName = PROPERTY_PREFIX & $"CustomField{i + 1}"
                Dim propertyValue As String

                ' Save the FieldID as a string, or an empty string if no field is assigned
                propertyValue = If(customFields(i) IsNot Nothing, customFields(i).FieldID.ToString(), "")

                ' Every value is saved with the string type, including numeric FieldIDs;
                ' ResolveFieldFromSchedule parses them back with Long.TryParse.
                Common.SetCustomDocumentProperty(propertyName, propertyValue, MsoDocProperties.msoPropertyTypeString)
            Next

            ' Save the "UseCustomFields" flag to the schedule
            Dim useCustomFieldsValue As String = If(UseCustomFields, "True", "False")
            ' Saved as the text "True" or "False", matching the exact comparison
            ' ReadCustomFieldsFromSchedule uses.
            Common.SetCustomDocumentProperty(PROPERTY_PREFIX & "UseCustomFields", useCustomFieldsValue, MsoDocProperties.msoPropertyTypeString)
        End Sub

        Public Sub UpdateProgress(current As Integer, total As Integer, status As String)
            ' ProgressMaximum is set to total, so ProgressValue works out to current itself. For
            ' example, current 3 and total 8 give 3 / 8 = 0.375, times 8 = 3. A total of zero is
            ' handled separately so no division by zero is made. With a dispatcher, Invoke blocks
            ' the caller until the UI thread has applied the update at Background priority.
            If ViewWindow?.Dispatcher Is Nothing Then
                ' Direct update, no dispatcher to marshal to
                Me.ProgressMaximum = total
                If Me.ProgressMaximum = 0 Then
                    Me.ProgressValue = 0
                    Me.StatusText = ""
                Else
                    Me.ProgressValue = CInt((current / total) * Me.ProgressMaximum)
                    Me.StatusText = $"Step {current} of {total}: {status}"
                End If
            Else
                ' Safe dispatch to UI thread
                ViewWindow.Dispatcher.Invoke(DispatcherPriority.Background,
                        New Action(Sub()
                                       Me.ProgressMaximum = total
                                       If Me.ProgressMaximum = 0 Then
                                           Me.ProgressValue = 0
                                           Me.StatusText = ""
                                       Else
                                           Me.ProgressValue = CInt((current / total) * Me.ProgressMaximum)
                                           Me.StatusText = $"Step {current} of {total}: {status}"
                                       End If
                                   End Sub))
            End If
        End Sub


        ''' <summary>
        ''' Async Sub returns to the caller at the first Await, so every exception is caught here
        ''' instead of reaching the caller. IsRunning stays True from the start of the run until the
        ''' Finally block.
        ''' </summary>
        Public Async Sub RunImportStatus()
            Try
                Me.IsRunning = True

                ' Ensure UI thread is initialized before Import is called
                If ViewWindow IsNot Nothing Then
                    ' The slide-in storyboard is started on the UI thread at Render priority, and
                    ' the 75 ms delay gives the animation a chance to begin before the import
                    ' starts.
                    Await ViewWindow.Dispatcher.InvokeAsync(
                Sub()
                    Dim slideInStoryboard As Storyboard = TryCast(ViewWindow.Resources("SlideIn"), Storyboard)
                    If Not slideInStoryboard Is Nothing Then
                        slideInStoryboard.Begin(ViewWindow, True)
                    End If
                End Sub, DispatcherPriority.Render)

                    'Introduce a brief delay to allow the UI to update
                    Await Threading.Tasks.Task.Delay(75)
                End If

                ' Saving before the import means the current selections persist in the schedule
                ' even if the import fails.
                SaveCustomFieldsToSchedule()

                Dim importStatusModel As New ImportStatusModel(Me.ViewWindow, Me, ProjectApp)
                ' The flag is passed on as well as the array, so the model receives the user's
                ' choice even though the array length is the same either way.
                importStatusModel.DisplayCustomFields = UseCustomFields

                If UseCustomFields Then
                    importStatusModel.CustomFields =
                           New ProjFieldData() {CustomField1, CustomField2, CustomField3, CustomField4, CustomField5}
                Else
                    ' A five-element array of Nothing, the same length as the selected-fields
                    ' array, so the model always receives five slots.
                    importStatusModel.CustomFields = New ProjFieldData(4) {}
                End If

                importStatusModel.ImportStatus()
            Catch ex As Exception
                ' Failures are logged through ErrorLogger with the view window, and the method
                ' then falls through to Finally.
                Dim logger As New QuasaVia.Core.ErrorLogger(ViewWindow)
                logger.LogException(ex, False)
            Finally
                ' Revert the UI back to normal
                If ViewWindow IsNot Nothing Then
                    ' Runs after success or failure, synchronously at Render priority, so the
                    ' window always slides back out.
                    ViewWindow.Dispatcher.Invoke(
            Sub()
                Dim slideOutStoryboard As Storyboard = TryCast(ViewWindow.Resources("SlideOut"), Storyboard)
                If Not slideOutStoryboard Is Nothing Then
                    slideOutStoryboard.Begin(ViewWindow, True)
                End If
            End Sub, DispatcherPriority.Render)
                End If
                ' Cleared last, after the slide-out has been requested, whether or not the import
                ' succeeded.
                Me.IsRunning = False
            End Try
        End Sub

#End Region


    End Class

End Namespace
