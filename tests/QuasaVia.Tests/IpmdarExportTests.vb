''' <summary>
''' The IPMDAR export's task records, gathered from stand-in schedules, and the rules they rest on.
''' </summary>
Public Class IpmdarExportTests

    ''' <summary>Phase (1) over Design (2), a blank row and Build (3); milestone Done (4) at the top.</summary>
    Private Shared Function PlanWithPhase(ByRef app As Application) As Project
        Dim prj As Project = NewSchedule(app)
        prj.Tasks.Add("Phase")
        prj.Tasks.Add("Design").OutlineIndent()
        prj.Tasks.AddBlankRow()
        prj.Tasks.Add("Build").OutlineLevel = 2
        prj.Tasks.Add("Done").Duration = 0
        prj.Tasks.UniqueID(3).TaskDependencies.Add(prj.Tasks.UniqueID(2), PjTaskLinkType.pjStartToStart, 0)
        prj.Tasks.UniqueID(4).TaskDependencies.Add(prj.Tasks.UniqueID(3))
        Return prj
    End Function

    <Fact>
    Public Sub TaskRecords_OneSetPerTaskWithLinksOutlineConstraintsAndCustomFields()
        Dim app As Application = Nothing
        Dim prj As Project = PlanWithPhase(app)
        prj.Tasks.UniqueID(3).ConstraintType = PjConstraint.pjSNET
        prj.Tasks.UniqueID(3).ConstraintDate = #3/4/2026#
        prj.Tasks.UniqueID(4).Deadline = #3/20/2026#
        prj.Tasks.UniqueID(2).SetField(PjField.pjTaskText1, "CC-1")
        Dim settings As New IpmdarSettings("Test") With {.DurationInDays = True, .TaskField1_FieldId = PjField.pjTaskText1, .TaskField1_Name = "Cost Code"}
        Dim model As New IpmdarModel

        Dim records = GatherTasks(model, settings, prj, prj.Tasks)

        Assert.Equal({"Tasks.json", "TaskScheduleData.json", "TaskRelationships.json", "TaskOutlineStructure.json",
                      "TaskConstraints.json", "TaskCustomFieldDefinitions.json", "TaskCustomFieldValues.json"}, records.Keys)
        Assert.Equal("1|Phase|SUMMARY;2|Design|ACTIVITY;3|Build|ACTIVITY;4|Done|MILESTONE", Rows(records("Tasks.json"), "ID", "Name", "TaskTypeID"))
        Assert.Equal("1|Standard|2026-03-02|2026-03-02;2|Standard|2026-03-02|2026-03-02;3|Standard|2026-03-02|2026-03-02;4|Standard|2026-03-02|2026-03-02",
                     Rows(records("TaskScheduleData.json"), "TaskID", "CalendarID", "CurrentStartDate", "CurrentFinishDate"))
        Assert.Equal(1D, records("TaskScheduleData.json")(1).CurrentDuration)
        Assert.Equal("2|3|START_TO_START;3|4|FINISH_TO_START", Rows(records("TaskRelationships.json"), "PredecessorTaskID", "SuccessorTaskID", "TaskRelationshipTypeID"))
        Assert.Equal("1|-|1;2|1|1;3|1|1;4|-|4", Rows(records("TaskOutlineStructure.json"), "TaskID", "ParentTaskID", "OutlineRootTaskID"))
        Assert.Equal("3|START_NO_EARLIER_THAN|2026-03-04;4|DEADLINE|2026-03-20", Rows(records("TaskConstraints.json"), "TaskID", "TaskConstraintTypeID", "ConstraintDate"))
        Assert.Equal("FIELD_01|Cost Code", Rows(records("TaskCustomFieldDefinitions.json"), "CustomFieldID", "Name"))
        Assert.Equal("1|FIELD_01|-;2|FIELD_01|CC-1;3|FIELD_01|-;4|FIELD_01|-", Rows(records("TaskCustomFieldValues.json"), "TaskID", "CustomFieldID", "Value"))
    End Sub

    <Fact>
    Public Sub ConstraintAndLinkTypes_GetTheirExportCodes()
        Dim app As Application = Nothing
        Dim prj As Project = NewSchedule(app)
        Dim t As Task = prj.Tasks.Add("A")
        Dim expected As New Dictionary(Of PjConstraint, String) From {
            {PjConstraint.pjMSO, "MUST_START_ON|2026-03-09"}, {PjConstraint.pjMFO, "MUST_FINISH_ON|2026-03-09"},
            {PjConstraint.pjSNET, "START_NO_EARLIER_THAN|2026-03-09"}, {PjConstraint.pjSNLT, "START_NO_LATER_THAN|2026-03-09"},
            {PjConstraint.pjFNET, "FINISH_NO_EARLIER_THAN|2026-03-09"}, {PjConstraint.pjFNLT, "FINISH_NO_LATER_THAN|2026-03-09"},
            {PjConstraint.pjALAP, "AS_LATE_AS_POSSIBLE|-"}, {PjConstraint.pjASAP, "DEADLINE|2026-03-13"}}
        t.Deadline = #3/13/2026#
        For Each pair In expected
            t.ConstraintType = pair.Key
            If pair.Key <> PjConstraint.pjASAP Then t.ConstraintDate = #3/9/2026 5:00:00 PM#
            Dim constraint As New IpmdarTaskConstraints
            constraint.Gather(t, False)
            Assert.Equal("1|" & pair.Value, Rows({constraint}, "TaskID", "TaskConstraintTypeID", "ConstraintDate"))
        Next

        Dim succ As Task = prj.Tasks.Add("B")
        For Each pair In New Dictionary(Of PjTaskLinkType, String) From {
                {PjTaskLinkType.pjFinishToStart, "FINISH_TO_START"}, {PjTaskLinkType.pjStartToStart, "START_TO_START"},
                {PjTaskLinkType.pjFinishToFinish, "FINISH_TO_FINISH"}, {PjTaskLinkType.pjStartToFinish, "START_TO_FINISH"}}
            Dim link As New IpmdarTaskRelationships
            link.Gather(succ.TaskDependencies.Add(t, pair.Key, 0), False)
            Assert.Equal("1|2|" & pair.Value, Rows({link}, "PredecessorTaskID", "SuccessorTaskID", "TaskRelationshipTypeID"))
        Next
    End Sub

    <Fact>
    Public Sub ScheduleData_DurationsInDaysOrHours_BaselineOnlyWithBaseline()
        Dim app As Application = Nothing
        Dim prj As Project = NewSchedule(app)
        prj.BaseCalendars.Add("Night")
        Dim t As Task = prj.Tasks.Add("A")
        t.Duration = 600
        t.TotalSlack = 960
        t.BaselineStart = #3/2/2026 8:00:00 AM#
        t.BaselineFinish = #3/4/2026 5:00:00 PM#
        t.BaselineDuration = 1200
        t.ActualStart = #3/2/2026 8:00:00 AM#
        t.PhysicalPercentComplete = 40
        Dim bare As Task = prj.Tasks.Add("B")
        bare.Calendar = "Night"
        Dim settings As New IpmdarSettings("Test")

        For Each inDays As Boolean In {True, False}
            Dim data As New IpmdarTaskScheduleData
            data.Gather(settings, t, "Standard", inDays, False)
            Assert.Equal(If(inDays, {1.25D, 2D, 2.5D}, {10D, 16D, 20D}), {data.CurrentDuration, data.TotalFloatDuration, data.BaselineDuration.Value})
            Assert.Equal("1|Standard|2026-03-02|2026-03-04|2026-03-02|-|40", Rows({data}, "TaskID", "CalendarID", "BaselineStartDate", "BaselineFinishDate", "ActualStartDate", "ActualFinishDate", "PhysicalPercentComplete"))
        Next
        Dim other As New IpmdarTaskScheduleData
        other.Gather(settings, bare, "Standard", True, False)
        Assert.Equal("Night", other.CalendarID)
        Assert.Null(other.BaselineDuration)
    End Sub

    <Fact>
    Public Sub Subprojects_KeyEveryRecordByGuid()
        Dim app As Application = Nothing
        Dim prj As Project = PlanWithPhase(app)
        prj.Subprojects.Add(New Project("Sub.mpp"))
        prj.Tasks.UniqueID(4).Deadline = #3/20/2026#
        prj.Tasks.UniqueID(2).SetField(PjField.pjTaskText1, "CC-1")
        Dim settings As New IpmdarSettings("Test") With {.TaskField1_FieldId = PjField.pjTaskText1, .TaskField1_Name = "Cost Code"}
        Dim g As Func(Of Integer, String) = Function(uid) prj.Tasks.UniqueID(uid).Guid

        Dim records = GatherTasks(New IpmdarModel, settings, prj, prj.Tasks)

        Assert.Equal(String.Join(";", g(1), g(2), g(3), g(4)), Rows(records("Tasks.json"), "ID"))
        Assert.Equal(String.Join(";", g(1), g(2), g(3), g(4)), Rows(records("TaskScheduleData.json"), "TaskID"))
        Assert.Equal($"{g(1)}|-|{g(1)};{g(2)}|{g(1)}|{g(1)};{g(3)}|{g(1)}|{g(1)};{g(4)}|-|{g(4)}", Rows(records("TaskOutlineStructure.json"), "TaskID", "ParentTaskID", "OutlineRootTaskID"))
        Assert.Equal($"{g(2)}|{g(3)};{g(3)}|{g(4)}", Rows(records("TaskRelationships.json"), "PredecessorTaskID", "SuccessorTaskID"))
        Assert.Equal(g(4), Rows(records("TaskConstraints.json"), "TaskID"))
        Assert.Equal($"{g(2)}|CC-1", Rows(records("TaskCustomFieldValues.json"), "TaskID", "Value").Split(";"c)(1))
    End Sub

    <Fact>
    Public Sub OnlyGatheredTasks_AreLinkedOrParented()
        Dim app As Application = Nothing
        Dim prj As Project = PlanWithPhase(app)
        app.SelectRow(4, False) ' Build alone: its parent and both its link partners are left out.

        Dim records = GatherTasks(New IpmdarModel, New IpmdarSettings("Test"), prj, app.ActiveSelection.Tasks)

        Assert.Equal("3", Rows(records("Tasks.json"), "ID"))
        Assert.Equal("3|-", Rows(records("TaskOutlineStructure.json"), "TaskID", "ParentTaskID"))
        Assert.Empty(records("TaskRelationships.json"))
    End Sub

    <Fact>
    Public Sub MappedFields_TranslatedByLookupTablesAndEvtRules()
        Dim app As Application = Nothing
        Dim prj As Project = NewSchedule(app)
        app.CustomFieldValueListAdd(PjField.pjTaskText2, "CM", "CONTRACTUAL_MILESTONE")
        app.CustomFieldValueListAdd(PjField.pjTaskText4, "A", "ALPHA")
        Dim values As String()() = {New String() {"CM", "WP-7", "A", "25/75"}, New String() {"XX", "WP-8", "Z", "BE"}, New String() {"CM", "", "", "PP"}}
        For Each row As String() In values
            Dim t As Task = prj.Tasks.Add("T")
            t.SetField(PjField.pjTaskText2, row(0))
            t.SetField(PjField.pjTaskText3, row(1))
            t.SetField(PjField.pjTaskText4, row(2))
            t.SetField(PjField.pjTaskText5, row(3))
        Next
        Dim settings As New IpmdarSettings("Test") With {
            .TaskSubtypeFieldId = PjField.pjTaskText2, .TaskSubtype_UseLookup = True,
            .WorkPackageIdFieldId = PjField.pjTaskText3,
            .EarnedValueTechniqueFieldId = PjField.pjTaskText5,
            .TaskField1_FieldId = PjField.pjTaskText4, .TaskField1_Name = "Grade", .TaskField1_UseLookup = True}
        settings.LoadSettingsFromSchedule(app) ' reads the value lists of the fields that use them

        Assert.Equal({"Text2", "Text4"}, settings.DictLookupFieldTables.Keys)
        Dim records = GatherTasks(New IpmdarModel, settings, prj, prj.Tasks)

        ' Text3 uses no lookup, so its text is kept.
        Assert.Equal("CONTRACTUAL_MILESTONE|WP-7|FIXED_X_Y|25/75;-|WP-8|OTHER_DISCRETE|BCWP Entry;CONTRACTUAL_MILESTONE|-|-|-",
                     Rows(records("Tasks.json"), "TaskSubtypeID", "WorkPackageID", "EarnedValueTechniqueID", "OtherEarnedValueTechnique"))
        Assert.Equal("ALPHA;-;-", Rows(records("TaskCustomFieldValues.json"), "Value"))
    End Sub

    <Fact>
    Public Sub Validation_CollectsTaskAndScheduleErrorsInMasterList()
        Dim app As Application = Nothing
        Dim prj As Project = NewSchedule(app)
        Dim fields As String()() = {New String() {"BOGUS", "WORK_PACKAGE", "PC"}, New String() {"", "", "PC"}, New String() {"", "PLANNING_PACKAGE", "PC"}, New String() {"", "ACTIVITY", "PP"}}
        For Each row As String() In fields
            Dim t As Task = prj.Tasks.Add("T")
            t.SetField(PjField.pjTaskText1, row(0))
            t.SetField(PjField.pjTaskText2, row(1))
            t.SetField(PjField.pjTaskText3, row(2))
        Next
        prj.Tasks.UniqueID(4).ActualFinish = #3/3/2026 5:00:00 PM#
        prj.Tasks.UniqueID(4).BaselineStart = #3/2/2026 8:00:00 AM#
        Dim settings As New IpmdarSettings("Test") With {.TaskSubtypeFieldId = PjField.pjTaskText1, .PlanningLevelFieldId = PjField.pjTaskText2, .EarnedValueTechniqueFieldId = PjField.pjTaskText3}
        Dim model As New IpmdarModel

        GatherTasks(model, settings, prj, prj.Tasks)

        Assert.Equal({"ERROR|Tasks.json|[UID 1] Invalid Task Subtype",
                      "ERROR|Tasks.json|[UID 2] Invalid Task Planning Level - Tasks with type 'ACTIVITY' must have",
                      "WARNING|Tasks.json|[UID 3] Task Planning Level is 'PLANNING_PACKAGE' with EVT not equal to 'PP'",
                      "ERROR|TaskScheduleData.json|[UID 4] Task has an Actual Finish but no Actual Start.",
                      "WARNING|TaskScheduleData.json|[UID 4] Task has only one of Baseline Start and Baseline Finish."},
                     model.MasterErrorList.Select(Function(e) $"{e.Severity}|{e.RelatedFileName}|{e.Description}"),
                     New PrefixComparer)
    End Sub

    ''' <summary>Matches an error line by the start of its message.</summary>
    Private Class PrefixComparer
        Implements IEqualityComparer(Of String)
        Public Function Equals1(x As String, y As String) As Boolean Implements IEqualityComparer(Of String).Equals
            Return y.StartsWith(x) OrElse x.StartsWith(y)
        End Function
        Public Function GetHashCode1(obj As String) As Integer Implements IEqualityComparer(Of String).GetHashCode
            Return 0
        End Function
    End Class
End Class
