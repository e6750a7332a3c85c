' Describes one Microsoft Project task field: its numeric ID, short name, display name and two
' sort keys, all serialized through data contracts. The constructor looks the field up in a
' shared, lazily built sort map. This places standard fields first and custom fields in grouped
' ranges, while unmapped fields sort by their own ID. CustomSortID starts equal to SortID and is
' the only property that raises change notification, so bound views see changes to it while SortID
' keeps the default order. Equality and hashing depend on FieldID alone.
Imports Microsoft.Office.Interop
Imports System.Runtime.Serialization
Imports System.ComponentModel

Namespace Core
<DataContract(Name:="ProjFieldData")>
Public Class ProjFieldData
    Inherits ObservableObject

    ''' <summary>
    ''' Backing store for CustomSortID; it starts at zero, which matters for the first assignment in
    ''' the constructor.
    ''' </summary>
    Private _customSortID As Long

    ''' <summary>
    ''' Fills the identity fields, then derives both sort keys. For example, pjTaskText3 is in
    ''' SortMap, giving SortID 102 and CustomSortID 102, while a field absent from the map uses its
    ''' FieldID for both.
    ''' </summary>
    Public Sub New(fieldID As Long, fieldName As String, fieldDisplayName As String)
        Me.FieldID = fieldID
        Me.FieldName = fieldName
        Me.FieldDisplayName = fieldDisplayName

        ' Casting the Long back to PjField only serves the lookup; the first constructor call also
        ' triggers building the shared map.
        If SortMap.ContainsKey(CType(Me.FieldID, MSProject.PjField)) Then
            Me.SortID = SortMap(CType(Me.FieldID, MSProject.PjField))
        Else
            Me.SortID = Me.FieldID
        End If
        ' Going through the property raises PropertyChanged only when SortID differs from the
        ' starting zero. pjTaskActualCost, ranked 0, raises nothing, although nothing is
        ' subscribed yet in a fresh object anyway.
        Me.CustomSortID = Me.SortID

    End Sub

    ''' <summary>
    ''' Rebuilds the display name the same way ProjFieldDataList creates it, as FieldName followed
    ''' by the text from Common.GetFieldDisplayText. The setter raises no PropertyChanged, so bound
    ''' views do not pick up the new value on their own.
    ''' </summary>
    Public Sub RefreshDisplayName(projectApp As MSProject.Application)
        FieldDisplayName = FieldName + MVVM.Model.Common.GetFieldDisplayText(projectApp, FieldID)
    End Sub


    ''' <summary>
    ''' Two instances are equal when their FieldIDs match, whatever their names or sort keys; any
    ''' object that is not a ProjFieldData, including Nothing, is unequal.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim compareProjFieldData As ProjFieldData = TryCast(obj, ProjFieldData)
        If compareProjFieldData Is Nothing Then
            Return False
        Else
            Return Me.FieldID = compareProjFieldData.FieldID
        End If

    End Function

    ''' <summary>
    ''' Hashes FieldID only, matching Equals, so instances behave consistently as dictionary keys
    ''' and with Distinct or Contains.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Me.FieldID.GetHashCode()
    End Function

