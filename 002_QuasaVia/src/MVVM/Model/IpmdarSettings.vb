Imports System.Reflection
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.MSProject
Imports MSProject = Microsoft.Office.Interop.MSProject

Namespace MVVM.Model
    ''' <summary>
    ''' The IPMDAR export profile. Each public setting is stored in the schedule as a custom
    ''' document property named "IPMUDAR-" plus the property name, e.g. "IPMUDAR-ContractName".
    ''' Legacy profiles live in the registry under IPMDAR_Settings, section "Profile: " plus the
    ''' profile name, one value per property name. Every property the settings window binds raises
    ''' PropertyChanged when set, so the window can tell that the profile was edited.
    ''' </summary>
    Public Class IpmdarSettings
        Inherits Core.ObservableObject

        ''' <summary>
        ''' Prepended to a setting's property name to form its document property name.
        ''' LoadSettingsFromSchedule matches the rest of the name exactly, so renaming a property
        ''' leaves values saved under the old name unread.
        ''' </summary>
        Public Const PROPERTY_PREFIX As String = "IPMUDAR-"
        ''' <summary>
        ''' Assigned only in New. LoadFromRegistry builds the registry section from it: the name
        ''' "Default" gives the section "Profile: Default". It is a field, not a property, so it is
        ''' never written to the schedule.
        ''' </summary>
        Private ReadOnly _profileName As String
        ''' <summary>
        ''' The Project application the settings were last read with; it names the mapped fields.
        ''' </summary>
        Private _projectApp As MSProject.Application

        ''' <summary>
        ''' Field name -> field value text -> the code exported for it (the value list item's
        ''' description). Filled for each mapped field whose UseLookup flag is set.
        ''' </summary>
        Public ReadOnly Property DictLookupFieldTables As New Dictionary(Of String, Dictionary(Of String, String))

#Region "Export and dataset values"
        ''' <summary>
        ''' ReportingEndDate, DurationInDays and UseCustomExportLocation are auto-properties, so
        ''' assigning them raises no PropertyChanged. They are still saved and loaded, because
        ''' SettingProperties selects settings by type, not by how they are declared.
        ''' ReportingEndDate is the only Date setting: it is written with CStr and read back with
        ''' CTypeDynamic.
        ''' </summary>
        Public Property ReportingEndDate As Date
        Public Property DurationInDays As Boolean
        Public Property UseCustomExportLocation As Boolean
        ''' <summary>
        ''' Each backed setting below follows the same pattern: store the value, then call
        ''' OnPropertyChanged from the base class. Here the stored name is "IPMUDAR-EvmsAccepted",
        ''' saved as the text "True" or "False" and converted back to Boolean on load.
        ''' </summary>
        Private _evmsAccepted As Boolean
        Public Property EvmsAccepted As Boolean
            Get
                Return _evmsAccepted
            End Get
            Set(value As Boolean)
                _evmsAccepted = value
                OnPropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' SecurityMarking is the only text setting with a non-empty default. The registry load
        ''' skips empty values, so an empty registry value keeps the default; an empty document
        ''' property in the schedule replaces it with "".
        ''' </summary>
        Private _securityMarking As String
        Public Property SecurityMarking As String
            Get
                Return _securityMarking
            End Get
            Set(value As String)
                _securityMarking = value
                OnPropertyChanged()
            End Set
        End Property
        Private _distributionStatement As String
        Public Property DistributionStatement As String
            Get
                Return _distributionStatement
            End Get
            Set(value As String)
                _distributionStatement = value
                OnPropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' The contractor values are plain text and nothing here checks their format.
        ''' ValidateForRun looks only at mapped field constants, so an empty contractor value still
        ''' passes validation.
        ''' </summary>
        Private _contractorName As String
        Public Property ContractorName As String
            Get
                Return _contractorName
            End Get
            Set(value As String)
                _contractorName = value
                OnPropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' Stored separately as "IPMUDAR-ContractorIdType" and "IPMUDAR-ContractorIdCode". In a
        ''' registry profile the values carry the bare property names ContractorIdType and
        ''' ContractorIdCode.
        ''' </summary>
        Private _contractorIdType As String
        Public Property ContractorIdType As String
            Get
                Return _contractorIdType
            End Get
            Set(value As String)
                _contractorIdType = value
                OnPropertyChanged()
            End Set
        End Property
        Private _contractorIdCode As String
        Public Property ContractorIdCode As String
            Get
                Return _contractorIdCode
            End Get
            Set(value As String)
                _contractorIdCode = value
                OnPropertyChanged()
            End Set
        End Property
        Private _contractorStreet As String
        Public Property ContractorStreet As String
            Get
                Return _contractorStreet
            End Get
            Set(value As String)
                _contractorStreet = value
                OnPropertyChanged()
            End Set
        End Property
        Private _contractorCity As String
        Public Property ContractorCity As String
            Get
                Return _contractorCity
            End Get
            Set(value As String)
                _contractorCity = value
                OnPropertyChanged()
            End Set
        End Property
        Private _contractorState As String
        Public Property ContractorState As String
            Get
                Return _contractorState
            End Get
            Set(value As String)
                _contractorState = value
                OnPropertyChanged()
            End Set
        End Property
        Private _contractorCountry As String
        Public Property ContractorCountry As String
            Get
                Return _contractorCountry
            End Get
            Set(value As String)
                _contractorCountry = value
                OnPropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' Kept as text, so a leading zero as in "01234" survives save and load. CTypeDynamic to
        ''' String never turns it into a number.
        ''' </summary>
        Private _contractorZip As String
        Public Property ContractorZip As String
            Get
                Return _contractorZip
            End Get
            Set(value As String)
                _contractorZip = value
                OnPropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' The Poc values are plain text. Their names end in neither "FieldId" nor "Id", so
        ''' LoadFromRegistry finds no constant property for them and assigns them directly.
        ''' </summary>
        Private _pocName As String
        Public Property PocName As String
            Get
                Return _pocName
            End Get
            Set(value As String)
                _pocName = value
                OnPropertyChanged()
            End Set
        End Property
        Private _pocTitle As String
        Public Property PocTitle As String
            Get
                Return _pocTitle
            End Get
            Set(value As String)
                _pocTitle = value
                OnPropertyChanged()
            End Set
        End Property
        Private _pocPhone As String
        Public Property PocPhone As String
            Get
                Return _pocPhone
            End Get
            Set(value As String)
                _pocPhone = value
                OnPropertyChanged()
            End Set
        End Property
        Private _pocEmail As String
        Public Property PocEmail As String
            Get
                Return _pocEmail
            End Get
            Set(value As String)
                _pocEmail = value
                OnPropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' No contract setting has a paired constant property, so LoadFromRegistry reads each one
        ''' through its plain-text branch.
        ''' </summary>
        Private _contractName As String
        Public Property ContractName As String
            Get
                Return _contractName
            End Get
            Set(value As String)
                _contractName = value
                OnPropertyChanged()
            End Set
        End Property
        Private _contractNumber As String
        Public Property ContractNumber As String
            Get
                Return _contractNumber
            End Get
            Set(value As String)
                _contractNumber = value
                OnPropertyChanged()
            End Set
        End Property
        Private _contractType As String
        Public Property ContractType As String
            Get
                Return _contractType
            End Get
            Set(value As String)
                _contractType = value
                OnPropertyChanged()
            End Set
        End Property
        Private _taskEffortName As String
        Public Property TaskEffortName As String
            Get
                Return _taskEffortName
            End Get
            Set(value As String)
                _taskEffortName = value
                OnPropertyChanged()
            End Set
        End Property
        Private _programName As String
        Public Property ProgramName As String
            Get
                Return _programName
            End Get
            Set(value As String)
                _programName = value
                OnPropertyChanged()
            End Set
        End Property
        Private _programPhase As String
        Public Property ProgramPhase As String
            Get
                Return _programPhase
            End Get
            Set(value As String)
                _programPhase = value
                OnPropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' EvmsDate is a String, unlike ReportingEndDate, so it is saved and loaded verbatim and
        ''' never parsed as a date.
        ''' </summary>
        Private _evmsDate As String
        Public Property EvmsDate As String
            Get
                Return _evmsDate
            End Get
            Set(value As String)
                _evmsDate = value
                OnPropertyChanged()
            End Set
        End Property
#End Region

#Region "Mapped task fields"
        ' Each role keeps the Project field name ("" when unmapped), its field
        ' constant and whether its value list translates the field text. Setting the constant sets
        ' the name.
        Public Property TaskSubtype As String
        ''' <summary>
        ''' The constant of the field mapped to TaskSubtype. Both the constant and the name are
        ''' public writable settings, so both are saved. On load, setting the constant rewrites the
        ''' name through FieldNameOf; if a document property for the name is read after it, that
        ''' value replaces the name again.
        ''' </summary>
        Private _taskSubtypeFieldId As Long
        Public Property TaskSubtypeFieldId As Long
            Get
                Return _taskSubtypeFieldId
            End Get
            Set(value As Long)
                ' The backing field is stored before FieldNameOf runs, so by the time
                ' OnPropertyChanged fires, the constant and the name agree. Traced: 0 gives the
                ' name ""; a constant Project knows gives Project's field name; any non-zero
                ' constant before _projectApp is set gives CBNAVAL.
                _taskSubtypeFieldId = value
                TaskSubtype = FieldNameOf(value)
                OnPropertyChanged()
            End Set
        End Property
        Private _taskSubtypeUseLookup As Boolean
        ''' <summary>
        ''' When True and the role resolves to a field Project can name, LoadLookupTables puts that
        ''' field's value list into DictLookupFieldTables. Setting the flag does not rebuild the
        ''' tables: only LoadSettingsFromSchedule and LoadFromRegistry do.
        ''' </summary>
        Public Property TaskSubtype_UseLookup As Boolean
            Get
                Return _taskSubtypeUseLookup
            End Get
            Set(value As Boolean)
                _taskSubtypeUseLookup = value
                OnPropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' LoadFromRegistry reaches this role's constant by appending "FieldId": "PlanningLevel"
        ''' becomes "PlanningLevelFieldId".
        ''' </summary>
        Public Property PlanningLevel As String
        Private _planningLevelFieldId As Long
        Public Property PlanningLevelFieldId As Long
            Get
                Return _planningLevelFieldId
            End Get
            Set(value As Long)
                _planningLevelFieldId = value
                PlanningLevel = FieldNameOf(value)
                OnPropertyChanged()
            End Set
        End Property
        Private _planningLevelUseLookup As Boolean
        Public Property PlanningLevel_UseLookup As Boolean
            Get
                Return _planningLevelUseLookup
            End Get
            Set(value As Boolean)
                _planningLevelUseLookup = value
                OnPropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' With its lookup flag set, this role's table maps each value in the field's value list to
        ''' that item's description. A list value "1.2" with description "A12" gives the entry "1.2"
        ''' -&gt; "A12".
        ''' </summary>
        Public Property WbsElement As String
        Private _wbsElementFieldId As Long
        Public Property WbsElementFieldId As Long
            Get
                Return _wbsElementFieldId
            End Get
            Set(value As Long)
                _wbsElementFieldId = value
                WbsElement = FieldNameOf(value)
                OnPropertyChanged()
            End Set
        End Property
        Private _wbsElementUseLookup As Boolean
        Public Property WbsElement_UseLookup As Boolean
            Get
                Return _wbsElementUseLookup
            End Get
            Set(value As Boolean)
                _wbsElementUseLookup = value
                OnPropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' If two roles map the same Project field, LoadLookupTables adds that field's table once,
        ''' under the first role it visits. Reflection does not guarantee declaration order, so
        ''' which role comes first is not fixed.
        ''' </summary>
        Public Property ObsAssignment As String
        Private _obsAssignmentFieldId As Long
        Public Property ObsAssignmentFieldId As Long
            Get
                Return _obsAssignmentFieldId
            End Get
            Set(value As Long)
                _obsAssignmentFieldId = value
                ObsAssignment = FieldNameOf(value)
                OnPropertyChanged()
            End Set
        End Property
        Private _obsAssignmentUseLookup As Boolean
        Public Property ObsAssignment_UseLookup As Boolean
            Get
                Return _obsAssignmentUseLookup
            End Get
            Set(value As Boolean)
                _obsAssignmentUseLookup = value
                OnPropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' ValidateForRun finds this role's name by dropping the 7 letters "FieldId":
        ''' "ControlAccountFieldId" gives "ControlAccount".
        ''' </summary>
        Public Property ControlAccount As String
        Private _controlAccountFieldId As Long
        Public Property ControlAccountFieldId As Long
            Get
                Return _controlAccountFieldId
            End Get
            Set(value As Long)
                _controlAccountFieldId = value
                ControlAccount = FieldNameOf(value)
                OnPropertyChanged()
            End Set
        End Property
        Private _controlAccountUseLookup As Boolean
        Public Property ControlAccount_UseLookup As Boolean
            Get
                Return _controlAccountUseLookup
            End Get
            Set(value As Boolean)
                _controlAccountUseLookup = value
                OnPropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' The role name already ends in "Id". LoadFromRegistry first tries "WorkPackageIdFieldId",
        ''' which exists, so it never reaches "WorkPackageIdId", and the role resolves like the
        ''' others.
        ''' </summary>
        Public Property WorkPackageId As String
        Private _workPackageIdFieldId As Long
        Public Property WorkPackageIdFieldId As Long
            Get
                Return _workPackageIdFieldId
            End Get
            Set(value As Long)
                _workPackageIdFieldId = value
                WorkPackageId = FieldNameOf(value)
                OnPropertyChanged()
            End Set
        End Property
        Private _workPackageIdUseLookup As Boolean
        Public Property WorkPackageId_UseLookup As Boolean
            Get
                Return _workPackageIdUseLookup
            End Get
            Set(value As Boolean)
                _workPackageIdUseLookup = value
                OnPropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' Registry trace: the stored text "Text5 (IMP)" maps ImpElement to Text5's constant when
        ''' the schedule has that field. Text containing "Not Applicable" sets 0, which empties the
        ''' name.
        ''' </summary>
        Public Property ImpElement As String
        Private _impElementFieldId As Long
        Public Property ImpElementFieldId As Long
            Get
                Return _impElementFieldId
            End Get
            Set(value As Long)
                _impElementFieldId = value
                ImpElement = FieldNameOf(value)
                OnPropertyChanged()
            End Set
        End Property
        Private _impElementUseLookup As Boolean
        Public Property ImpElement_UseLookup As Boolean
            Get
                Return _impElementUseLookup
            End Get
            Set(value As Boolean)
                _impElementUseLookup = value
                OnPropertyChanged()
            End Set
        End Property
        Public Property SowReference As String
        Private _sowReferenceFieldId As Long
        Public Property SowReferenceFieldId As Long
            Get
                Return _sowReferenceFieldId
            End Get
            Set(value As Long)
                _sowReferenceFieldId = value
                SowReference = FieldNameOf(value)
                OnPropertyChanged()
            End Set
        End Property
        Private _sowReferenceUseLookup As Boolean
        Public Property SowReference_UseLookup As Boolean
            Get
                Return _sowReferenceUseLookup
            End Get
            Set(value As Boolean)
                _sowReferenceUseLookup = value
                OnPropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' Mapped like the other roles. An unmapped Subcontractor (constant 0) is skipped by both
        ''' LoadLookupTables and ValidateForRun.
        ''' </summary>
        Public Property Subcontractor As String
        Private _subcontractorFieldId As Long
        Public Property SubcontractorFieldId As Long
            Get
                Return _subcontractorFieldId
            End Get
            Set(value As Long)
                _subcontractorFieldId = value
                Subcontractor = FieldNameOf(value)
                OnPropertyChanged()
            End Set
        End Property
        Private _subcontractorUseLookup As Boolean
        Public Property Subcontractor_UseLookup As Boolean
            Get
                Return _subcontractorUseLookup
            End Get
            Set(value As Boolean)
                _subcontractorUseLookup = value
                OnPropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' ValidateForRun names this role in its message by removing "FieldId", giving
        ''' "IpmdarComments".
        ''' </summary>
        Public Property IpmdarComments As String
        Private _ipmdarCommentsFieldId As Long
        Public Property IpmdarCommentsFieldId As Long
            Get
                Return _ipmdarCommentsFieldId
            End Get
            Set(value As Long)
                _ipmdarCommentsFieldId = value
                IpmdarComments = FieldNameOf(value)
                OnPropertyChanged()
            End Set
        End Property
        Private _ipmdarCommentsUseLookup As Boolean
        Public Property IpmdarComments_UseLookup As Boolean
            Get
                Return _ipmdarCommentsUseLookup
            End Get
            Set(value As Boolean)
                _ipmdarCommentsUseLookup = value
                OnPropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' The last mapped role. The task custom field slots below add a free-text name and
        ''' comments to the same constant and lookup scheme.
        ''' </summary>
        Public Property EarnedValueTechnique As String
        Private _earnedValueTechniqueFieldId As Long
        Public Property EarnedValueTechniqueFieldId As Long
            Get
                Return _earnedValueTechniqueFieldId
            End Get
            Set(value As Long)
                _earnedValueTechniqueFieldId = value
                EarnedValueTechnique = FieldNameOf(value)
                OnPropertyChanged()
            End Set
        End Property
        Private _earnedValueTechniqueUseLookup As Boolean
        Public Property EarnedValueTechnique_UseLookup As Boolean
            Get
                Return _earnedValueTechniqueUseLookup
            End Get
            Set(value As Boolean)
                _earnedValueTechniqueUseLookup = value
                OnPropertyChanged()
            End Set
        End Property
#End Region

#Region "Task custom fields"
        ''' <summary>
        ''' Slot 1 keeps the mapped field's name here and its constant in TaskField1_FieldId.
        ''' Because of the "_FieldId" suffix, LoadFromRegistry reaches the constant by appending
        ''' "Id" to "TaskField1_Field", and ValidateForRun goes back by dropping the two letters
        ''' "Id".
        ''' </summary>
        Public Property TaskField1_Field As String
        Private _taskField1_FieldId As Long
        Public Property TaskField1_FieldId As Long
            Get
                Return _taskField1_FieldId
            End Get
            Set(value As Long)
                _taskField1_FieldId = value
                TaskField1_Field = FieldNameOf(value)
                OnPropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' Free text that travels with the slot. LoadFromRegistry looks for
        ''' "TaskField1_NameFieldId" and "TaskField1_NameId", finds neither, and so assigns the
        ''' stored text directly.
        ''' </summary>
        Private _taskField1_Name As String
        Public Property TaskField1_Name As String
            Get
                Return _taskField1_Name
            End Get
            Set(value As String)
                _taskField1_Name = value
                OnPropertyChanged()
            End Set
        End Property
        Private _taskField1_Comments As String
        Public Property TaskField1_Comments As String
            Get
                Return _taskField1_Comments
            End Get
            Set(value As String)
                _taskField1_Comments = value
                OnPropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' LoadLookupTables strips "_UseLookup" to get "TaskField1", sees that it starts with
        ''' "TaskField", and reads "TaskField1_Field" and "TaskField1_FieldId". A role such as
        ''' "TaskSubtype" reads "TaskSubtype" and "TaskSubtypeFieldId" instead.
        ''' </summary>
        Private _taskField1UseLookup As Boolean
        Public Property TaskField1_UseLookup As Boolean
            Get
                Return _taskField1UseLookup
            End Get
            Set(value As Boolean)
                _taskField1UseLookup = value
                OnPropertyChanged()
            End Set
        End Property
        Public Property TaskField2_Field As String
        Private _taskField2_FieldId As Long
        Public Property TaskField2_FieldId As Long
            Get
                Return _taskField2_FieldId
            End Get
            Set(value As Long)
                _taskField2_FieldId = value
                TaskField2_Field = FieldNameOf(value)
                OnPropertyChanged()
            End Set
        End Property
        Private _taskField2_Name As String
        Public Property TaskField2_Name As String
            Get
                Return _taskField2_Name
            End Get
            Set(value As String)
                _taskField2_Name = value
                OnPropertyChanged()
            End Set
        End Property
        Private _taskField2_Comments As String
        Public Property TaskField2_Comments As String
            Get
                Return _taskField2_Comments
            End Get
            Set(value As String)
                _taskField2_Comments = value
                OnPropertyChanged()
            End Set
        End Property
        Private _taskField2UseLookup As Boolean
        Public Property TaskField2_UseLookup As Boolean
            Get
                Return _taskField2UseLookup
            End Get
            Set(value As Boolean)
                _taskField2UseLookup = value
                OnPropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' Every slot from 1 to 10 repeats this four-property layout. A slot whose constant is 0
        ''' gets no lookup table and no validation message.
        ''' </summary>
        Public Property TaskField3_Field As String
        Private _taskField3_FieldId As Long
        Public Property TaskField3_FieldId As Long
            Get
                Return _taskField3_FieldId
            End Get
            Set(value As Long)
                _taskField3_FieldId = value
                TaskField3_Field = FieldNameOf(value)
                OnPropertyChanged()
            End Set
        End Property
        Private _taskField3_Name As String
        Public Property TaskField3_Name As String
            Get
                Return _taskField3_Name
            End Get
            Set(value As String)
                _taskField3_Name = value
                OnPropertyChanged()
            End Set
        End Property
        Private _taskField3_Comments As String
        Public Property TaskField3_Comments As String
            Get
                Return _taskField3_Comments
            End Get
            Set(value As String)
                _taskField3_Comments = value
                OnPropertyChanged()
            End Set
        End Property
        Private _taskField3UseLookup As Boolean
        Public Property TaskField3_UseLookup As Boolean
            Get
                Return _taskField3UseLookup
            End Get
            Set(value As Boolean)
                _taskField3UseLookup = value
                OnPropertyChanged()
            End Set
        End Property
        Public Property TaskField4_Field As String
        Private _taskField4_FieldId As Long
        Public Property TaskField4_FieldId As Long
            Get
                Return _taskField4_FieldId
            End Get
            Set(value As Long)
                _taskField4_FieldId = value
                TaskField4_Field = FieldNameOf(value)
                OnPropertyChanged()
            End Set
        End Property
        Private _taskField4_Name As String
        Public Property TaskField4_Name As String
            Get
                Return _taskField4_Name
            End Get
            Set(value As String)
                _taskField4_Name = value
                OnPropertyChanged()
            End Set
        End Property
        Private _taskField4_Comments As String
        Public Property TaskField4_Comments As String
            Get
                Return _taskField4_Comments
            End Get
            Set(value As String)
                _taskField4_Comments = value
                OnPropertyChanged()
            End Set
        End Property
        Private _taskField4UseLookup As Boolean
        Public Property TaskField4_UseLookup As Boolean
            Get
                Return _taskField4UseLookup
            End Get
            Set(value As Boolean)
                _taskField4UseLookup = value
                OnPropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' The slot number is part of every stored name, for example "IPMUDAR-TaskField5_Comments",
        ''' so saved values are matched to slots by number, not by the field a slot maps.
        ''' </summary>
        Public Property TaskField5_Field As String
        Private _taskField5_FieldId As Long
        Public Property TaskField5_FieldId As Long
            Get
                Return _taskField5_FieldId
            End Get
            Set(value As Long)
                _taskField5_FieldId = value
                TaskField5_Field = FieldNameOf(value)
                OnPropertyChanged()
            End Set
        End Property
        Private _taskField5_Name As String
        Public Property TaskField5_Name As String
            Get
                Return _taskField5_Name
            End Get
            Set(value As String)
                _taskField5_Name = value
                OnPropertyChanged()
            End Set
        End Property
        Private _taskField5_Comments As String
        Public Property TaskField5_Comments As String
            Get
                Return _taskField5_Comments
            End Get
            Set(value As String)
                _taskField5_Comments = value
                OnPropertyChanged()
            End Set
        End Property
        Private _taskField5UseLookup As Boolean
        Public Property TaskField5_UseLookup As Boolean
            Get
                Return _taskField5UseLookup
            End Get
            Set(value As Boolean)
                _taskField5UseLookup = value
                OnPropertyChanged()
            End Set
        End Property
        Public Property TaskField6_Field As String
        Private _taskField6_FieldId As Long
        Public Property TaskField6_FieldId As Long
            Get
                Return _taskField6_FieldId
            End Get
            Set(value As Long)
                _taskField6_FieldId = value
                TaskField6_Field = FieldNameOf(value)
                OnPropertyChanged()
            End Set
        End Property
        Private _taskField6_Name As String
        Public Property TaskField6_Name As String
            Get
                Return _taskField6_Name
            End Get
            Set(value As String)
                _taskField6_Name = value
                OnPropertyChanged()
            End Set
        End Property
        Private _taskField6_Comments As String
        Public Property TaskField6_Comments As String
            Get
                Return _taskField6_Comments
            End Get
            Set(value As String)
                _taskField6_Comments = value
                OnPropertyChanged()
            End Set
        End Property
        Private _taskField6UseLookup As Boolean
        Public Property TaskField6_UseLookup As Boolean
            Get
                Return _taskField6UseLookup
            End Get
            Set(value As Boolean)
                _taskField6UseLookup = value
                OnPropertyChanged()
            End Set
        End Property
        Public Property TaskField7_Field As String
        Private _taskField7_FieldId As Long
        Public Property TaskField7_FieldId As Long
            Get
                Return _taskField7_FieldId
            End Get
            Set(value As Long)
                _taskField7_FieldId = value
                TaskField7_Field = FieldNameOf(value)
                OnPropertyChanged()
            End Set
        End Property
        Private _taskField7_Name As String
        Public Property TaskField7_Name As String
            Get
                Return _taskField7_Name
            End Get
            Set(value As String)
                _taskField7_Name = value
                OnPropertyChanged()
            End Set
        End Property
        Private _taskField7_Comments As String
        Public Property TaskField7_Comments As String
            Get
                Return _taskField7_Comments
            End Get
            Set(value As String)
                _taskField7_Comments = value
                OnPropertyChanged()
            End Set
        End Property
        Private _taskField7UseLookup As Boolean
        Public Property TaskField7_UseLookup As Boolean
            Get
                Return _taskField7UseLookup
            End Get
            Set(value As Boolean)
                _taskField7UseLookup = value
                OnPropertyChanged()
            End Set
        End Property
        Public Property TaskField8_Field As String
        Private _taskField8_FieldId As Long
        Public Property TaskField8_FieldId As Long
            Get
                Return _taskField8_FieldId
            End Get
            Set(value As Long)
                _taskField8_FieldId = value
                TaskField8_Field = FieldNameOf(value)
                OnPropertyChanged()
            End Set
        End Property
        Private _taskField8_Name As String
        Public Property TaskField8_Name As String
            Get
                Return _taskField8_Name
            End Get
            Set(value As String)
                _taskField8_Name = value
                OnPropertyChanged()
            End Set
        End Property
        Private _taskField8_Comments As String
        Public Property TaskField8_Comments As String
            Get
                Return _taskField8_Comments
            End Get
            Set(value As String)
                _taskField8_Comments = value
                OnPropertyChanged()
            End Set
        End Property
        Private _taskField8UseLookup As Boolean
        Public Property TaskField8_UseLookup As Boolean
            Get
                Return _taskField8UseLookup
            End Get
            Set(value As Boolean)
                _taskField8UseLookup = value
                OnPropertyChanged()
            End Set
        End Property
        Public Property TaskField9_Field As String
        Private _taskField9_FieldId As Long
        Public Property TaskField9_FieldId As Long
            Get
                Return _taskField9_FieldId
            End Get
            Set(value As Long)
                _taskField9_FieldId = value
                TaskField9_Field = FieldNameOf(value)
                OnPropertyChanged()
            End Set
        End Property
        Private _taskField9_Name As String
        Public Property TaskField9_Name As String
            Get
                Return _taskField9_Name
            End Get
            Set(value As String)
                _taskField9_Name = value
                OnPropertyChanged()
            End Set
        End Property
        Private _taskField9_Comments As String
        Public Property TaskField9_Comments As String
            Get
                Return _taskField9_Comments
            End Get
            Set(value As String)
                _taskField9_Comments = value
                OnPropertyChanged()
            End Set
        End Property
        Private _taskField9UseLookup As Boolean
        Public Property TaskField9_UseLookup As Boolean
            Get
                Return _taskField9UseLookup
            End Get
            Set(value As Boolean)
                _taskField9UseLookup = value
                OnPropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' Slot 10 ends the task custom fields. Every loop in this class finds settings by name and
        ''' type through reflection, so an eleventh slot needs only the same four properties with
        ''' matching names.
        ''' </summary>
        Public Property TaskField10_Field As String
        Private _taskField10_FieldId As Long
        Public Property TaskField10_FieldId As Long
            Get
                Return _taskField10_FieldId
            End Get
            Set(value As Long)
                _taskField10_FieldId = value
                TaskField10_Field = FieldNameOf(value)
                OnPropertyChanged()
            End Set
        End Property
        Private _taskField10_Name As String
        Public Property TaskField10_Name As String
            Get
                Return _taskField10_Name
            End Get
            Set(value As String)
                _taskField10_Name = value
                OnPropertyChanged()
            End Set
        End Property
        Private _taskField10_Comments As String
        Public Property TaskField10_Comments As String
            Get
                Return _taskField10_Comments
            End Get
            Set(value As String)
                _taskField10_Comments = value
                OnPropertyChanged()
            End Set
        End Property
        Private _taskField10UseLookup As Boolean
        Public Property TaskField10_UseLookup As Boolean
            Get
                Return _taskField10UseLookup
            End Get
            Set(value As Boolean)
                _taskField10UseLookup = value
                OnPropertyChanged()
            End Set
        End Property
#End Region

#Region "Project custom fields"
        ''' <summary>
        ''' Project custom field slots have a name, a value and comments but no constant.
        ''' LoadFromRegistry therefore treats them as text, and neither LoadLookupTables nor
        ''' ValidateForRun looks at them.
        ''' </summary>
        Private _projField1_Name As String
        Public Property ProjField1_Name As String
            Get
                Return _projField1_Name
            End Get
            Set(value As String)
                _projField1_Name = value
                OnPropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' If this value still equals one of the legacy prompt texts, CleanseLegacyDefaultValues
        ''' empties it, as it does for every text setting.
        ''' </summary>
        Private _projField1_Value As String
        Public Property ProjField1_Value As String
            Get
                Return _projField1_Value
            End Get
            Set(value As String)
                _projField1_Value = value
                OnPropertyChanged()
            End Set
        End Property
        Private _projField1_Comments As String
        Public Property ProjField1_Comments As String
            Get
                Return _projField1_Comments
            End Get
            Set(value As String)
                _projField1_Comments = value
                OnPropertyChanged()
            End Set
        End Property
        Private _projField2_Name As String
        Public Property ProjField2_Name As String
            Get
                Return _projField2_Name
            End Get
            Set(value As String)
                _projField2_Name = value
                OnPropertyChanged()
            End Set
        End Property
        Private _projField2_Value As String
        Public Property ProjField2_Value As String
            Get
                Return _projField2_Value
            End Get
            Set(value As String)
                _projField2_Value = value
                OnPropertyChanged()
            End Set
        End Property
        Private _projField2_Comments As String
        Public Property ProjField2_Comments As String
            Get
                Return _projField2_Comments
            End Get
            Set(value As String)
                _projField2_Comments = value
                OnPropertyChanged()
            End Set
        End Property
        Private _projField3_Name As String
        Public Property ProjField3_Name As String
            Get
                Return _projField3_Name
            End Get
            Set(value As String)
                _projField3_Name = value
                OnPropertyChanged()
            End Set
        End Property
        Private _projField3_Value As String
        Public Property ProjField3_Value As String
            Get
                Return _projField3_Value
            End Get
            Set(value As String)
                _projField3_Value = value
                OnPropertyChanged()
            End Set
        End Property
        Private _projField3_Comments As String
        Public Property ProjField3_Comments As String
            Get
                Return _projField3_Comments
            End Get
            Set(value As String)
                _projField3_Comments = value
                OnPropertyChanged()
            End Set
        End Property
        Private _projField4_Name As String
        Public Property ProjField4_Name As String
            Get
                Return _projField4_Name
            End Get
            Set(value As String)
                _projField4_Name = value
                OnPropertyChanged()
            End Set
        End Property
        Private _projField4_Value As String
        Public Property ProjField4_Value As String
            Get
                Return _projField4_Value
            End Get
            Set(value As String)
                _projField4_Value = value
                OnPropertyChanged()
            End Set
        End Property
        Private _projField4_Comments As String
        Public Property ProjField4_Comments As String
            Get
                Return _projField4_Comments
            End Get
            Set(value As String)
                _projField4_Comments = value
                OnPropertyChanged()
            End Set
        End Property
        Private _projField5_Name As String
        Public Property ProjField5_Name As String
            Get
                Return _projField5_Name
            End Get
            Set(value As String)
                _projField5_Name = value
                OnPropertyChanged()
            End Set
        End Property
        Private _projField5_Value As String
        Public Property ProjField5_Value As String
            Get
                Return _projField5_Value
            End Get
            Set(value As String)
                _projField5_Value = value
                OnPropertyChanged()
            End Set
        End Property
        Private _projField5_Comments As String
        Public Property ProjField5_Comments As String
            Get
                Return _projField5_Comments
            End Get
            Set(value As String)
                _projField5_Comments = value
                OnPropertyChanged()
            End Set
        End Property
        Private _projField6_Name As String
        Public Property ProjField6_Name As String
            Get
                Return _projField6_Name
            End Get
            Set(value As String)
                _projField6_Name = value
                OnPropertyChanged()
            End Set
        End Property
        Private _projField6_Value As String
        Public Property ProjField6_Value As String
            Get
                Return _projField6_Value
            End Get
            Set(value As String)
                _projField6_Value = value
                OnPropertyChanged()
            End Set
        End Property
        Private _projField6_Comments As String
        Public Property ProjField6_Comments As String
            Get
                Return _projField6_Comments
            End Get
            Set(value As String)
                _projField6_Comments = value
                OnPropertyChanged()
            End Set
        End Property
        Private _projField7_Name As String
        Public Property ProjField7_Name As String
            Get
                Return _projField7_Name
            End Get
            Set(value As String)
                _projField7_Name = value
                OnPropertyChanged()
            End Set
        End Property
        Private _projField7_Value As String
        Public Property ProjField7_Value As String
            Get
                Return _projField7_Value
            End Get
            Set(value As String)
                _projField7_Value = value
                OnPropertyChanged()
            End Set
        End Property
        Private _projField7_Comments As String
        Public Property ProjField7_Comments As String
            Get
                Return _projField7_Comments
            End Get
            Set(value As String)
                _projField7_Comments = value
                OnPropertyChanged()
            End Set
        End Property
        Private _projField8_Name As String
        Public Property ProjField8_Name As String
            Get
                Return _projField8_Name
            End Get
            Set(value As String)
                _projField8_Name = value
                OnPropertyChanged()
            End Set
        End Property
        Private _projField8_Value As String
        Public Property ProjField8_Value As String
            Get
                Return _projField8_Value
            End Get
            Set(value As String)
                _projField8_Value = value
                OnPropertyChanged()
            End Set
        End Property
        Private _projField8_Comments As String
        Public Property ProjField8_Comments As String
            Get
                Return _projField8_Comments
            End Get
            Set(value As String)
                _projField8_Comments = value
                OnPropertyChanged()
            End Set
        End Property
        Private _projField9_Name As String
        Public Property ProjField9_Name As String
            Get
                Return _projField9_Name
            End Get
            Set(value As String)
                _projField9_Name = value
                OnPropertyChanged()
            End Set
        End Property
        Private _projField9_Value As String
        Public Property ProjField9_Value As String
            Get
                Return _projField9_Value
            End Get
            Set(value As String)
                _projField9_Value = value
                OnPropertyChanged()
            End Set
        End Property
        Private _projField9_Comments As String
        Public Property ProjField9_Comments As String
            Get
                Return _projField9_Comments
            End Get
            Set(value As String)
                _projField9_Comments = value
                OnPropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' Slot 10 is the last stored setting. DictLookupFieldTables, _profileName and _projectApp
        ''' are not settings and are never saved.
        ''' </summary>
        Private _projField10_Name As String
        Public Property ProjField10_Name As String
            Get
                Return _projField10_Name
            End Get
            Set(value As String)
                _projField10_Name = value
                OnPropertyChanged()
            End Set
        End Property
        Private _projField10_Value As String
        Public Property ProjField10_Value As String
            Get
                Return _projField10_Value
            End Get
            Set(value As String)
                _projField10_Value = value
                OnPropertyChanged()
            End Set
        End Property
        Private _projField10_Comments As String
        Public Property ProjField10_Comments As String
            Get
                Return _projField10_Comments
            End Get
            Set(value As String)
                _projField10_Comments = value
                OnPropertyChanged()
            End Set
        End Property
#End Region

        ''' <summary>
        ''' Holds the profile stored in the active schedule, or the defaults when the schedule has
        ''' none (or there is no active schedule). The name picks the legacy registry profile that
        ''' LoadFromRegistry reads.
        ''' </summary>
        Public Sub New(profileName As String)
            ' Stored first, because LoadFromRegistry builds the registry section from it.
            _profileName = profileName
            ' Defaults are applied first, so any setting the schedule lacks keeps its default
            ' rather than the type's empty value (Nothing for a string).
            InitializeDefaultValues()
            Try
                ' Exceptions are swallowed. Document properties applied before a failure stay
                ' applied, later ones keep their defaults, and _projectApp stays set because it is
                ' assigned on entry.
                LoadSettingsFromSchedule(AddinModule.CurrentInstance.HostApplication)
            Catch ex As Exception
                ' No host or no active project: the defaults stand.
            End Try
        End Sub

        ''' <summary>
        ''' The stored settings: public, writable String, Boolean, Long and Date properties.
        ''' </summary>
        Private Function SettingProperties() As IEnumerable(Of PropertyInfo)
            ' Only these four types count as settings, so a new public Integer or Double property
            ' would be neither saved nor loaded. The read-only DictLookupFieldTables is excluded
            ' by the CanWrite test.
            Dim storedTypes As Type() = {GetType(String), GetType(Boolean), GetType(Long), GetType(Date)}
            ' Where is evaluated lazily, so each enumeration of the result reflects over the type
            ' again; callers calling this inside a loop pay that cost each time.
            Return Me.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance).Where(Function(p) p.CanWrite AndAlso storedTypes.Contains(p.PropertyType))
        End Function

        ''' <summary>
        ''' The Project name of a task field constant; 0 (unmapped) gives "", and no Project
        ''' application yet or a constant Project does not know gives "(Not Applicable)".
        ''' </summary>
        Private Function FieldNameOf(fieldId As Long) As String
            ' Zero is tested before _projectApp, so resetting constants in the constructor, before
            ' any application is known, gives "" rather than CBNAVAL.
            If fieldId = 0 Then Return ""
            If _projectApp Is Nothing Then Return CBNAVAL
            Try
                ' An error Project raises for a constant it does not know is caught below, and the
                ' role then shows CBNAVAL.
                Return _projectApp.FieldConstantToFieldName(fieldId)
            Catch ex As Exception
                Return CBNAVAL
            End Try
        End Function

        ''' <summary>
        ''' Text is emptied, flags cleared, every field unmapped; the reporting end date is today
        ''' and the marking UNCLASSIFIED. Constants are set last so the field names they set stay.
        ''' </summary>
        Public Sub InitializeDefaultValues()
            ' Only String and Boolean settings are reset here. ReportingEndDate, the one Date
            ' setting, is set after the loops.
            For Each info As PropertyInfo In SettingProperties()
                If info.PropertyType Is GetType(String) Then info.SetValue(Me, "")
                If info.PropertyType Is GetType(Boolean) Then info.SetValue(Me, False)
            Next
            ' Each constant is set through its setter, which calls FieldNameOf(0) and so empties
            ' the paired name again. Every role therefore ends with the name "" and the constant
            ' 0.
            For Each info As PropertyInfo In SettingProperties().Where(Function(p) p.PropertyType Is GetType(Long))
                info.SetValue(Me, 0L)
            Next
            ' Date.Today has no time part, so CStr in SaveSettingsToSchedule writes it as a date
            ' only.
            ReportingEndDate = Date.Today
            SecurityMarking = "UNCLASSIFIED"
            ' The tables belong to the previous mappings. The same dictionary instance is cleared,
            ' not replaced, because the property is read-only.
            DictLookupFieldTables.Clear()
        End Sub

        ''' <summary>
        ''' Reads every "IPMUDAR-" property of the active schedule over the current values; a name
        ''' that is no setting or a value that cannot be converted is skipped. Then the lookup
        ''' tables are read from the mapped fields' value lists.
        ''' </summary>
        Public Sub LoadSettingsFromSchedule(app As MSProject.Application)
            ' Assigned before the loop, so every FieldId setter reached below can turn its
            ' constant into a field name.
            _projectApp = app
            Dim proj As MSProject.Project = app.ActiveProject
            ' With no active project, _projectApp is still kept, no value changes and the lookup
            ' tables are not rebuilt.
            If proj Is Nothing Then Return

            Dim docProperties As DocumentProperties = proj.CustomDocumentProperties
            For Each prp As DocumentProperty In docProperties
                If prp.Name.StartsWith(PROPERTY_PREFIX) Then
                    ' The comparison is exact and case-sensitive: "IPMUDAR-contractname" matches
                    ' no setting and is skipped.
                    Dim info As PropertyInfo = SettingProperties().FirstOrDefault(Function(p) PROPERTY_PREFIX & p.Name = prp.Name)
                    If info IsNot Nothing Then
                        Try
                            ' CTypeDynamic converts the stored value to the setting's type: "12"
                            ' becomes a Long constant, "True" a Boolean. A value that does not
                            ' convert, such as "abc" for a Long, leaves the earlier value in
                            ' place.
                            info.SetValue(Me, CTypeDynamic(prp.Value, info.PropertyType))
                        Catch ex As Exception
                            'do nothing
                        End Try
                    End If
                End If
            Next

            ' Runs after every value is read, so the lookup flags and constants just loaded decide
            ' which tables are built.
            LoadLookupTables(app)
        End Sub

        ''' <summary>
        ''' Writes every setting as a text document property, creating the ones that are missing.
        ''' </summary>
        Public Sub SaveSettingsToSchedule()
            ' Every setting is written on each save, empty ones included. Booleans become "True"
            ' or "False", Longs their digits, and the date CStr's current-culture text. Role names
            ' are written alongside their constants.
            For Each info As PropertyInfo In SettingProperties()
                ' All values are stored as text properties; LoadSettingsFromSchedule converts them
                ' back by the setting's type. Saving does not rebuild the lookup tables.
                SetCustomDocumentProperty(PROPERTY_PREFIX & info.Name, CStr(info.GetValue(Me)), MsoDocProperties.msoPropertyTypeString)
            Next
        End Sub

        ''' <summary>
        ''' Reads the legacy registry profile named in New over the current values; throws when
        ''' that profile does not exist. A field role holds a Project field name there, possibly
        ''' with the custom name after it ("Text1 (Cost Code)"); only "Text1" is looked up, and
        ''' "Not Applicable" or a name the schedule lacks leaves the role unmapped.
        ''' </summary>
        Public Sub LoadFromRegistry(app As MSProject.Application)
            ' Set before the loop, so the constant setters reached through idInfo can name their
            ' fields.
            _projectApp = app
            ' GetAllSettings returns Nothing for a section that does not exist; the exception is
            ' thrown before any setting is changed.
            If GetAllSettings(LEGACY_DARSETTINGS_SAVE, "Profile: " & _profileName) Is Nothing Then Throw New ArgumentException($"No legacy IPMDAR profile named '{_profileName}' was found.")

            For Each info As PropertyInfo In SettingProperties()
                ' Constants are never read from the registry. They are derived from the stored
                ' field name below, so any stored FieldId value is ignored.
                If info.Name.EndsWith("FieldId") Then Continue For
                Dim stored As String = GetSetting(LEGACY_DARSETTINGS_SAVE, "Profile: " & _profileName, info.Name, "")
                ' A missing or empty registry value keeps the current value, usually the default
                ' set in New.
                If stored = "" Then Continue For

                ' Roles keep their constant in Role & "FieldId", task custom fields in
                ' TaskFieldN_Field & "Id".
                Dim idInfo As PropertyInfo = Nothing
                ' If takes the first lookup that is not Nothing. "TaskSubtype" finds
                ' "TaskSubtypeFieldId"; "TaskField2_Field" misses "TaskField2_FieldFieldId" and
                ' finds "TaskField2_FieldId"; "ContractName" finds neither and falls through to
                ' the plain-text branch.
                If info.PropertyType Is GetType(String) Then idInfo = If(Me.GetType().GetProperty(info.Name & "FieldId"), Me.GetType().GetProperty(info.Name & "Id"))
                If idInfo IsNot Nothing Then
                    ' Cuts the text at the first " (": "Text1 (Cost Code)" gives "Text1". Text
                    ' without " (" is used whole.
                    Dim fieldName As String = If(stored.Contains(" ("), stored.Substring(0, stored.IndexOf(" (")), stored)
                    Dim fieldId As Long = 0
                    ' The constant is looked up as a task field. The role stays at 0 when the text
                    ' contains "Not Applicable" or when ProjectFieldExists rejects the name.
                    If Not stored.Contains("Not Applicable") AndAlso ProjectFieldExists(app, fieldName) Then fieldId = app.FieldNameToFieldConstant(fieldName, PjFieldType.pjTask)
                    ' Going through the setter makes the role's name the name Project gives for
                    ' the constant, not the stored text with its custom name; the role's own
                    ' string is never assigned here.
                    idInfo.SetValue(Me, fieldId)
                Else
                    Try
                        ' Registry Booleans arrive as text such as "True" and are converted here;
                        ' a value that does not convert is skipped.
                        info.SetValue(Me, CTypeDynamic(stored, info.PropertyType))
                    Catch ex As Exception
                        'do nothing
                    End Try
                End If
            Next

            ' Rebuilt from the flags and constants just read, exactly as after a schedule load.
            LoadLookupTables(app)
        End Sub

        ''' <summary>
        ''' The legacy settings form saved its prompt texts ("Project Field Name", "Task Field
        ''' Comments", ...) as values; they become empty.
        ''' </summary>
        Public Sub CleanseLegacyDefaultValues()
            ' A value is cleared only when it equals one of these prompts exactly; a value that
            ' merely contains a prompt stays.
            Dim prompts As String() = {STARTTEXT_PROJ_NAME, STARTTEXT_PROJ_VALUE, STARTTEXT_PROJ_COMMENTS, STARTTEXT_TASK_NAME, STARTTEXT_TASK_COMMENTS}
            For Each info As PropertyInfo In SettingProperties()
                ' Every text setting is checked, role names included. Clearing a role name leaves
                ' its constant as it was, so the two disagree until the constant is set again.
                If info.PropertyType Is GetType(String) AndAlso prompts.Contains(CStr(info.GetValue(Me))) Then info.SetValue(Me, "")
            Next
        End Sub

        ''' <summary>
        ''' Reads value list items from 1 upward until Project throws past the last one.
        ''' </summary>
        Private Sub LoadLookupTables(app As MSProject.Application)
            ' Cleared each time, so a flag turned off since the last load leaves no stale table
            ' behind.
            DictLookupFieldTables.Clear()
            For Each info As PropertyInfo In SettingProperties().Where(Function(p) p.Name.EndsWith("_UseLookup"))
                If Not CBool(info.GetValue(Me)) Then Continue For
                Dim role As String = info.Name.Replace("_UseLookup", "")
                Dim isTaskField As Boolean = role.StartsWith("TaskField")
                ' CallByName reads properties by name. For "TaskField4" it reads
                ' "TaskField4_Field"; for "WbsElement" it reads "WbsElement".
                Dim fieldName As String = CallByName(Me, If(isTaskField, role & "_Field", role), CallType.Get)
                Dim fieldId As Long = CallByName(Me, If(isTaskField, role & "_FieldId", role & "FieldId"), CallType.Get)
                ' Skips a role that is unmapped, a role whose constant Project could not name, and
                ' a field already loaded for an earlier role.
                If fieldId = 0 OrElse fieldName = CBNAVAL OrElse DictLookupFieldTables.ContainsKey(fieldName) Then Continue For

                Dim table As New Dictionary(Of String, String)
                Try
                    Dim index As Integer = 1
                    Do
                        ' Items are numbered from 1. The key is the item's value and the entry is
                        ' its description. If a value appears twice, the later index overwrites
                        ' the earlier one.
                        table(app.CustomFieldValueListGetItem(fieldId, PjValueListItem.pjValueListValue, index)) = app.CustomFieldValueListGetItem(fieldId, PjValueListItem.pjValueListDescription, index)
                        index += 1
                    Loop
                Catch ex As Exception
                    ' past the last item
                End Try
                ' Added even when the very first read failed, so a field without a value list gets
                ' an empty table and still counts as loaded.
                DictLookupFieldTables.Add(fieldName, table)
            Next
        End Sub

        ''' <summary>
        ''' Returns "" when the profile can be exported, otherwise a numbered list of what to fix.
        ''' </summary>
        Public Function ValidateForRun() As String
            Dim iNumOfErrors As Integer = 0
            Dim sErrString As String = ""
            Dim issues As New List(Of String)

            ' Covers the constants of both the mapped roles and the task custom field slots.
            For Each info As PropertyInfo In SettingProperties().Where(Function(p) p.Name.EndsWith("FieldId"))
                ' Strips 2 letters from names ending in "_FieldId" and 7 from the rest:
                ' "TaskField2_FieldId" gives "TaskField2_Field", and "WbsElementFieldId" gives
                ' "WbsElement".
                Dim fieldName As String = CallByName(Me, info.Name.Substring(0, info.Name.Length - If(info.Name.EndsWith("_FieldId"), 2, 7)), CallType.Get)
                ' Only a non-zero constant whose name is CBNAVAL is reported, which includes a
                ' constant set before any Project application was known. The message names
                ' "TaskField2" for "TaskField2_FieldId".
                If CLng(info.GetValue(Me)) <> 0 AndAlso fieldName = CBNAVAL Then issues.Add($"The field mapped for {info.Name.Replace("_FieldId", "").Replace("FieldId", "")} is not a task field of this schedule.")
            Next

            ' Numbers the issues from 1, one per line: "1) ..." then "2) ...", each ending with
            ' vbNewLine.
            For Each issue As String In issues
                iNumOfErrors += 1
                sErrString &= iNumOfErrors & ") " & issue & vbNewLine
            Next
            ' "" when nothing was found, which is the value a caller tests to allow the export.
            Return sErrString
        End Function

    End Class
End Namespace
