' Stand-in for Microsoft Project's task objects (Task, Tasks, TaskDependencies, TaskDependency, SplitParts, SplitPart):
' a task keeps what is set on it and reads it back as Project shows it. A date that is not set reads "NA". Outline
' parent, children, number and summary follow from the rows' outline levels; a summary task's dates come from its
' subtasks. Setting Start keeps the duration, setting Duration or Finish moves the other over the task's calendar.
' No scheduling (links do not move tasks).
Imports System.Globalization

Namespace Microsoft.Office.Interop.MSProject

    ''' <summary>
    ''' Every ID, outline number, parent, child list and summary flag is worked out again on each
    ''' read from the project's shared Rows list, so inserting or removing a row renumbers the later
    ''' tasks at once. Links live in the project's Dependencies list and are filtered for each task
    ''' on every read.
    ''' </summary>
    Public Class Task
        Friend ReadOnly Project As Project
        Friend ReadOnly IsProjectSummary As Boolean
        Private ReadOnly _fields As New Dictionary(Of PjField, Object)
        Private ReadOnly _dates As New Dictionary(Of String, Date)
        Private _start As Date
        Private _finish As Date
        Private _duration As Double
        Private _outlineLevel As Integer = 1
        Private _constraintType As PjConstraint = PjConstraint.pjASAP
        Private _milestone As Boolean?
        Private _baselineDuration As Object

        Public Property Name As String = ""
        Public Property UniqueID As Integer
        Public Property Guid As String = System.Guid.NewGuid().ToString().ToUpperInvariant()
        Public Property Active As Boolean = True
        Public Property LinkedFields As Boolean
        ''' <summary>
        ''' TotalSlack is only what was last assigned, 0 by default, where Project computes it from
        ''' the schedule.
        ''' </summary>
        Public Property TotalSlack As Object = 0
        Public Property PhysicalPercentComplete As Object = 0
        ''' <summary>The name of the task's own calendar; "None" when it uses the project's.</summary>
        Public Property Calendar As String = "None"

        Friend Sub New(owner As Project, uniqueId As Integer, Optional projectSummary As Boolean = False)
            Project = owner
            Me.UniqueID = uniqueId
            IsProjectSummary = projectSummary
            If projectSummary Then _outlineLevel = 0
        End Sub

        Private ReadOnly Property Rows As List(Of Task)
            Get
                Return Project.Rows
            End Get
        End Property

        Public ReadOnly Property ID As Integer
            Get
                Return If(IsProjectSummary, 0, Rows.IndexOf(Me) + 1)
            End Get
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return ID
            End Get
        End Property

        ''' <summary>The project the task belongs to.</summary>
        Public ReadOnly Property Parent As Project
            Get
                Return Project
            End Get
        End Property

#Region "Outline"
        Public Property OutlineLevel As Integer
            Get
                Return _outlineLevel
            End Get
            Set(value As Integer)
                ' Any level from 1 up is taken as given, even more than one below the row above,
                ' which Project does not allow.
                If Not IsProjectSummary Then _outlineLevel = Math.Max(1, value)
            End Set
        End Property

        Public Sub OutlineIndent()
            OutlineLevel += 1
        End Sub

        ''' <summary>Expands the task in the view; here it is only noted in SubtasksShown.</summary>
        Public Sub OutlineShowSubTasks()
            SubtasksShown = True
        End Sub

        ''' <summary>Whether the task's outline was expanded (OutlineShowSubTasks called).</summary>
        Public Property SubtasksShown As Boolean

        Public ReadOnly Property OutlineParent As Task
            Get
                If IsProjectSummary Then Return Nothing
                For i As Integer = Rows.IndexOf(Me) - 1 To 0 Step -1
                    If Rows(i) IsNot Nothing AndAlso Rows(i).OutlineLevel < OutlineLevel Then Return Rows(i)
                Next
                Return Project.ProjectSummaryTask
            End Get
        End Property

        Public ReadOnly Property OutlineChildren As Tasks
            Get
                Dim children As New List(Of Task)
                For i As Integer = If(IsProjectSummary, 0, Rows.IndexOf(Me) + 1) To Rows.Count - 1
                    Dim t As Task = Rows(i)
                    If t Is Nothing Then Continue For
                    If t.OutlineLevel <= OutlineLevel Then Exit For
                    If t.OutlineParent Is Me Then children.Add(t)
                Next
                Return New Tasks(Project, children)
            End Get
        End Property

        Public ReadOnly Property Summary As Boolean
            Get
                For i As Integer = If(IsProjectSummary, 0, Rows.IndexOf(Me) + 1) To Rows.Count - 1
                    If Rows(i) IsNot Nothing Then Return Rows(i).OutlineLevel > OutlineLevel
                Next
                Return False
            End Get
        End Property

        Public ReadOnly Property OutlineNumber As String
            Get
                If IsProjectSummary Then Return "0"
                Dim up As Task = OutlineParent
                Dim position As Integer = up.OutlineChildren.Rows.IndexOf(Me) + 1
                Return If(up.IsProjectSummary, "", up.OutlineNumber & ".") & position
            End Get
        End Property