#Region "Data Members"
    ''' <summary>
    ''' The DataMember orders 1 to 5 fix the element order in serialized output.
    ''' DataContractSerializer does not run the constructor, so on reading, SortID and CustomSortID
    ''' come from the stored data rather than from SortMap.
    ''' </summary>
    <DataMember(Name:="FieldID", Order:=1)>
    Public Property FieldID() As Long
        Get
            Return _FieldID
        End Get
        Set(ByVal value As Long)
            _FieldID = value
        End Set
    End Property
    Private _FieldID As Long

    <DataMember(Name:="FieldName", Order:=2)>
    Public Property FieldName() As String
        Get
            Return _FieldName
        End Get
        Set(ByVal value As String)
            _FieldName = value
        End Set
    End Property
    Private _FieldName As String

    <DataMember(Name:="FieldDisplayName", Order:=3)>
    Public Property FieldDisplayName() As String
        Get
            Return _FieldDisplayName
        End Get
        Set(ByVal value As String)
            _FieldDisplayName = value
        End Set
    End Property
    Private _FieldDisplayName As String

    ''' <summary>
    ''' Default ordering key: the SortMap rank, or FieldID for unmapped fields. Its setter raises no
    ''' change notification.
    ''' </summary>
    <DataMember(Name:="SortID", Order:=4)>
    Public Property SortID() As Long
        Get
            Return _SortID
        End Get
        Set(ByVal value As Long)
            _SortID = value
        End Set
    End Property
    Private _SortID As Long

    ''' <summary>
    ''' Second ordering key, seeded from SortID in the constructor; it is the only property here
    ''' that notifies.
    ''' </summary>
    <DataMember(Name:="CustomSortID", Order:=5)>
    Public Property CustomSortID() As Long
        Get
            Return _customSortID
        End Get
        Set(ByVal value As Long)
            ' The equality guard skips notification when the value is unchanged, for example when
            ' setting 102 on a field already at 102.
            If _customSortID <> value Then
                _customSortID = value
                OnPropertyChanged()
            End If
        End Set
    End Property


    ''' <summary>
    ''' Shared by every instance and built once, on the first read of SortMap.
    ''' </summary>
    Private Shared _sortMap As Dictionary(Of MSProject.PjField, UShort)
    ''' <summary>
    ''' Ranks the standard task fields 0 to 28 in alphabetical order of their names. Custom fields
    ''' follow in blocks: Text from 100, Number from 200, Cost from 300, Date from 400, Duration
    ''' from 500, Flag from 600, OutlineCode from 700, and the hyperlink and contact fields from
    ''' 800. The gaps keep each group together regardless of the enum's own numeric values.
    ''' </summary>
    Public Shared ReadOnly Property SortMap() As Dictionary(Of MSProject.PjField, UShort)
        Get
            ' Built on first access; Dictionary.Add throws on a repeated key, so each field may
            ' appear only once in this table.
            If _sortMap Is Nothing Then
                _sortMap = New Dictionary(Of MSProject.PjField, UShort)

                '' Build Dictionary from Current Sort Logic
                _sortMap.Add(MSProject.PjField.pjTaskActualCost, 0)
                _sortMap.Add(MSProject.PjField.pjTaskActualDuration, 1)
                _sortMap.Add(MSProject.PjField.pjTaskActualFinish, 2)
                _sortMap.Add(MSProject.PjField.pjTaskActualStart, 3)
                _sortMap.Add(MSProject.PjField.pjTaskBaselineCost, 4)
                _sortMap.Add(MSProject.PjField.pjTaskBaselineDuration, 5)
                _sortMap.Add(MSProject.PjField.pjTaskBaselineFinish, 6)
                _sortMap.Add(MSProject.PjField.pjTaskBaselineStart, 7)
                _sortMap.Add(MSProject.PjField.pjTaskConstraintDate, 8)
                _sortMap.Add(MSProject.PjField.pjTaskConstraintType, 9)
                _sortMap.Add(MSProject.PjField.pjTaskCost, 10)
                _sortMap.Add(MSProject.PjField.pjTaskDeadline, 11)
                _sortMap.Add(MSProject.PjField.pjTaskDuration, 12)
                _sortMap.Add(MSProject.PjField.pjTaskFinish, 13)
                _sortMap.Add(MSProject.PjField.pjTaskFreeSlack, 14)
                _sortMap.Add(MSProject.PjField.pjTaskID, 15)
                _sortMap.Add(MSProject.PjField.pjTaskMilestone, 16)
                _sortMap.Add(MSProject.PjField.pjTaskName, 17)
                _sortMap.Add(MSProject.PjField.pjTaskNotes, 18)
                _sortMap.Add(MSProject.PjField.pjTaskPercentComplete, 19)
                _sortMap.Add(MSProject.PjField.pjTaskPredecessors, 20)
                _sortMap.Add(MSProject.PjField.pjTaskPriority, 21)
                _sortMap.Add(MSProject.PjField.pjTaskResourceNames, 22)
                _sortMap.Add(MSProject.PjField.pjTaskStart, 23)
                _sortMap.Add(MSProject.PjField.pjTaskSuccessors, 24)
                _sortMap.Add(MSProject.PjField.pjTaskTotalSlack, 25)
                _sortMap.Add(MSProject.PjField.pjTaskType, 26)
                _sortMap.Add(MSProject.PjField.pjTaskWBS, 27)
                _sortMap.Add(MSProject.PjField.pjTaskWork, 28)
                ' Text fields rank 100 to 129 in numeric order, so Text2 (101) sorts before Text10
                ' (109), unlike a plain name sort.
                _sortMap.Add(MSProject.PjField.pjTaskText1, 100)
                _sortMap.Add(MSProject.PjField.pjTaskText2, 101)
                _sortMap.Add(MSProject.PjField.pjTaskText3, 102)
                _sortMap.Add(MSProject.PjField.pjTaskText4, 103)
                _sortMap.Add(MSProject.PjField.pjTaskText5, 104)
                _sortMap.Add(MSProject.PjField.pjTaskText6, 105)
                _sortMap.Add(MSProject.PjField.pjTaskText7, 106)
                _sortMap.Add(MSProject.PjField.pjTaskText8, 107)
                _sortMap.Add(MSProject.PjField.pjTaskText9, 108)
                _sortMap.Add(MSProject.PjField.pjTaskText10, 109)
                _sortMap.Add(MSProject.PjField.pjTaskText11, 110)
                _sortMap.Add(MSProject.PjField.pjTaskText12, 111)
                _sortMap.Add(MSProject.PjField.pjTaskText13, 112)
                _sortMap.Add(MSProject.PjField.pjTaskText14, 113)
                _sortMap.Add(MSProject.PjField.pjTaskText15, 114)
                _sortMap.Add(MSProject.PjField.pjTaskText16, 115)
                _sortMap.Add(MSProject.PjField.pjTaskText17, 116)
                _sortMap.Add(MSProject.PjField.pjTaskText18, 117)
                _sortMap.Add(MSProject.PjField.pjTaskText19, 118)
                _sortMap.Add(MSProject.PjField.pjTaskText20, 119)
                _sortMap.Add(MSProject.PjField.pjTaskText21, 120)
                _sortMap.Add(MSProject.PjField.pjTaskText22, 121)
                _sortMap.Add(MSProject.PjField.pjTaskText23, 122)
                _sortMap.Add(MSProject.PjField.pjTaskText24, 123)
                _sortMap.Add(MSProject.PjField.pjTaskText25, 124)
                _sortMap.Add(MSProject.PjField.pjTaskText26, 125)
                _sortMap.Add(MSProject.PjField.pjTaskText27, 126)
                _sortMap.Add(MSProject.PjField.pjTaskText28, 127)
                _sortMap.Add(MSProject.PjField.pjTaskText29, 128)
                _sortMap.Add(MSProject.PjField.pjTaskText30, 129)
                ' Number fields take 200 to 219, and each later block likewise keeps numeric order
                ' within its own hundred.
                _sortMap.Add(MSProject.PjField.pjTaskNumber1, 200)
                _sortMap.Add(MSProject.PjField.pjTaskNumber2, 201)
                _sortMap.Add(MSProject.PjField.pjTaskNumber3, 202)
                _sortMap.Add(MSProject.PjField.pjTaskNumber4, 203)
                _sortMap.Add(MSProject.PjField.pjTaskNumber5, 204)
                _sortMap.Add(MSProject.PjField.pjTaskNumber6, 205)
                _sortMap.Add(MSProject.PjField.pjTaskNumber7, 206)
                _sortMap.Add(MSProject.PjField.pjTaskNumber8, 207)
                _sortMap.Add(MSProject.PjField.pjTaskNumber9, 208)
                _sortMap.Add(MSProject.PjField.pjTaskNumber10, 209)
                _sortMap.Add(MSProject.PjField.pjTaskNumber11, 210)
                _sortMap.Add(MSProject.PjField.pjTaskNumber12, 211)
                _sortMap.Add(MSProject.PjField.pjTaskNumber13, 212)
                _sortMap.Add(MSProject.PjField.pjTaskNumber14, 213)
                _sortMap.Add(MSProject.PjField.pjTaskNumber15, 214)
                _sortMap.Add(MSProject.PjField.pjTaskNumber16, 215)
                _sortMap.Add(MSProject.PjField.pjTaskNumber17, 216)
                _sortMap.Add(MSProject.PjField.pjTaskNumber18, 217)
                _sortMap.Add(MSProject.PjField.pjTaskNumber19, 218)
                _sortMap.Add(MSProject.PjField.pjTaskNumber20, 219)
                _sortMap.Add(MSProject.PjField.pjTaskCost1, 300)
                _sortMap.Add(MSProject.PjField.pjTaskCost2, 301)
                _sortMap.Add(MSProject.PjField.pjTaskCost3, 302)
                _sortMap.Add(MSProject.PjField.pjTaskCost4, 303)
                _sortMap.Add(MSProject.PjField.pjTaskCost5, 304)
                _sortMap.Add(MSProject.PjField.pjTaskCost6, 305)
                _sortMap.Add(MSProject.PjField.pjTaskCost7, 306)
                _sortMap.Add(MSProject.PjField.pjTaskCost8, 307)
                _sortMap.Add(MSProject.PjField.pjTaskCost9, 308)
                _sortMap.Add(MSProject.PjField.pjTaskCost10, 309)
                _sortMap.Add(MSProject.PjField.pjTaskDate1, 400)
                _sortMap.Add(MSProject.PjField.pjTaskDate2, 401)
                _sortMap.Add(MSProject.PjField.pjTaskDate3, 402)
                _sortMap.Add(MSProject.PjField.pjTaskDate4, 403)
                _sortMap.Add(MSProject.PjField.pjTaskDate5, 404)
                _sortMap.Add(MSProject.PjField.pjTaskDate6, 405)
                _sortMap.Add(MSProject.PjField.pjTaskDate7, 406)
                _sortMap.Add(MSProject.PjField.pjTaskDate8, 407)
                _sortMap.Add(MSProject.PjField.pjTaskDate9, 408)
                _sortMap.Add(MSProject.PjField.pjTaskDate10, 409)
                _sortMap.Add(MSProject.PjField.pjTaskDuration1, 500)
                _sortMap.Add(MSProject.PjField.pjTaskDuration2, 501)
                _sortMap.Add(MSProject.PjField.pjTaskDuration3, 502)
                _sortMap.Add(MSProject.PjField.pjTaskDuration4, 503)
                _sortMap.Add(MSProject.PjField.pjTaskDuration5, 504)
                _sortMap.Add(MSProject.PjField.pjTaskDuration6, 505)
                _sortMap.Add(MSProject.PjField.pjTaskDuration7, 506)
                _sortMap.Add(MSProject.PjField.pjTaskDuration8, 507)
                _sortMap.Add(MSProject.PjField.pjTaskDuration9, 508)
                _sortMap.Add(MSProject.PjField.pjTaskDuration10, 509)
                _sortMap.Add(MSProject.PjField.pjTaskFlag1, 600)
                _sortMap.Add(MSProject.PjField.pjTaskFlag2, 601)
                _sortMap.Add(MSProject.PjField.pjTaskFlag3, 602)
                _sortMap.Add(MSProject.PjField.pjTaskFlag4, 603)
                _sortMap.Add(MSProject.PjField.pjTaskFlag5, 604)
                _sortMap.Add(MSProject.PjField.pjTaskFlag6, 605)
                _sortMap.Add(MSProject.PjField.pjTaskFlag7, 606)
                _sortMap.Add(MSProject.PjField.pjTaskFlag8, 607)
                _sortMap.Add(MSProject.PjField.pjTaskFlag9, 608)
                _sortMap.Add(MSProject.PjField.pjTaskFlag10, 609)
                _sortMap.Add(MSProject.PjField.pjTaskFlag11, 610)
                _sortMap.Add(MSProject.PjField.pjTaskFlag12, 611)
                _sortMap.Add(MSProject.PjField.pjTaskFlag13, 612)
                _sortMap.Add(MSProject.PjField.pjTaskFlag14, 613)
                _sortMap.Add(MSProject.PjField.pjTaskFlag15, 614)
                _sortMap.Add(MSProject.PjField.pjTaskFlag16, 615)
                _sortMap.Add(MSProject.PjField.pjTaskFlag17, 616)
                _sortMap.Add(MSProject.PjField.pjTaskFlag18, 617)
                _sortMap.Add(MSProject.PjField.pjTaskFlag19, 618)
                _sortMap.Add(MSProject.PjField.pjTaskFlag20, 619)
                _sortMap.Add(MSProject.PjField.pjTaskOutlineCode1, 700)
                _sortMap.Add(MSProject.PjField.pjTaskOutlineCode2, 701)
                _sortMap.Add(MSProject.PjField.pjTaskOutlineCode3, 702)
                _sortMap.Add(MSProject.PjField.pjTaskOutlineCode4, 703)
                _sortMap.Add(MSProject.PjField.pjTaskOutlineCode5, 704)
                _sortMap.Add(MSProject.PjField.pjTaskOutlineCode6, 705)
                _sortMap.Add(MSProject.PjField.pjTaskOutlineCode7, 706)
                _sortMap.Add(MSProject.PjField.pjTaskOutlineCode8, 707)
                _sortMap.Add(MSProject.PjField.pjTaskOutlineCode9, 708)
                _sortMap.Add(MSProject.PjField.pjTaskOutlineCode10, 709)
                ' Hyperlink and contact fields close the table at 800 to 803, so they sort after
                ' every other mapped field.
                _sortMap.Add(MSProject.PjField.pjTaskHyperlink, 800)
                _sortMap.Add(MSProject.PjField.pjTaskHyperlinkAddress, 801)
                _sortMap.Add(MSProject.PjField.pjTaskHyperlinkSubAddress, 802)
                _sortMap.Add(MSProject.PjField.pjTaskContact, 803)
            End If
            ' Later calls return this same dictionary instance, so any change made to it affects
            ' every later constructor call.
            Return _sortMap
        End Get
    End Property

#End Region


End Class
End Namespace
