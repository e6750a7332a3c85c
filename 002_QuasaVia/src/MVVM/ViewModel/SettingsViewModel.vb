' Lets the user choose which Microsoft Project task fields back each schedule setting, then writes
' those choices into a settings profile. The constructor reads the host Project application's task
' fields into text, number and date groups. It copies those groups into one option list per
' setting and then selects the option whose FieldID matches a newly constructed SettingsProfile.
' Each selection setter raises HasChanged, and the view's Closing handler offers to save when it
' is set. Calls must run in this order, because selecting from the profile queries option lists
' that the earlier steps create.
Imports QuasaVia.Core
Imports MSProject = Microsoft.Office.Interop.MSProject
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Namespace MVVM.ViewModel
Public Class SettingsViewModel
    Inherits ObservableObject

#Region "Properties"
    ''' <summary>
    ''' The host application taken from AddinModule in the constructor; it is the source
    ''' ProjFieldDataList reads task fields from.
    ''' </summary>
    Private Property ProjectApp As MSProject.Application
    ''' <summary>
    ''' Set by the selection setters and by UseCustomLocation, cleared after the initial load and
    ''' after a completed save, and read only by PromptForSaveChanges when the view closes.
    ''' </summary>
    Private Property HasChanged As Boolean
    ''' <summary>
    ''' The view whose Closing event triggers the save prompt; it is also passed as owner of the
    ''' message boxes shown by SaveSettings.
    ''' </summary>
    Private Property ViewWindow As View.SettingsView
    Property SaveCommand As RelayCommand

    Private _evtList As List(Of ProjFieldData)
    ''' <summary>
    ''' Each setting follows this pattern: a List property holding the combo box options and a
    ''' selection property holding the chosen entry. Replacing a list raises the change notification
    ''' so the bound combo box picks up the new options.
    ''' </summary>
    Public Property EvtList As List(Of ProjFieldData)
        Get
            Return _evtList
        End Get
        Set(ByVal Value As List(Of ProjFieldData))
            _evtList = Value
            OnPropertyChanged("EvtList")
        End Set
    End Property

    Private _evt As ProjFieldData
    ''' <summary>
    ''' A change is flagged only when both the old and the new value are non-null and their FieldIDs
    ''' differ. The first assignment from Nothing, or clearing to Nothing, leaves HasChanged alone.
    ''' Picking field A over B sets it, and picking B again later does not clear it.
    ''' </summary>
    Public Property Evt As ProjFieldData
        Get
            Return _evt
        End Get
        Set(ByVal Value As ProjFieldData)
            If _evt IsNot Nothing AndAlso Value IsNot Nothing AndAlso Value.FieldID <> _evt.FieldID Then
                HasChanged = True
            End If
            _evt = Value
            OnPropertyChanged("Evt")
        End Set
    End Property

    Private _wpList As List(Of ProjFieldData)
    Public Property WpList As List(Of ProjFieldData)
        Get
            Return _wpList
        End Get
        Set(ByVal Value As List(Of ProjFieldData))
            _wpList = Value
            OnPropertyChanged("WpList")
        End Set
    End Property

    Private _wp As ProjFieldData
    Public Property Wp As ProjFieldData
        Get
            Return _wp
        End Get
        Set(ByVal Value As ProjFieldData)
            If Value IsNot Nothing AndAlso _wp IsNot Nothing AndAlso Value.FieldID <> _wp.FieldID Then
                HasChanged = True
            End If
            _wp = Value
            OnPropertyChanged("Wp")
        End Set
    End Property

    Private _weightedMlsIDList As List(Of ProjFieldData)
    Public Property WeightedMlsIDList As List(Of ProjFieldData)
        Get
            Return _weightedMlsIDList
        End Get
        Set(ByVal Value As List(Of ProjFieldData))
            _weightedMlsIDList = Value
            OnPropertyChanged("WeightedMlsIDList")
        End Set
    End Property

    Private _weightedMlsID as ProjFieldData
    Public Property WeightedMlsID As ProjFieldData
        Get
            Return _weightedMlsID
        End Get
        Set(ByVal Value As ProjFieldData)
            If Value IsNot Nothing AndAlso _weightedMlsID IsNot Nothing AndAlso Value.FieldID <> _weightedMlsID.FieldID Then
                HasChanged = True
            End If
            _weightedMlsID = Value
            OnPropertyChanged("WeightedMlsID")
        End Set
    End Property

    Private _milestoneWeightList As List(Of ProjFieldData)
    Public Property MilestoneWeightList As List(Of ProjFieldData)
        Get
            Return _milestoneWeightList
        End Get
        Set(ByVal Value As List(Of ProjFieldData))
            _milestoneWeightList = Value
            OnPropertyChanged("MilestoneWeightList")
        End Set
    End Property

    Private _milestoneWeight As ProjFieldData
    Public Property MilestoneWeight As ProjFieldData
        Get
            Return _milestoneWeight
        End Get
        Set(ByVal Value As ProjFieldData)
            If Value IsNot Nothing AndAlso _milestoneWeight IsNot Nothing AndAlso Value.FieldID <> _milestoneWeight.FieldID Then
                HasChanged = True
            End If
            _milestoneWeight = Value
            OnPropertyChanged("MilestoneWeight")
        End Set
    End Property

    Private _baseWbsList As List(Of ProjFieldData)
    Public Property BaseWbsList As List(Of ProjFieldData)
        Get
            Return _baseWbsList
        End Get
        Set(ByVal Value As List(Of ProjFieldData))
            _baseWbsList = Value
            OnPropertyChanged("BaseWbsList")
        End Set
    End Property

    Private _baseWbs As ProjFieldData
    ''' <summary>
    ''' Its options start with the "Not Applicable" entry whose FieldID is -1, so moving between
    ''' that entry and a real field counts as a change like any other.
    ''' </summary>
    Public Property BaseWbs As ProjFieldData
        Get
            Return _baseWbs
        End Get
        Set(ByVal Value As ProjFieldData)
            If Value IsNot Nothing AndAlso _baseWbs IsNot Nothing AndAlso Value.FieldID <> _baseWbs.FieldID Then
                HasChanged = True
            End If
            _baseWbs = Value
            OnPropertyChanged("BaseWbs")
        End Set
    End Property

    Private _exemptionsList As List(Of ProjFieldData)
    Public Property ExemptionsList As List(Of ProjFieldData)
        Get
            Return _exemptionsList
        End Get
        Set(ByVal Value As List(Of ProjFieldData))
            _exemptionsList = Value
            OnPropertyChanged("ExemptionsList")
        End Set
    End Property

    Private _exemptions As ProjFieldData
    Public Property Exemptions As ProjFieldData
        Get
            Return _exemptions
        End Get
        Set(ByVal Value As ProjFieldData)
            If Value IsNot Nothing AndAlso _exemptions IsNot Nothing AndAlso Value.FieldID <> _exemptions.FieldID Then
                HasChanged = True
            End If
            _exemptions = Value
            OnPropertyChanged("Exemptions")
        End Set
    End Property

    Private _camPcList As List(Of ProjFieldData)
    Public Property CamPcList As List(Of ProjFieldData)
        Get
            Return _camPcList
        End Get
        Set(ByVal Value As List(Of ProjFieldData))
            _camPcList = Value
            OnPropertyChanged("CamPcList")
        End Set
    End Property

    Private _camPc As ProjFieldData
    Public Property CamPc As ProjFieldData
        Get
            Return _camPc
        End Get
        Set(ByVal Value As ProjFieldData)
            If Value IsNot Nothing AndAlso _camPc IsNot Nothing AndAlso Value.FieldID <> _camPc.FieldID Then
                HasChanged = True
            End If
            _camPc = Value
            OnPropertyChanged("CamPc")
        End Set
    End Property

    Private _settingsProfile As SettingsProfile
    ''' <summary>
    ''' Replaced by LoadSettingsProfileToWindow. SaveSettings writes every selection's FieldID back
    ''' into this same instance before asking it to write to the schedule.
    ''' </summary>
    Public Property SettingsProfile As SettingsProfile
        Get
            Return _settingsProfile
        End Get
        Set(ByVal Value As SettingsProfile)
            _settingsProfile = Value
            OnPropertyChanged("SettingsProfile")
        End Set
    End Property

    Private _costContractList As List(Of ProjFieldData)
    Public Property CostContractList As List(Of ProjFieldData)
        Get
            Return _costContractList
        End Get
        Set(ByVal Value As List(Of ProjFieldData))
            _costContractList = Value
            OnPropertyChanged("CostContractList")
        End Set
    End Property

    Private _costContract As ProjFieldData
    ''' <summary>
    ''' Offers "Not Applicable" (-1) followed by number fields and then text fields. The FieldID
    ''' comparison in the setter treats every one of these alike.
    ''' </summary>
    Public Property CostContract As ProjFieldData
        Get
            Return _costContract
        End Get
        Set(ByVal Value As ProjFieldData)
            If Value IsNot Nothing AndAlso _costContract IsNot Nothing AndAlso Value.FieldID <> _costContract.FieldID Then
                HasChanged = True
            End If
            _costContract = Value
            OnPropertyChanged("CostContract")
        End Set
    End Property

    Private _bcrNumberList As List(Of ProjFieldData)
    Public Property BcrNumberList As List(Of ProjFieldData)
        Get
            Return _bcrNumberList
        End Get
        Set(ByVal Value As List(Of ProjFieldData))
            _bcrNumberList = Value
            OnPropertyChanged("BcrNumberList")
        End Set
    End Property

    Private _bcrNumber As ProjFieldData
    Public Property BcrNumber As ProjFieldData
        Get
            Return _bcrNumber
        End Get
        Set(ByVal Value As ProjFieldData)
            If Value IsNot Nothing AndAlso _bcrNumber IsNot Nothing AndAlso Value.FieldID <> _bcrNumber.FieldID Then
                HasChanged = True
            End If
            _bcrNumber = Value
            OnPropertyChanged("BcrNumber")
        End Set
    End Property

    Private _controlAccountList As List(Of ProjFieldData)
    Public Property ControlAccountList As List(Of ProjFieldData)
        Get
            Return _controlAccountList
        End Get
        Set(ByVal Value As List(Of ProjFieldData))
            _controlAccountList = Value
            OnPropertyChanged("ControlAccountList")
        End Set
    End Property

    Private _controlAccount As ProjFieldData
    Public Property ControlAccount As ProjFieldData
        Get
            Return _controlAccount
        End Get
        Set(ByVal Value As ProjFieldData)
            If Value IsNot Nothing AndAlso _controlAccount IsNot Nothing AndAlso Value.FieldID <> _controlAccount.FieldID Then
                HasChanged = True
            End If
            _controlAccount = Value
            OnPropertyChanged("ControlAccount")
        End Set
    End Property

    Private _majorEventList As List(Of ProjFieldData)
    Public Property MajorEventList As List(Of ProjFieldData)
        Get
            Return _majorEventList
        End Get
        Set(ByVal Value As List(Of ProjFieldData))
            _majorEventList = Value
            OnPropertyChanged("MajorEventList")
        End Set
    End Property

    Private _majorEvent As ProjFieldData
    Public Property MajorEvent As ProjFieldData
        Get
            Return _majorEvent
        End Get
        Set(ByVal Value As ProjFieldData)
            If Value IsNot Nothing AndAlso _majorEvent IsNot Nothing AndAlso Value.FieldID <> _majorEvent.FieldID Then
                HasChanged = True
            End If
            _majorEvent = Value
            OnPropertyChanged("MajorEvent")
        End Set
    End Property

    Private _riskIdList As List(Of ProjFieldData)
    Public Property RiskIdList As List(Of ProjFieldData)
        Get
            Return _riskIdList
        End Get
        Set(ByVal Value As List(Of ProjFieldData))
            _riskIdList = Value
            OnPropertyChanged("RiskIdList")
        End Set
    End Property

    Private _riskId As ProjFieldData
    ''' <summary>
    ''' Like CostContract, offers the -1 "Not Applicable" entry followed by number and then text
    ''' fields.
    ''' </summary>
    Public Property RiskId As ProjFieldData
        Get
            Return _riskId
        End Get
        Set(ByVal Value As ProjFieldData)
            If Value IsNot Nothing AndAlso _riskId IsNot Nothing AndAlso Value.FieldID <> _riskId.FieldID Then
                HasChanged = True
            End If
            _riskId = Value
            OnPropertyChanged("RiskId")
        End Set
    End Property

    Private _useCustomLocation As Boolean
    ''' <summary>
    ''' Unlike the field selections, any difference sets HasChanged, including the first load from
    ''' the default False to True. This is why the constructor clears the flag again after loading.
    ''' </summary>
    Public Property UseCustomLocation As Boolean
        Get
            Return _useCustomLocation
        End Get
        Set(ByVal Value As Boolean)
            If Value <> _useCustomLocation Then HasChanged = True
            _useCustomLocation = Value
            OnPropertyChanged("UseCustomLocation")
        End Set
    End Property


    ''' <summary>
    ''' Field groups filled by GetComboBoxListsFromProject, one per kind of task field; the
    ''' per-setting option lists are built by copying from them.
    ''' </summary>
    Private _textList As List(Of ProjFieldData)
    Private _dateList As List(Of ProjFieldData)
    Private _numberList As List(Of ProjFieldData)