#End Region

#Region "Dates and durations"
        Friend ReadOnly Property Cal As Calendar
            Get
                If Calendar <> "None" Then
                    For Each c As Calendar In Project.BaseCalendars
                        If c.Name = Calendar Then Return c
                    Next
                End If
                Return Project.Calendar
            End Get
        End Property

        Private Function ChildDates(read As Func(Of Task, Object)) As List(Of Date)
            Dim result As New List(Of Date)
            For Each t As Task In OutlineChildren
                Dim value As Object = read(t)
                If IsDate(value) Then result.Add(CDate(value))
            Next
            Return result
        End Function

        Public Property Start As Object
            Get
                If Summary Then Return ChildDates(Function(t) t.Start).Min()
                If IsProjectSummary Then Return Project.ProjectStart
                Return _start
            End Get
            Set(value As Object)
                ' On a summary task the value is only stored, and the getter keeps returning the
                ' subtasks' earliest start, whereas Project moves the subtasks. ConstraintType is
                ' also left as it was, whereas Project gives an auto-scheduled task a Start No
                ' Earlier Than constraint when its start is entered.
                _start = CDate(value)
                _finish = Cal.AddWorkMinutes(_start, _duration)
            End Set
        End Property

        Public Property Finish As Object
            Get
                If Summary Then Return ChildDates(Function(t) t.Finish).Max()
                If IsProjectSummary Then Return Project.ProjectStart
                Return _finish
            End Get
            Set(value As Object)
                _finish = CDate(value)
                _duration = Cal.WorkMinutes(_start, _finish)
            End Set
        End Property

        ''' <summary>Working minutes.</summary>
        Public Property Duration As Object
            Get
                If Summary Then Return Cal.WorkMinutes(CDate(Start), CDate(Finish))
                Return CInt(Math.Round(_duration))
            End Get
            Set(value As Object)
                _duration = CDbl(value)
                _finish = Cal.AddWorkMinutes(_start, _duration)
            End Set
        End Property

        ''' <summary>Reads a stored date, else (for a summary) the subtasks' earliest or latest, else "NA".</summary>
        Private Function GetDate(key As String, Optional rollUp As Func(Of Task, Object) = Nothing, Optional latest As Boolean = False, Optional allNeeded As Boolean = False) As Object
            If _dates.ContainsKey(key) Then Return _dates(key)
            If rollUp IsNot Nothing AndAlso Summary Then
                Dim found As List(Of Date) = ChildDates(rollUp)
                If found.Count > 0 AndAlso (Not allNeeded OrElse found.Count = OutlineChildren.Count) Then Return If(latest, found.Max(), found.Min())
            End If
            Return "NA"
        End Function

        ''' <summary>Stores a date; "NA", "" or Nothing clears it.</summary>
        Private Sub SetDate(key As String, value As Object)
            If value Is Nothing OrElse Not IsDate(value) Then
                _dates.Remove(key)
            Else
                _dates(key) = CDate(value)
            End If
        End Sub

        Public Property ActualStart As Object
            Get
                Return GetDate("ActualStart", Function(t) t.ActualStart)
            End Get
            Set(value As Object)
                SetDate("ActualStart", value)
                If IsDate(value) Then Start = value
            End Set
        End Property

        Public Property ActualFinish As Object
            Get
                Return GetDate("ActualFinish", Function(t) t.ActualFinish, True, True)
            End Get
            Set(value As Object)
                SetDate("ActualFinish", value)
                If IsDate(value) Then Finish = value
            End Set
        End Property

        Public Property BaselineStart As Object
            Get
                Return GetDate("BaselineStart", Function(t) t.BaselineStart)
            End Get
            Set(value As Object)
                SetDate("BaselineStart", value)
            End Set
        End Property

        Public Property BaselineFinish As Object
            Get
                Return GetDate("BaselineFinish", Function(t) t.BaselineFinish, True)
            End Get
            Set(value As Object)
                SetDate("BaselineFinish", value)
            End Set
        End Property

        ''' <summary>Working minutes; when never set, the working time between the baseline dates (0 without them).</summary>
        Public Property BaselineDuration As Object
            Get
                If _baselineDuration IsNot Nothing Then Return _baselineDuration
                If IsDate(BaselineStart) AndAlso IsDate(BaselineFinish) Then Return Cal.WorkMinutes(CDate(BaselineStart), CDate(BaselineFinish))
                Return 0
            End Get
            Set(value As Object)
                _baselineDuration = CInt(value)
            End Set
        End Property

        Public Property Deadline As Object
            Get
                Return GetDate("Deadline")
            End Get
            Set(value As Object)
                SetDate("Deadline", value)
            End Set
        End Property

        Public Property ConstraintDate As Object
            Get
                Return GetDate("ConstraintDate")
            End Get
            Set(value As Object)
                SetDate("ConstraintDate", value)
            End Set
        End Property

        ''' <summary>Setting As Soon As Possible clears the constraint date.</summary>
        Public Property ConstraintType As PjConstraint
            Get
                Return _constraintType
            End Get
            Set(value As PjConstraint)
                _constraintType = value
                If value = PjConstraint.pjASAP Then SetDate("ConstraintDate", Nothing)
            End Set
        End Property

        ''' <summary>As set; when never set, a non-summary task of zero duration.</summary>
        Public Property Milestone As Boolean
            Get
                If _milestone.HasValue Then Return _milestone.Value
                Return Not Summary AndAlso CInt(Duration) = 0
            End Get
            Set(value As Boolean)
                _milestone = value
            End Set
        End Property

        ''' <summary>The task is never split here: one part from Start to Finish.</summary>
        Public ReadOnly Property SplitParts As SplitParts
            Get
                Dim parts As New SplitParts
                parts.Parts.Add(New SplitPart With {.Start = Start, .Finish = Finish})
                Return parts
            End Get
        End Property
#End Region

#Region "Links"
        Public ReadOnly Property TaskDependencies As TaskDependencies
            Get
                Return New TaskDependencies(Me)
            End Get
        End Property

        Private Function LinkText(useUniqueID As Boolean, predecessors As Boolean) As String
            Dim parts As New List(Of String)
            For Each link As TaskDependency In Project.Dependencies
                Dim other As Task = If(predecessors, If(link.To Is Me, link.From, Nothing), If(link.From Is Me, link.To, Nothing))
                If other Is Nothing Then Continue For
                Dim text As String = CStr(If(useUniqueID, other.UniqueID, other.ID))
                If link.Type <> PjTaskLinkType.pjFinishToStart OrElse link.Lag <> 0 Then
                    text &= {"FF", "FS", "SF", "SS"}(CInt(link.Type))
                    If link.Lag <> 0 Then text &= If(link.Lag > 0, "+", "-") & FieldNames.FormatDuration(Math.Abs(link.Lag), Project.HoursPerDay)
                End If
                parts.Add(text)
            Next
            Return String.Join(",", parts)
        End Function

        Public ReadOnly Property Predecessors As String
            Get
                Return LinkText(False, True)
            End Get
        End Property

        Public ReadOnly Property Successors As String
            Get
                Return LinkText(False, False)
            End Get
        End Property

        Public ReadOnly Property UniqueIDPredecessors As String
            Get
                Return LinkText(True, True)
            End Get
        End Property

        Public ReadOnly Property UniqueIDSuccessors As String
            Get
                Return LinkText(True, False)
            End Get
        End Property
#End Region

#Region "Fields"
        Private Shared Function DateText(value As Object) As String
            ' Dates come out as .NET's current-culture date and time text, not in the date format
            ' set in Project.
            Return If(IsDate(value), CStr(CDate(value)), "NA")
        End Function

        ''' <summary>The field as Project shows it: "" for empty text, "0" for a number never set, "NA" for no date,
        ''' "No" for a flag never set.</summary>
        Public Function GetField(FieldID As PjField) As String
            Dim hpd As Double = Project.HoursPerDay
            Select Case FieldID
                Case PjField.pjTaskName : Return Name
                Case PjField.pjTaskID : Return CStr(ID)
                Case PjField.pjTaskUniqueID : Return CStr(UniqueID)
                Case PjField.pjTaskStart : Return DateText(Start)
                Case PjField.pjTaskFinish : Return DateText(Finish)
                Case PjField.pjTaskActualStart : Return DateText(ActualStart)
                Case PjField.pjTaskActualFinish : Return DateText(ActualFinish)
                Case PjField.pjTaskBaselineStart : Return DateText(BaselineStart)
                Case PjField.pjTaskBaselineFinish : Return DateText(BaselineFinish)
                Case PjField.pjTaskDeadline : Return DateText(Deadline)
                Case PjField.pjTaskConstraintDate : Return DateText(ConstraintDate)
                Case PjField.pjTaskDuration : Return FieldNames.FormatDuration(CDbl(Duration), hpd)
                Case PjField.pjTaskBaselineDuration : Return FieldNames.FormatDuration(CDbl(BaselineDuration), hpd)
                Case PjField.pjTaskTotalSlack : Return FieldNames.FormatDuration(CDbl(TotalSlack), hpd)
                Case PjField.pjTaskConstraintType : Return CStr(CInt(ConstraintType))
                Case PjField.pjTaskMilestone : Return If(Milestone, "Yes", "No")
                Case PjField.pjTaskSummary : Return If(Summary, "Yes", "No")
                Case PjField.pjTaskActive : Return If(Active, "Yes", "No")
                Case PjField.pjTaskPhysicalPercentComplete : Return CStr(PhysicalPercentComplete)
                Case PjField.pjTaskPredecessors : Return Predecessors
                Case PjField.pjTaskSuccessors : Return Successors
                Case PjField.pjTaskCalendar : Return Calendar
            End Select
            Dim stored As Object = Nothing
            Dim isSet As Boolean = _fields.TryGetValue(FieldID, stored)
            Select Case FieldNames.Kind(FieldID)
                Case FieldNames.FieldKind.Number : Return If(isSet, CStr(stored), "0")
                Case FieldNames.FieldKind.Flag : Return If(isSet AndAlso CBool(stored), "Yes", "No")
                Case FieldNames.FieldKind.DateKind : Return If(isSet, DateText(stored), "NA")
                Case FieldNames.FieldKind.DurationKind : Return FieldNames.FormatDuration(If(isSet, CDbl(stored), 0), hpd)
                Case Else : Return If(isSet, CStr(stored), "")
            End Select
        End Function

        ''' <summary>Sets the field from its text; a number field refuses text that is not a number.</summary>
        Public Sub SetField(FieldID As PjField, Value As String)
            Select Case FieldID
                Case PjField.pjTaskName : Name = Value : Return
                Case PjField.pjTaskStart : Start = Value : Return
                Case PjField.pjTaskFinish : Finish = Value : Return
                Case PjField.pjTaskActualStart : ActualStart = Value : Return
                Case PjField.pjTaskActualFinish : ActualFinish = Value : Return
                Case PjField.pjTaskBaselineStart : BaselineStart = Value : Return
                Case PjField.pjTaskBaselineFinish : BaselineFinish = Value : Return
                Case PjField.pjTaskDeadline : Deadline = Value : Return
                Case PjField.pjTaskConstraintDate : ConstraintDate = Value : Return
                Case PjField.pjTaskDuration : Duration = FieldNames.ParseDuration(Value, Project.HoursPerDay) : Return
                Case PjField.pjTaskBaselineDuration : BaselineDuration = FieldNames.ParseDuration(Value, Project.HoursPerDay) : Return
                Case PjField.pjTaskMilestone : Milestone = FieldNames.ParseFlag(Value) : Return
                Case PjField.pjTaskActive : Active = FieldNames.ParseFlag(Value) : Return
                Case PjField.pjTaskPhysicalPercentComplete : PhysicalPercentComplete = CInt(Value) : Return
                Case PjField.pjTaskCalendar : Calendar = Value : Return
                ' Project accepts predecessor and successor text through SetField and makes the
                ' links from it, but this stub refuses those two fields along with ID, Unique ID
                ' and Summary.
                Case PjField.pjTaskID, PjField.pjTaskUniqueID, PjField.pjTaskSummary, PjField.pjTaskPredecessors, PjField.pjTaskSuccessors
                    Throw New ArgumentException("The field " & FieldNames.FieldName(FieldID) & " cannot be set.")
            End Select
            Select Case FieldNames.Kind(FieldID)
                Case FieldNames.FieldKind.Number
                    If String.IsNullOrEmpty(Value) Then _fields.Remove(FieldID) Else _fields(FieldID) = Double.Parse(Value, NumberStyles.Float, CultureInfo.CurrentCulture)
                Case FieldNames.FieldKind.Flag : _fields(FieldID) = FieldNames.ParseFlag(Value)
                Case FieldNames.FieldKind.DateKind
                    If IsDate(Value) Then _fields(FieldID) = CDate(Value) Else _fields.Remove(FieldID)
                Case FieldNames.FieldKind.DurationKind : _fields(FieldID) = FieldNames.ParseDuration(Value, Project.HoursPerDay)
                Case Else : _fields(FieldID) = If(Value, "")
            End Select
        End Sub
