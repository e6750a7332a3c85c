Imports System.IO
Imports System.IO.Compression
Imports Newtonsoft.Json.Linq

''' <summary>
''' The IPMDAR export run through IpmdarModel.ExportAll on stand-in schedules, and the rules its
''' records rest on.
''' </summary>
Public Class IpmdarExportTests

    ''' <summary>Phase (1) over Design (2), a blank row and Build (3); milestone Done (4) at the top.</summary>
    Private Shared Function PlanWithPhase(ByRef app As Application) As Project
        Dim prj As Project = NewSchedule(app)
        ' The tasks get unique IDs 1 to 4 in the order they are added; the blank row takes none,
        ' which is why Build is 3.
        prj.Tasks.Add("Phase")
        prj.Tasks.Add("Design").OutlineIndent()
        prj.Tasks.AddBlankRow()
        prj.Tasks.Add("Build").OutlineLevel = 2
        prj.Tasks.Add("Done").Duration = 0
        ' Build follows Design start-to-start with no lag; Done follows Build through the default
        ' link type, which is exported as FINISH_TO_START.
        prj.Tasks.UniqueID(3).TaskDependencies.Add(prj.Tasks.UniqueID(2), PjTaskLinkType.pjStartToStart, 0)
        prj.Tasks.UniqueID(4).TaskDependencies.Add(prj.Tasks.UniqueID(3))
        Return prj
    End Function

    <Fact>
    Public Sub ExportAll_WritesTheDatasetFilesAndTheirZip()
        Dim app As Application = Nothing
        Dim prj As Project = PlanWithPhase(app)
        ' Design is a planning package with no EVT field mapped, which raises the PLANNING_PACKAGE
        ' warning seen in the validation test.
        prj.Tasks.UniqueID(2).SetField(PjField.pjTaskText2, "PLANNING_PACKAGE") ' with no EVT field mapped
        prj.Tasks.UniqueID(3).SetField(PjField.pjTaskText2, "ACTIVITY")
        Dim settings As New IpmdarSettings("Test") With {.ContractName = "Alpha", .PlanningLevelFieldId = PjField.pjTaskText2}
        Dim model As New IpmdarModel
        Dim folder As String = NewFolder()

        ' With the last argument False, the validation warning is the result; the same export with
        ' that argument True reports success and the folder.
        Assert.Equal("WARNING: The process identified minor validation issues.", model.ExportAll(settings, #3/6/2026#, True, True, folder, False))
        Assert.Equal("SUCCESS: Export completed successfully! Your files are located in: " & folder, model.ExportAll(settings, #3/6/2026#, True, True, folder, True))

        Dim tasks As JArray = JArray.Parse(File.ReadAllText(Path.Combine(folder, "Tasks.json")))
        ' The blank row yields no record, and the records follow the schedule order.
        Assert.Equal("Phase|Design|Build|Done", String.Join("|", tasks.Select(Function(t) CStr(t("Name")))))
        Assert.Equal("PLANNING_PACKAGE", tasks(1)("TaskPlanningLevelID").ToString())
        Assert.Equal("Alpha", JObject.Parse(File.ReadAllText(Path.Combine(folder, "DatasetMetadata.json")))("ContractName").ToString())
        Assert.Equal("IPMDAR_SCHEDULE_PERFORMANCE_DATASET/1.0", File.ReadAllText(Path.Combine(folder, "FileType.txt")))
        Dim zipPath As String = Directory.GetFiles(folder, "*.zip").Single()
        Using zip As ZipArchive = ZipFile.OpenRead(zipPath)
            ' The zip must hold exactly the other files of the folder, matched by file name; both
            ' sides are sorted because entry order is not part of the check.
            Assert.Equal(Directory.GetFiles(folder).Where(Function(f) f <> zipPath).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(n) n),
                         zip.Entries.Select(Function(e) e.Name).OrderBy(Function(n) n))
        End Using
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub TaskRecords_OneSetPerTaskWithLinksOutlineConstraintsAndCustomFields()
        Dim app As Application = Nothing
        Dim prj As Project = PlanWithPhase(app)
        prj.Tasks.UniqueID(3).ConstraintType = PjConstraint.pjSNET
        prj.Tasks.UniqueID(3).ConstraintDate = #3/4/2026#
        prj.Tasks.UniqueID(4).Deadline = #3/20/2026#
        prj.Tasks.UniqueID(2).SetField(PjField.pjTaskText1, "CC-1")
        Dim settings As New IpmdarSettings("Test") With {.DurationInDays = True, .TaskField1_FieldId = PjField.pjTaskText1, .TaskField1_Name = "Cost Code"}

        Dim records = Export(New IpmdarModel, settings)

        ' Phase is a SUMMARY because tasks sit below it, Done is a MILESTONE because its duration
        ' is zero, and the rest are ACTIVITY.
        Assert.Equal("1|Phase|SUMMARY;2|Design|ACTIVITY;3|Build|ACTIVITY;4|Done|MILESTONE", Rows(records("Tasks.json"), "ID", "Name", "TaskTypeID"))
        Assert.Equal("1|Standard|2026-03-02|2026-03-02;2|Standard|2026-03-02|2026-03-02;3|Standard|2026-03-02|2026-03-02;4|Standard|2026-03-02|2026-03-02",
                     Rows(records("TaskScheduleData.json"), "TaskID", "CalendarID", "CurrentStartDate", "CurrentFinishDate"))
        ' In days, one day counts 480 minutes (600 minutes gives 1.25 in the schedule data test),
        ' so Design's duration exports as 1.
        Assert.Equal(1D, records("TaskScheduleData.json")(1).CurrentDuration)
        ' Without subprojects, the IDs in the relationship records are the tasks' unique IDs.
        Assert.Equal("2|3|START_TO_START;3|4|FINISH_TO_START", Rows(records("TaskRelationships.json"), "PredecessorTaskID", "SuccessorTaskID", "TaskRelationshipTypeID"))
        ' OutlineRootTaskID is the top-level ancestor, or the task itself at the top: Design and
        ' Build get 1 and Done gets 4; a top-level task has no ParentTaskID.
        Assert.Equal("1|-|1;2|1|1;3|1|1;4|-|4", Rows(records("TaskOutlineStructure.json"), "TaskID", "ParentTaskID", "OutlineRootTaskID"))
        ' The deadline becomes a constraint row of its own with type DEADLINE, and tasks with
        ' neither a set constraint nor a deadline give no row.
        Assert.Equal("3|START_NO_EARLIER_THAN|2026-03-04;4|DEADLINE|2026-03-20", Rows(records("TaskConstraints.json"), "TaskID", "TaskConstraintTypeID", "ConstraintDate"))
        ' TaskField1 is exported as FIELD_01 under its configured name.
        Assert.Equal("FIELD_01|Cost Code", Rows(records("TaskCustomFieldDefinitions.json"), "CustomFieldID", "Name"))
        ' Each task gets one value row per defined field, even when the task leaves the field
        ' empty.
        Assert.Equal("1|FIELD_01|-;2|FIELD_01|CC-1;3|FIELD_01|-;4|FIELD_01|-", Rows(records("TaskCustomFieldValues.json"), "TaskID", "CustomFieldID", "Value"))
    End Sub

    <Fact>
    Public Sub ConstraintAndLinkTypes_GetTheirExportCodes()
        Dim app As Application = Nothing
        Dim prj As Project = NewSchedule(app)
        For Each type As PjConstraint In {PjConstraint.pjMSO, PjConstraint.pjMFO, PjConstraint.pjSNET, PjConstraint.pjSNLT, PjConstraint.pjFNET, PjConstraint.pjFNLT, PjConstraint.pjALAP}
            Dim t As Task = prj.Tasks.Add(type.ToString())
            t.ConstraintType = type
            ' The 5 PM time is dropped: only the date part reaches the constraint records, and the
            ' ALAP task gets no date.
            If type <> PjConstraint.pjALAP Then t.ConstraintDate = #3/9/2026 5:00:00 PM#
        Next
        prj.Tasks.Add("Due").Deadline = #3/13/2026#
        Dim linkTypes As PjTaskLinkType() = {PjTaskLinkType.pjFinishToStart, PjTaskLinkType.pjStartToStart, PjTaskLinkType.pjFinishToFinish, PjTaskLinkType.pjStartToFinish}
        For i As Integer = 0 To 3
            ' Task 1 becomes the predecessor of tasks 2 to 5, each with the next link type in the
            ' list.
            prj.Tasks.UniqueID(i + 2).TaskDependencies.Add(prj.Tasks.UniqueID(1), linkTypes(i), 0)
        Next

        Dim records = Export(New IpmdarModel, New IpmdarSettings("Test"))

        Assert.Equal("1|MUST_START_ON|2026-03-09;2|MUST_FINISH_ON|2026-03-09;3|START_NO_EARLIER_THAN|2026-03-09;4|START_NO_LATER_THAN|2026-03-09;" &
                     "5|FINISH_NO_EARLIER_THAN|2026-03-09;6|FINISH_NO_LATER_THAN|2026-03-09;7|AS_LATE_AS_POSSIBLE|-;8|DEADLINE|2026-03-13",
                     Rows(records("TaskConstraints.json"), "TaskID", "TaskConstraintTypeID", "ConstraintDate"))
        Assert.Equal("1|2|FINISH_TO_START;1|3|START_TO_START;1|4|FINISH_TO_FINISH;1|5|START_TO_FINISH",
                     Rows(records("TaskRelationships.json"), "PredecessorTaskID", "SuccessorTaskID", "TaskRelationshipTypeID"))
    End Sub

    <Fact>
    Public Sub ScheduleData_DurationsInDaysOrHours_BaselineOnlyWithBaseline()
        Dim app As Application = Nothing
        Dim prj As Project = NewSchedule(app)
        prj.BaseCalendars.Add("Night")
        Dim t As Task = prj.Tasks.Add("A")
        ' Durations are in minutes: 600, 960 and 1200 give 1.25, 2 and 2.5 at 480 minutes a day,
        ' or 10, 16 and 20 hours.
        t.Duration = 600
        t.TotalSlack = 960
        t.BaselineStart = #3/2/2026 8:00:00 AM#
        t.BaselineFinish = #3/4/2026 5:00:00 PM#
        t.BaselineDuration = 1200
        t.ActualStart = #3/2/2026 8:00:00 AM#
        t.PhysicalPercentComplete = 40
        ' B keeps its own calendar name and has no baseline, actual or progress values.
        prj.Tasks.Add("B").Calendar = "Night"

        ' Both unit settings are exported from the same schedule, so only the durations may differ
        ' between the passes.
        For Each inDays As Boolean In {True, False}
            Dim records = Export(New IpmdarModel, New IpmdarSettings("Test") With {.DurationInDays = inDays})
            Dim data = records("TaskScheduleData.json")
            Assert.Equal(If(inDays, {1.25D, 2D, 2.5D}, {10D, 16D, 20D}), {data(0).CurrentDuration, data(0).TotalFloatDuration, data(0).BaselineDuration})
            Assert.Equal("1|Standard|2026-03-02|2026-03-04|2026-03-02|-|40;2|Night|-|-|-|-|0",
                         Rows(data, "TaskID", "CalendarID", "BaselineStartDate", "BaselineFinishDate", "ActualStartDate", "ActualFinishDate", "PhysicalPercentComplete"))
            ' A task with no baseline exports a null BaselineDuration, not zero.
            Assert.Null(data(1).BaselineDuration)
        Next
    End Sub

    <Fact>
    Public Sub Subprojects_KeyEveryRecordByGuid()
        Dim app As Application = Nothing
        Dim prj As Project = PlanWithPhase(app)
        ' Adding a subproject switches every task ID in the records to the task's GUID.
        prj.Subprojects.Add(New Project("Sub.mpp"))

        Dim records = Export(New IpmdarModel, New IpmdarSettings("Test"))

        Dim g As Func(Of Integer, String) = Function(uid) prj.Tasks.UniqueID(uid).Guid
        Assert.Equal($"{g(2)}|{g(3)};{g(3)}|{g(4)}", Rows(records("TaskRelationships.json"), "PredecessorTaskID", "SuccessorTaskID"))
    End Sub

    <Fact>
    Public Sub InactiveTasks_AreLeftOutAndNotLinkedOrParented()
        Dim app As Application = Nothing
        Dim prj As Project = PlanWithPhase(app)
        For Each uid As Integer In {1, 2, 4}
            ' Only Build stays active, so it must appear without a parent and without either of
            ' its links.
            prj.Tasks.UniqueID(uid).Active = False ' Build alone: its parent and both its link partners are left out.
        Next

        Dim records = Export(New IpmdarModel, New IpmdarSettings("Test"))

        Assert.Equal("3", Rows(records("Tasks.json"), "ID"))
        Assert.Equal("3|-", Rows(records("TaskOutlineStructure.json"), "TaskID", "ParentTaskID"))
        Assert.Empty(records("TaskRelationships.json"))
    End Sub

    <Fact>
    Public Sub MappedFields_TranslatedByLookupTablesAndEvtRules()
        Dim app As Application = Nothing
        Dim prj As Project = NewSchedule(app)
        ' The value lists map the stored codes "CM" and "A" to the labels that the export writes.
        app.CustomFieldValueListAdd(PjField.pjTaskText2, "CM", "CONTRACTUAL_MILESTONE")
        app.CustomFieldValueListAdd(PjField.pjTaskText4, "A", "ALPHA")
        ' Row 1 uses listed codes, row 2 uses codes missing from the lists, and row 3 leaves the
        ' work package, grade and EVT fields empty apart from "PP".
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
        ' The value lists are read only for the fields whose UseLookup flag is set, keyed by field
        ' name.
        settings.LoadSettingsFromSchedule(app) ' reads the value lists of the fields that use them

        Assert.Equal({"Text2", "Text4"}, settings.DictLookupFieldTables.Keys)
        Dim records = Export(New IpmdarModel, settings)

        ' Text3 uses no lookup, so its text is kept.
        Assert.Equal("CONTRACTUAL_MILESTONE|WP-7|FIXED_X_Y|25/75;-|WP-8|OTHER_DISCRETE|BCWP Entry;CONTRACTUAL_MILESTONE|-|-|-",
                     Rows(records("Tasks.json"), "TaskSubtypeID", "WorkPackageID", "EarnedValueTechniqueID", "OtherEarnedValueTechnique"))
        ' Grade "A" becomes ALPHA through its list, and the unlisted "Z" and the empty value both
        ' export empty.
        Assert.Equal("ALPHA;-;-", Rows(records("TaskCustomFieldValues.json"), "Value"))
    End Sub

    <Fact>
    Public Sub EvtField_WithLookup_GivesTechniqueAndDetailFromTheLabel()
        Dim app As Application = Nothing
        Dim prj As Project = NewSchedule(app)
        ' The stored codes differ from the technique names, so the techniques can only come from
        ' the labels.
        app.CustomFieldValueListAdd(PjField.pjTaskText5, "2", "25/75")
        app.CustomFieldValueListAdd(PjField.pjTaskText5, "B", "BE")
        prj.Tasks.Add("T").SetField(PjField.pjTaskText5, "2")
        prj.Tasks.Add("U").SetField(PjField.pjTaskText5, "B")
        Dim settings As New IpmdarSettings("Test") With {.EarnedValueTechniqueFieldId = PjField.pjTaskText5, .EarnedValueTechnique_UseLookup = True}
        settings.LoadSettingsFromSchedule(app)

        Dim records = Export(New IpmdarModel, settings)

        ' Translation works on the looked-up labels: "2" becomes "25/75" and then FIXED_X_Y, and
        ' "B" becomes "BE" and then OTHER_DISCRETE.
        Assert.Equal("FIXED_X_Y|25/75;OTHER_DISCRETE|BCWP Entry", Rows(records("Tasks.json"), "EarnedValueTechniqueID", "OtherEarnedValueTechnique"))
    End Sub

    <Fact>
    Public Sub Validation_CollectsTaskAndScheduleErrorsInMasterList()
        Dim app As Application = Nothing
        Dim prj As Project = NewSchedule(app)
        ' Each row holds a subtype, a planning level and an EVT: an unknown subtype, a missing
        ' planning level, a planning package not on PP, and an ACTIVITY on PP that raises no task
        ' error.
        Dim fields As String()() = {New String() {"BOGUS", "WORK_PACKAGE", "PC"}, New String() {"", "", "PC"}, New String() {"", "PLANNING_PACKAGE", "PC"}, New String() {"", "ACTIVITY", "PP"}}
        For Each row As String() In fields
            Dim t As Task = prj.Tasks.Add("T")
            t.SetField(PjField.pjTaskText1, row(0))
            t.SetField(PjField.pjTaskText2, row(1))
            t.SetField(PjField.pjTaskText3, row(2))
        Next
        ' Task 4 gets an actual finish without an actual start, and only a baseline start, which
        ' gives the two schedule data findings.
        prj.Tasks.UniqueID(4).ActualFinish = #3/3/2026 5:00:00 PM#
        prj.Tasks.UniqueID(4).BaselineStart = #3/2/2026 8:00:00 AM#
        Dim settings As New IpmdarSettings("Test") With {.TaskSubtypeFieldId = PjField.pjTaskText1, .PlanningLevelFieldId = PjField.pjTaskText2, .EarnedValueTechniqueFieldId = PjField.pjTaskText3}
        Dim model As New IpmdarModel

        Export(model, settings)

        ' The list must hold exactly these five entries in this order, each matched by the start
        ' of its line, since some descriptions run on past what is checked.
        Assert.Equal({"ERROR|Tasks.json|[UID 1] Invalid Task Subtype",
                      "ERROR|Tasks.json|[UID 2] Invalid Task Planning Level - Tasks with type 'ACTIVITY' must have",
                      "WARNING|Tasks.json|[UID 3] Task Planning Level is 'PLANNING_PACKAGE' with EVT not equal to 'PP'",
                      "ERROR|TaskScheduleData.json|[UID 4] Task has an Actual Finish but no Actual Start.",
                      "WARNING|TaskScheduleData.json|[UID 4] Task has only one of Baseline Start and Baseline Finish."},
                     model.MasterErrorList.Select(Function(e) $"{e.Severity}|{e.RelatedFileName}|{e.Description}"),
                     New PrefixComparer)
    End Sub

    ''' <summary>Matches an error line by the start of its message: the actual line starts with the expected one.</summary>
    Private Class PrefixComparer
        Implements IEqualityComparer(Of String)
        Public Function Equals1(expected As String, actual As String) As Boolean Implements IEqualityComparer(Of String).Equals
            ' An entry matches when the actual line begins with the expected text.
            Return actual.StartsWith(expected)
        End Function
        Public Function GetHashCode1(obj As String) As Integer Implements IEqualityComparer(Of String).GetHashCode
            ' A constant hash lets no hash-based grouping split strings that the prefix match in
            ' Equals1 treats as equal.
            Return 0
        End Function
    End Class
End Class