#End Region

    ''' <summary>
    ''' Sets up data, bindings and the close prompt, in that order, for the given settings view.
    ''' </summary>
    Sub New(ByVal view As View.SettingsView)
        HasChanged = False
        ' CType fails with an InvalidCastException if the host application is not an
        ' MSProject.Application.
        ProjectApp = CType(AddinModule.CurrentInstance.HostApplication, MSProject.Application)

        ViewWindow = view

        ' set commands
        SaveCommand = New RelayCommand(Sub(a) SaveSettings())

        ' The order matters: the groups must exist before the option lists are built, and the
        ' option lists must exist before LoadSettingsProfileToWindow runs its Where queries on
        ' them, or those queries hit null lists.
        GetComboBoxListsFromProject()
        SetComboBoxItemsSource()
        LoadSettingsProfileToWindow()
        ' Loading the stored custom-location option is no change.
        HasChanged = False

        ' Hooks the close prompt; PromptForSaveChanges removes this handler itself.
        AddHandler ViewWindow.Closing, AddressOf PromptForSaveChanges
    End Sub

    ''' <summary>
    ''' Runs when the view is closing and leaves e untouched, so the close goes ahead whatever the
    ''' answer. Yes saves first, and No drops the unsaved selections. If SaveSettings rejects
    ''' incomplete settings, its warning appears and the window still closes.
    ''' </summary>
    Private Sub PromptForSaveChanges(sender As Object, e As CancelEventArgs)
        If HasChanged Then
            Dim promptText As String = "You have unsaved changes to your settings profile. Do you want to save them now?"
            Dim args As New ShowMessageBoxArgs(promptText, "BRIDEVIK Utilities Settings", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            ' The user's answer is read back from args.Result after ShowMessage returns.
            Core.Message.ShowMessage(args, Nothing)

            If args.Result = DialogResult.Yes Then
                SaveSettings()
            End If
        End If

        ' Detaching here means the prompt runs at most once for this view.
        RemoveHandler ViewWindow.Closing, AddressOf PromptForSaveChanges
    End Sub

    ''' <summary>
    ''' Each selection becomes the first option whose FieldID equals the profile's stored ID. When
    ''' no option matches, FirstOrDefault yields Nothing and that combo box starts empty, and
    ''' SaveSettings then refuses to save until the user picks one. Because every previous selection
    ''' is still Nothing at this point, these assignments do not set HasChanged. A profile
    ''' BaseWbsFieldID of -1, for example, selects the "Not Applicable" entry.
    ''' </summary>
    Private Sub LoadSettingsProfileToWindow()
        SettingsProfile = New SettingsProfile()
        Evt = EvtList.Where(Function(pd) pd.FieldID = SettingsProfile.EVTFieldID).FirstOrDefault
        Wp = WpList.Where(Function(pd) pd.FieldID = SettingsProfile.WpFieldID).FirstOrDefault
        WeightedMlsID = WeightedMlsIDList.Where(Function(pd) pd.FieldID = SettingsProfile.MlsIdFieldID).FirstOrDefault
        MilestoneWeight = MilestoneWeightList.Where(Function(pd) pd.FieldID = SettingsProfile.MlsWeightFieldID).FirstOrDefault
        BaseWbs = BaseWbsList.Where(Function(pd) pd.FieldID = SettingsProfile.BaseWbsFieldID).FirstOrDefault
        Exemptions = ExemptionsList.Where(Function(pd) pd.FieldID = SettingsProfile.ExemptionsFieldID).FirstOrDefault
        CamPc = CamPcList.Where(Function(pd) pd.FieldID = SettingsProfile.CamPcFieldID).FirstOrDefault
        CostContract = CostContractList.Where(Function(pd) pd.FieldID = SettingsProfile.CostContractFieldID).FirstOrDefault
        BcrNumber = BcrNumberList.Where(Function(pd) pd.FieldID = SettingsProfile.BcrNumberFieldID).FirstOrDefault
        ControlAccount = ControlAccountList.Where(Function(pd) pd.FieldID = SettingsProfile.CaFieldID).FirstOrDefault
        MajorEvent = MajorEventList.Where(Function(pd) pd.FieldID = SettingsProfile.MajorEventFieldID).FirstOrDefault
        RiskId = RiskIdList.Where(Function(pd) pd.FieldID = SettingsProfile.RiskIdFieldID).FirstOrDefault
        ' This assignment may set HasChanged, which the constructor then clears.
        UseCustomLocation = SettingsProfile.UseCustomLocations
    End Sub

    ''' <summary>
    ''' Sorts the project's task fields into groups by name pattern. "pjTaskNumber5" goes to the
    ''' number group, "pjTaskText12" to the text group, and "pjTaskDate3", "pjTaskStart3" and
    ''' "pjTaskFinish3" all go to the date group. The ^ and $ anchors reject names with anything
    ''' before the prefix or after the digits.
    ''' </summary>
    Private Sub GetComboBoxListsFromProject()
        Dim numberTaskFieldPattern As New Regex("^pjTaskNumber[0-9]+$")
        Dim textTaskFieldPattern As New Regex("^pjTaskText[0-9]+$")
        Dim dateTaskFieldPattern As New Regex("^pjTaskDate[0-9]+$")
        Dim startFieldPattern As New Regex("^pjTaskStart[0-9]+$")
        Dim finishFieldPattern As New Regex("^pjTaskFinish[0-9]+$")


        ' New, empty lists are made on every call, so running it again cannot duplicate entries.
        _textList = New List(Of ProjFieldData)
        _dateList = New List(Of ProjFieldData)
        _numberList = New List(Of ProjFieldData)

        ' Each pattern maps to the list its matches belong in, and the three date-like patterns
        ' share _dateList. The lists go in by reference, so anything added through this dictionary
        ' lands directly in the fields.
        Dim fieldPatternDictionary As New Dictionary(Of Regex, List(Of ProjFieldData)) From {
            {numberTaskFieldPattern, _numberList},
            {textTaskFieldPattern, _textList},
            {dateTaskFieldPattern, _dateList},
            {startFieldPattern, _dateList},
            {finishFieldPattern, _dateList}
        }

        ' The three groups are filled only through this object, since nothing else in this class
        ' adds to them.
        Dim dataList As New ProjFieldDataList(ProjectApp, fieldPatternDictionary)
        dataList.GetDisplayNames()
    End Sub

    ''' <summary>
    ''' Gives each setting its own new list, so the "Not Applicable" entry added to one setting does
    ''' not appear in another. Where a setting takes both kinds of field, number fields come before
    ''' text fields in its list.
    ''' </summary>
    Private Sub SetComboBoxItemsSource()
        EvtList = New List(Of ProjFieldData)
        WpList = New List(Of ProjFieldData)
        WeightedMlsIDList = New List(Of ProjFieldData)
        MilestoneWeightList = New List(Of ProjFieldData)
        BaseWbsList = New List(Of ProjFieldData)
        ExemptionsList = New List(Of ProjFieldData)
        CamPcList = New List(Of ProjFieldData)
        CostContractList = New List(Of ProjFieldData)
        BcrNumberList = New List(Of ProjFieldData)
        ControlAccountList = New List(Of ProjFieldData)
        MajorEventList = New List(Of ProjFieldData)
        RiskIdList = New List(Of ProjFieldData)

        EvtList.AddRange(_textList)
        WpList.AddRange(_textList)
        WeightedMlsIDList.AddRange(_numberList)
        MilestoneWeightList.AddRange(_numberList)
        ' A FieldID of -1 marks "Not Applicable", and SaveSettings stores -1 in the profile when
        ' this entry is chosen.
        BaseWbsList.Add(New ProjFieldData(-1L, "Not Applicable", "Not Applicable"))
        BaseWbsList.AddRange(_textList)
        ExemptionsList.AddRange(_numberList)
        ExemptionsList.AddRange(_textList)
        CamPcList.AddRange(_numberList)
        CostContractList.Add(New ProjFieldData(-1L, "Not Applicable", "Not Applicable"))
        CostContractList.AddRange(_numberList)
        CostContractList.AddRange(_textList)
        BcrNumberList.AddRange(_numberList)
        BcrNumberList.AddRange(_textList)
        ControlAccountList.AddRange(_textList)
        MajorEventList.AddRange(_textList)
        RiskIdList.Add(New ProjFieldData(-1L, "Not Applicable", "Not Applicable"))
        RiskIdList.AddRange(_numberList)
        RiskIdList.AddRange(_textList)
    End Sub

    ''' <summary>
    ''' Saves only when all twelve field selections are non-null. UseCustomLocation is a Boolean and
    ''' always has a value, so it is not checked.
    ''' </summary>
    Private Sub SaveSettings()
        If Evt Is Nothing OrElse Wp Is Nothing OrElse WeightedMlsID Is Nothing OrElse MilestoneWeight Is Nothing OrElse BaseWbs Is Nothing OrElse
           Exemptions Is Nothing OrElse CamPc Is Nothing OrElse CostContract Is Nothing OrElse BcrNumber Is Nothing OrElse ControlAccount Is Nothing OrElse
           MajorEvent Is Nothing OrElse RiskId Is Nothing Then

            Core.Message.ShowMessage(New ShowMessageBoxArgs("You must set all field settings before saving.", "BRIDEVIK Utilities Settings", MessageBoxButtons.OK, MessageBoxIcon.Warning), ViewWindow)
            ' Leaves HasChanged and the profile untouched, so the close prompt will still offer to
            ' save.
            Exit Sub
        End If

        ' Only FieldIDs are copied into the profile; display names are not stored.
        SettingsProfile.EVTFieldID = Evt.FieldID
        SettingsProfile.WpFieldID = Wp.FieldID
        SettingsProfile.MlsIdFieldID = WeightedMlsID.FieldID
        SettingsProfile.MlsWeightFieldID = MilestoneWeight.FieldID
        SettingsProfile.BaseWbsFieldID = BaseWbs.FieldID
        SettingsProfile.ExemptionsFieldID = Exemptions.FieldID
        SettingsProfile.CamPcFieldID = CamPc.FieldID
        SettingsProfile.CostContractFieldID = CostContract.FieldID
        SettingsProfile.BcrNumberFieldID = BcrNumber.FieldID
        SettingsProfile.CaFieldID = ControlAccount.FieldID
        SettingsProfile.MajorEventFieldID = MajorEvent.FieldID
        SettingsProfile.RiskIdFieldID = RiskId.FieldID
        SettingsProfile.UseCustomLocations = UseCustomLocation
        ' HasChanged is cleared and the success message shown only after this call returns. If it
        ' throws, the flag stays set.
        SettingsProfile.WriteToSchedule()

        HasChanged = False
        Core.Message.ShowMessage(New ShowMessageBoxArgs("Settings saved!", "BRIDEVIK Utilities Settings", MessageBoxButtons.OK, MessageBoxIcon.Information), ViewWindow)
    End Sub
End Class
End Namespace