#End Region

    End Class

    ''' <summary>Rows of tasks, 1-based by position (the task ID for a project's own list); a blank row is Nothing.</summary>
    Public Class Tasks
        Implements IEnumerable
        Friend ReadOnly Project As Project
        Friend ReadOnly Rows As List(Of Task)

        Friend Sub New(owner As Project, rows As List(Of Task))
            Project = owner
            Me.Rows = rows
        End Sub

        ''' <summary>By position.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Task
            Get
                Dim position As Integer = CInt(Index)
                If position < 1 OrElse position > Rows.Count Then Throw New ArgumentException("The argument value is not valid: no row " & position & ".")
                Return Rows(position - 1)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Rows.Count
            End Get
        End Property

        Public Function UniqueID(Index As Integer) As Task
            For Each t As Task In Project.Rows
                If t IsNot Nothing AndAlso t.UniqueID = Index Then Return t
            Next
            Throw New ArgumentException("The argument value is not valid: no task with Unique ID " & Index & ".")
        End Function

        ''' <summary>Adds a task (at the end, or before the row Before) with the next Unique ID, starting at the project
        ''' start with a duration of one day.</summary>
        Public Function Add(Optional Name As Object = Nothing, Optional Before As Object = Nothing) As Task
            Dim added As New Task(Project, Project.NextUniqueID()) With {.Name = If(Name Is Nothing, "", CStr(Name))}
            Insert(added, Before)
            added.Start = Project.ProjectStart
            added.Duration = Project.HoursPerDay * 60
            Return added
        End Function

        ''' <summary>Adds a blank row (read back as Nothing), at the end or before the row Before.</summary>
        Public Sub AddBlankRow(Optional Before As Object = Nothing)
            Insert(Nothing, Before)
        End Sub

        Private Sub Insert(row As Task, Before As Object)
            If Before Is Nothing Then Project.Rows.Add(row) Else Project.Rows.Insert(CInt(Before) - 1, row)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Rows.ToList().GetEnumerator()
        End Function
    End Class

    Public Class TaskDependency
        Public Property From As Task
        Public Property [To] As Task
        Public Property Type As PjTaskLinkType = PjTaskLinkType.pjFinishToStart
        ''' <summary>Working minutes.</summary>
        Public Property Lag As Integer
    End Class

    ''' <summary>The links of one task, both those it is the successor of and those it is the predecessor of.</summary>
    Public Class TaskDependencies
        Implements IEnumerable
        Private ReadOnly _owner As Task

        Friend Sub New(owner As Task)
            _owner = owner
        End Sub

        Private ReadOnly Property Links As List(Of TaskDependency)
            Get
                Return _owner.Project.Dependencies.Where(Function(d) d.From Is _owner OrElse d.To Is _owner).ToList()
            End Get
        End Property

        ''' <summary>Links From (the predecessor) to this task.</summary>
        Public Function Add(From As Task, Optional Type As PjTaskLinkType = PjTaskLinkType.pjFinishToStart, Optional Lag As Object = 0) As TaskDependency
            Dim link As New TaskDependency With {.From = From, .To = _owner, .Type = Type, .Lag = CInt(Lag)}
            _owner.Project.Dependencies.Add(link)
            Return link
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Links.GetEnumerator()
        End Function
    End Class

    Public Class SplitPart
        Public Property Start As Object
        Public Property Finish As Object
    End Class

    ''' <summary>The working parts of a task, 1-based; a task never split has one part.</summary>
    Public Class SplitParts
        Friend ReadOnly Parts As New List(Of SplitPart)

        Default Public ReadOnly Property Item(Index As Integer) As SplitPart
            Get
                Return Parts(Index - 1)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Parts.Count
            End Get
        End Property
    End Class

End Namespace
