' Checks a set of Microsoft Project tasks for a BCR against scheduling and earned-value rules,
' then writes those tasks to a CSV file. ValidateBcr runs per-task checks in a fixed order and
' hands summary tasks to FindSummaryLogicIssues, which gathers their descendants through
' GetSummaryDetailTasks; it then cross-checks package EVTs across all tasks, with every finding
' going through AddIssue into one list. ExportBcrCsv picks a folder, names the file after the
' project and the first task's BCR number, and writes one quoted row per active task, cleaned by
' EscapeChars. Both long-running methods report through ViewModel.UpdateProgress and poll a
' CancellationTokenSource, so ViewModel must be set before either is called, and ProjectApp before
' exporting.
Imports System.IO
Imports System.Text
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.MSProject
Imports QuasaVia.Core
Imports QuasaVia.MVVM.Model
Imports QuasaVia.MVVM.View
Imports QuasaVia.MVVM.ViewModel
Imports System.Threading
Namespace MVVM.Model
Public Class ExportBcrModel
    ''' <summary>
    ''' Caption for every message box the export shows.
    ''' </summary>
    Private Const TITLE As String = "Export BCR"
    ''' <summary>
    ''' Compared against the upper-cased task name, so a name containing "closed -" in any casing,
    ''' anywhere in the name, marks the task as closed.
    ''' </summary>
    Private Const CLOSED As String = "CLOSED -"
    ''' <summary>
    ''' Used to format the export's dates and, in EscapeChars, as literal text that is replaced with
    ''' "NA".
    ''' </summary>
    Private Const EXPDATEFMT As String = "yyyy-MM-dd"

    ''' <summary>
    ''' Set by ExportBcrCsv. It is True only after every row is written and the file is closed. It
    ''' is False on cancellation, when no folder is chosen, when the folder is invalid, or when the
    ''' file cannot be opened.
    ''' </summary>
    Public Property ShowSuccess As Boolean
    ''' <summary>
    ''' Full path of the written CSV, assigned only when an export completes.
    ''' </summary>
    Public Property ExportLocation As String
    Public Property ViewWindow As ExportBcrView
    Public Property ViewModel As ExportBcrViewModel
    ''' <summary>
    ''' Supplies the active project's path, name, calendar and task collection during export;
    ''' validation reaches the project through the add-in's host application instead.
    ''' </summary>
    Public Property ProjectApp As MSProject.Application
    ''' <summary>
    ''' Returns the issues found for tasks in scope, or Nothing when cancellation is seen at any
    ''' check point, so callers must tell Nothing apart from an empty list. allTasks is used only in
    ''' the package-wide EVT pass at the end.
    ''' </summary>
    Public Function ValidateBcr(tasksInScope As List(Of TaskData), allTasks As List(Of TaskData),
                                settingsProfile As SettingsProfile, cancelToken As CancellationTokenSource) As List(Of BcrLogicIssue)
        Dim listIssues As New List(Of BcrLogicIssue)
        Dim summaryPackages As New Dictionary(Of String, Dictionary(Of TaskData, String))

        ' An empty or missing scope returns an empty list before any progress is reported.
        If tasksInScope Is Nothing OrElse tasksInScope.Count = 0 Then
            Return listIssues
        End If

        Dim taskIssues As New List(Of BcrLogicIssue)
        Dim itemsProcessed As Integer = 0
        Dim itemsTotal As Integer = tasksInScope.Count
        ' Distinct non-empty package IDs seen in scope; only these packages are examined by the
        ' cross-check over allTasks.
        Dim wpsInScope As New List(Of String)
        ' FindSummaryLogicIssues fills this with every descendant of each summary already checked.
        ' A detail task listed here skips the missing-EVT check at the end of the loop, which only
        ' works when its summary comes earlier in tasksInScope.
        Dim processedSumms As New List(Of TaskData)

        ' Checks run in a fixed order and most end with Continue For, so a task usually records
        ' only its first error. Warnings, the summary/detail EVT clash and the missing Base WBS
        ' setting let the later checks still run.
        For Each task In tasksInScope
            itemsProcessed += 1

            ViewModel.UpdateProgress(itemsProcessed, itemsTotal, "Validating BCR activities - UID: " & task.UID)

            If cancelToken.IsCancellationRequested Then
                Return Nothing
            End If

            ' A malformed package is rejected before it is added to wpsInScope, so it never takes
            ' part in the package cross-check.
            If Not String.IsNullOrEmpty(task.WorkPackage) AndAlso
               (task.WorkPackage.Any(AddressOf Char.IsWhiteSpace) _
                Or task.WorkPackage.Contains(",") Or task.WorkPackage.Contains("'")) Then
                AddIssue(taskIssues, task, $"Package ID ""{task.WorkPackage}"" cannot contain spaces, commas, or apostrophes.")
                Continue For
            End If

            ' The package is recorded before the remaining checks, so it still joins the
            ' cross-check even if its task fails a later rule.
            If Not String.IsNullOrEmpty(task.WorkPackage) Then
                If Not wpsInScope.Contains(task.WorkPackage) Then
                    wpsInScope.Add(task.WorkPackage)
                End If
            End If

            If Not String.IsNullOrWhiteSpace(task.EVT) AndAlso String.IsNullOrEmpty(task.WorkPackage) Then
                AddIssue(taskIssues, task, "Task has EVT but no Package defined.")
                Continue For
            End If

            If String.IsNullOrWhiteSpace(task.ControlAccount) Then
                AddIssue(taskIssues, task, "Activity does not have a Control Account assigned.")
                Continue For
            End If

            If task.BaselineStart Is Nothing Then
                AddIssue(taskIssues, task, "Invalid Baseline Start.")
                Continue For
            End If

            If task.BaselineFinish Is Nothing Then
                AddIssue(taskIssues, task, "Invalid Baseline Finish.")
                Continue For
            End If

            ' DateDiff counts minutes from finish to start, so it is positive only when the start
            ' is later. A 09:00 start with an 08:00 finish on the same day gives 60 and is
            ' reported; equal dates give 0 and pass.
            If task.BaselineStart IsNot Nothing AndAlso task.BaselineFinish IsNot Nothing AndAlso
               DateDiff(DateInterval.Minute, task.BaselineFinish.Value, task.BaselineStart.Value) > 0 Then
                AddIssue(taskIssues, task, "Baseline Start must be prior to Baseline Finish.")
                Continue For
            End If

            ' And and AndAlso share precedence and evaluate left to right, so this means a detail
            ' task with a nonzero baseline duration and no package. An Exemption of "0" or empty
            ' does not excuse it.
            If task.BaselineDuration <> 0 And Not task.Summary AndAlso String.IsNullOrEmpty(task.WorkPackage) Then
                If task.Exemption = "0" OrElse task.Exemption = "" Then
                    AddIssue(taskIssues, task, "Task has a Baseline Duration without a Package or Exemption defined.")
                    Continue For
                End If
            End If

            If InStr(UCase(task.Name), CLOSED) > 0 Then
                ' A closed task needs both actual dates and a CAM %C of exactly the text "100";
                ' this is a string compare, not a numeric one.
                If task.ActualStart Is Nothing OrElse
                   task.ActualFinish Is Nothing OrElse
                   task.CamPercentComplete <> "100" Then
                    AddIssue(taskIssues, task, "Closed task with no Actual Start, Actual Finish, or CAM %C < 100.")
                    Continue For
                End If
            End If

            ' The milestone ID/weight pairing is checked only for tasks without an EVT. "0" means
            ' unset, so both values must be "0" or neither may be.
            If String.IsNullOrEmpty(task.EVT) Then
                If task.MlsId <> "0" AndAlso task.MlsWeight = "0" Then
                    AddIssue(taskIssues, task, "Task is assigned a Milestone ID without a Milestone Weight.")
                    Continue For
                ElseIf task.MlsId = "0" AndAlso task.MlsWeight <> "0" Then
                    AddIssue(taskIssues, task, "Task is assigned a Milestone Weight without a Milestone ID.")
                    Continue For
                End If
            End If

            ' Milestones need a weight that IsValidDecimal accepts. The Base WBS rule in the
            ' ElseIf runs whenever the first branch does not fire.
            If task.IsMilestone And Not IsValidDecimal(task.MlsWeight) Then
                AddIssue(taskIssues, task, "Milestone Weight value cannot exceed 16 digits or 4 decimal places.")
                Continue For
            ElseIf Not String.IsNullOrEmpty(task.BaseWbs) AndAlso task.EVT <> "AE" Then
                AddIssue(taskIssues, task, "Activity must have an EVT of 'AE' if Base WBS provided.")
                Continue For
            End If

            ' This is only a warning, so checking continues. CDbl converts the milestone ID text
            ' so it can be compared with the numeric UID.
            If task.IsMilestone AndAlso CDbl(task.MlsId) <> task.UID Then
                AddIssue(taskIssues, task, "Milestone ID does not equal activity UID.", True)
            End If

            ' Every check in this block applies only to tasks that carry an EVT.
            If Not String.IsNullOrEmpty(task.EVT) Then
                ' The EVT must be a whole entry of this pipe-separated list.
                If Not ALLOWED_EVTs.Split("|"c).Contains(task.EVT) Then
                    AddIssue(taskIssues, task, "Activity with an unknown, invalid EVT.")
                    Continue For
                ElseIf task.IsMilestone Then
                    AddIssue(taskIssues, task, "Task cannot have both an EVT and Milestone ID/Weight.")
                    Continue For
                End If

                ' Each task that shares its name with another task in scope gets its own warning.
                If tasksInScope.Where(Function(t) t.Name = task.Name).Count > 1 Then
                    AddIssue(taskIssues, task, "Activity name is duplicated within this BCR #.", True)
                End If

                If Not task.Summary Then
                    If task.EVT = "MW" OrElse task.EVT = "MWPC" Then
                        AddIssue(taskIssues, task, "MW and MWPC EVTs must be summaries.")
                        Continue For
                    End If
                End If

                ' Any outline ancestor carrying an EVT clashes with this task's EVT. The task and
                ' each such ancestor are reported, and checking continues.
                Dim taskSumms As List(Of TaskData) = GetTaskSummariesWithEVTs(task, settingsProfile.EVTFieldID)

                If taskSumms IsNot Nothing AndAlso taskSumms.Count > 0 Then
                    AddIssue(taskIssues, task, "EVT cannot be identified at both the summary and detail level.")
                    For Each taskSumm In taskSumms
                        AddIssue(taskIssues, taskSumm, "EVT cannot be identified at both the summary and detail level.")
                    Next
                End If

                If task.EVT = "AE" Then
                    ' A BaseWbsFieldID of -1 means no field is configured. This is reported
                    ' without Continue For, so the task still goes on to the summary and package
                    ' checks.
                    If settingsProfile.BaseWbsFieldID = -1 Then
                        AddIssue(taskIssues, task, "Activity with 'AE' EVT must have a Base WBS field assigned in the settings.")
                    ElseIf String.IsNullOrEmpty(task.BaseWbs) Then
                        AddIssue(taskIssues, task, "Activity with 'AE' EVT must have a a value in the Base WBS field.")
                        Continue For
                    ElseIf task.BaseWbs = task.WorkPackage Then
                        AddIssue(taskIssues, task, "Base WBS on 'AE' EVTs cannot be itself.")
                        Continue For
                    End If
                End If
            End If

            ' Summary tasks get their detail-level rules checked, and their descendants are
            ' recorded in processedSumms.
            If task.Summary Then
                FindSummaryLogicIssues(taskIssues, task, processedSumms)
            End If

            ' A detail task with a package but no EVT is reported, unless it was already covered
            ' as a descendant of an earlier summary.
            If task.Summary = False AndAlso
               Not processedSumms.Any(Function(t) t.UID = task.UID) AndAlso
                Not String.IsNullOrEmpty(task.WorkPackage) AndAlso
               String.IsNullOrWhiteSpace(task.EVT) Then
                AddIssue(taskIssues, task, $"Package ID ""{task.WorkPackage}"" does not have an EVT assigned.")

            End If

        Next

        ' Second pass over every task, not just the scope. It groups tasks by package, for
        ' packages seen in scope, and keeps each task's EVT.
        For Each taskDt In allTasks

            If cancelToken.IsCancellationRequested Then
                Return Nothing
            End If

            If taskDt IsNot Nothing AndAlso wpsInScope.Contains(taskDt.WorkPackage) AndAlso
                Not String.IsNullOrEmpty(taskDt.WorkPackage) Then
                If Not summaryPackages.ContainsKey(taskDt.WorkPackage) Then
                    summaryPackages(taskDt.WorkPackage) = New Dictionary(Of TaskData, String)
                End If
                ' Entries are keyed by the TaskData, so setting the same key again keeps the last
                ' EVT.
                summaryPackages(taskDt.WorkPackage)(taskDt) = taskDt.EVT
            End If
        Next

        For Each wp In summaryPackages.Keys
            Dim evts As List(Of String) = summaryPackages(wp).Values.ToList
            Dim allEmpty As Boolean
            Dim nonBlankValues As New List(Of String)

            If cancelToken.IsCancellationRequested Then
                Return Nothing
            End If

            ' allEmpty really means "every value equals the first". Combined with an empty first
            ' value in the next check, it means no task in the package has an EVT. For example,
            ' EVTs "" and "" report every task, while "" and "A" report nothing here.
            allEmpty = evts.All(Function(value) value = evts(0))
            nonBlankValues = evts.Where(Function(value) Not String.IsNullOrEmpty(value)).ToList

            If allEmpty = True And String.IsNullOrEmpty(evts(0)) Then
                For Each task In summaryPackages(wp).Keys
                    AddIssue(taskIssues, task, $"Package ID ""{wp}"" does not have an EVT assigned.")
                Next
            End If

            ' More than one non-blank EVT flags every task in the package, even when the values
            ' are equal: "A", "A" is reported, while "A", "" is not.
            If nonBlankValues.Count > 1 Then
                For Each task In summaryPackages(wp).Keys
                    AddIssue(taskIssues, task, $"Package ID ""{wp}"" found multiple times with an EVT assigned.")
                Next
            End If
        Next

        Return taskIssues
    End Function

    ''' <summary>
    ''' Checks one summary against all of its descendants and appends those descendants to
    ''' listMileSummChildren for the caller. The summary's baseline dates are read with .Value,
    ''' which relies on ValidateBcr having already rejected tasks without them.
    ''' </summary>
    Private Sub FindSummaryLogicIssues(ByRef issues As List(Of BcrLogicIssue), summaryTask As TaskData,
                                       ByRef listMileSummChildren As List(Of TaskData))
        Dim listSummDetails As New List(Of TaskData)
        Dim listDetMilestones As New List(Of TaskData)
        Dim packageMilestoneIDs As New List(Of KeyValuePair(Of String, String))
        Dim dictPackageIDs As New Dictionary(Of String, List(Of TaskData))
        Dim outlineMilestoneSumm As String = "Unused"
        Dim summCA As String = ""
        Dim summWP As String = ""
        Dim summEVT As String = ""
        Dim detailWP As String = ""
        Dim detailMileID As String = ""
        Dim mlsDups As IEnumerable(Of String)

        Try
            ' Collects every descendant depth-first, not only direct children.
            GetSummaryDetailTasks(listSummDetails, summaryTask)

            If listSummDetails Is Nothing OrElse listSummDetails.Count = 0 Then
                Exit Sub
            Else
                Dim sumBaseStart As Date = summaryTask.BaselineStart.Value
                Dim sumBaseFinish As Date = summaryTask.BaselineFinish.Value
                ' These sentinels lie far outside any real schedule, so the first real detail date
                ' replaces them. The start minimum begins 10000 days ahead and the finish maximum
                ' 10000 days back.
                Dim detailMinBaseStart As Date = Date.Today.AddDays(10000)
                Dim detailMaxBaseFinish As Date = Date.Today.AddDays(-10000)
                summCA = summaryTask.ControlAccount
                summWP = summaryTask.WorkPackage
                summEVT = summaryTask.EVT.Trim.ToUpper
                ' For MW and MWPC summaries this starts False and turns True once any examined
                ' detail is a milestone. For any other EVT it is True from the start.
                Dim unweightedSumm As Boolean = Not (summEVT = "MW" Or summEVT = "MWPC")

                listMileSummChildren.AddRange(listSummDetails)

                For Each detailTask In listSummDetails
                    ' A detail with no baseline start drops the minimum to the far past, where
                    ' later details cannot lower it further. The summary start then no longer
                    ' matches and an alignment issue is reported. A missing finish works the same
                    ' way toward the far future.
                    If Not IsDate(detailTask.BaselineStart) Then
                        detailMinBaseStart = Date.Today.AddDays(-10000)
                    ElseIf detailTask.BaselineStart < detailMinBaseStart Then
                        detailMinBaseStart = detailTask.BaselineStart.Value
                    End If

                    If Not IsDate(detailTask.BaselineFinish) Then
                        detailMaxBaseFinish = Date.Today.AddDays(10000)
                    ElseIf detailTask.BaselineFinish > detailMaxBaseFinish Then
                        detailMaxBaseFinish = detailTask.BaselineFinish.Value
                    End If

                    ' The detail-must-match rules apply only when the summary has an EVT. An empty
                    ' summary EVT skips straight to the milestone handling.
                    If summEVT <> "" Then
                        If detailTask.WorkPackage <> summWP Then
                            AddIssue(issues, detailTask, "Detail Package ID must match its summary Package ID.")
                        End If

                        If detailTask.ControlAccount <> summCA Then
                            AddIssue(issues, detailTask, "Detail Control Account must match its summary Control Account.")
                        End If

                        If detailTask.Bcr <> summaryTask.Bcr Then
                            AddIssue(issues, detailTask, "Detail BCR # must match its summary BCR #.")
                        End If

                        If detailTask.Active = False Then
                            AddIssue(issues, detailTask, "Detail tasks of a summary with a BCR # cannot be inactive.")
                        End If

                        If summEVT <> "MWPC" And summEVT <> "MW" And detailTask.IsMilestone Then
                            AddIssue(issues, detailTask, "Milestone not summarized by a task with EVT of MW or MWPC.")
                        End If
                    End If

                    ' For weighted summaries, each detail's package and milestone ID pair is
                    ' recorded for the duplicate check after the loop; an ID of "0" means none.
                    If summEVT = "MWPC" Or summEVT = "MW" Then
                        detailWP = detailTask.WorkPackage
                        detailMileID = detailTask.MlsId
                        If detailWP <> "" And detailMileID <> "0" Then
                            packageMilestoneIDs.Add(New KeyValuePair(Of String, String)(detailWP, detailMileID))
                            If Not dictPackageIDs.ContainsKey(detailWP) Then
                                dictPackageIDs(detailWP) = New List(Of TaskData)
                            End If
                            If Not dictPackageIDs(detailWP).Contains(detailTask) Then
                                dictPackageIDs(detailWP).Add(detailTask)
                            End If
                        End If

                        ' After a milestone summary is found, its outline number is held.
                        ' Following details whose outline number contains it skip the milestone
                        ' handling, and the first detail outside it resets the value. For example,
                        ' holding "2.3" skips "2.3.1", and "2.4" resets it.
                        If outlineMilestoneSumm <> "Unused" And InStr(detailTask.OutlineNumber, outlineMilestoneSumm) > 0 Then
                            Continue For
                        Else
                            outlineMilestoneSumm = "Unused"
                        End If

                        unweightedSumm = unweightedSumm Or detailTask.IsMilestone

                        ' A milestone that is itself a summary must not have milestone
                        ' descendants; those descendants are fetched with GetSummaryDetailTasks.
                        If detailTask.Summary And detailTask.IsMilestone Then
                            outlineMilestoneSumm = detailTask.OutlineNumber

                            GetSummaryDetailTasks(listDetMilestones, detailTask)

                            If listDetMilestones Is Nothing OrElse listDetMilestones.Count = 0 Then
                                Continue For
                            Else
                                For Each detMile As TaskData In listDetMilestones
                                    If detMile.IsMilestone Then
                                        AddIssue(issues, detMile, "Detail activities of a milestone summary cannot be milestones.")
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next

                ' Groups milestone IDs by package and keeps packages whose distinct count is below
                ' the total. Package "A" with IDs 10, 10 and 12 has 2 distinct of 3, so every task
                ' listed under "A" is reported, including the one with 12.
                mlsDups = packageMilestoneIDs.ToLookup(Function(kvp) kvp.Key, Function(kvp) kvp.Value).
                            Where(Function(group) group.Select(Function(value) value).Distinct.Count() < group.Count).
                            Select(Function(group) group.Key)

                If mlsDups IsNot Nothing AndAlso mlsDups.Count > 0 Then
                    For Each packageID As String In mlsDups
                        For Each detTask As TaskData In dictPackageIDs(packageID)
                            AddIssue(issues, detTask, "Package ID """ & packageID & """ has duplicate Milestone IDs assigned.")
                        Next
                    Next
                End If

                ' A weighted package with no milestone found returns early, so its baseline dates
                ' are not compared.
                If unweightedSumm = False Then
                    AddIssue(issues, summaryTask, "Weighted EVT Package has no milestones defined.")
                    Exit Sub
                Else
                    ' Dates must match exactly, time of day included, against the earliest detail
                    ' start and the latest detail finish.
                    If sumBaseStart <> detailMinBaseStart Then
                        AddIssue(issues, summaryTask, "Summary's Baseline Start date must align with its detail activities.")
                    End If

                    If sumBaseFinish <> detailMaxBaseFinish Then
                        AddIssue(issues, summaryTask, "Summary's Baseline Finish date must align with its detail activities.")
                    End If
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the weight fits 12 integer and 4 decimal digits, or up to 16 characters
    ''' without a point. "12.5" passes and "1.12345" fails on five decimals. Thirteen digits with a
    ''' point fail, while the same digits without one pass. Characters are not checked as digits,
    ''' and with several points only the first two segments are measured. A Nothing value throws
    ''' inside the Try and yields False.
    ''' </summary>
    Private Function IsValidDecimal(value As String) As Boolean
        Try
            Dim integerPlaces As Integer = 0
            Dim decimalPlaces As Integer = 0
            Const maxTotal As Integer = 16
            Const maxInt As Integer = maxTotal - 4
            Const maxDecimal As Integer = 4

            If value.Contains(".") Then
                integerPlaces = value.Split(CChar("."))(0).Length
                decimalPlaces = value.Split(CChar("."))(1).Length

                Return integerPlaces <= maxInt And decimalPlaces <= maxDecimal
            Else
                Return value.Length <= maxTotal
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds an ERROR, or a WARNING when bIsWarning is set, carrying the task's ID and UID. The
    ''' Contains check uses BcrLogicIssue's own equality, so duplicates are dropped only as far as
    ''' that type compares by value.
    ''' </summary>
    Private Sub AddIssue(ByRef issues As List(Of BcrLogicIssue), taskData As TaskData,
                         issueCause As String, Optional bIsWarning As Boolean = False)

        Dim taskIssue As BcrLogicIssue

        Try
            taskIssue = New BcrLogicIssue With {.ID = CInt(taskData.ID),
                                                .UID = CStr(taskData.UID),
                                                .Cause = issueCause,
                                                .Type = If(bIsWarning, "WARNING", "ERROR")}

            If issues.Contains(taskIssue) Then
                Exit Sub
            End If

            issues.Add(taskIssue)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Appends every descendant of summaryTask in depth-first order, without clearing the list
    ''' first. For children 1.1 (with child 1.1.1) and 1.2, the list gets 1.1, 1.1.1, 1.2. Each
    ''' TaskData is built with a fresh default SettingsProfile rather than the caller's profile.
    ''' </summary>
    Public Sub GetSummaryDetailTasks(ByRef listDetailTasks As List(Of TaskData), summaryTask As TaskData)
        Dim detailTask As TaskData
        Dim detailSettings As SettingsProfile

        Try
            detailSettings = New SettingsProfile()
            For Each detailChildTask As Task In summaryTask.OutlineChildren
                If detailChildTask Is Nothing Then Continue For
                detailTask = New TaskData(detailChildTask, detailSettings)
                listDetailTasks.Add(detailTask)
                If detailTask.Summary Then
                    GetSummaryDetailTasks(listDetailTasks, detailTask)
                End If
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Writes tasksInScope to a CSV named after the project and the first task's BCR number. The
    ''' list must not be empty, because First is called before anything else. Progress is reset on
    ''' every exit through the Finally block.
    ''' </summary>
    Public Sub ExportBcrCsv(tasksInScope As List(Of TaskData), cancelToken As CancellationTokenSource)
        Dim sNewLoc As String = ""
        Dim escBaseWbs As String
        Dim escRiskId As String
        Dim exportLine As String
        Dim utf8NoBom As New UTF8Encoding(False)
        Dim outputFile As StreamWriter = Nothing
        Dim sCalendar As String
        Dim nTaskOLevel As Integer
        Dim lTaskID As Long
        Dim totalSteps As Integer = tasksInScope.Count + 1
        Dim curStep As Integer = 0
        Dim outlineRoot As String = ""
        Dim settingsProfile As New SettingsProfile

        Dim sBcrNumber As String = tasksInScope.First.Bcr

        Try
            curStep += 1
            ViewModel.UpdateProgress(curStep, totalSteps, "Creating .csv file output")

            If cancelToken.IsCancellationRequested Then
                ShowSuccess = False
                Exit Sub
            End If

            ' With custom locations, the last chosen folder is read from the legacy registry
            ' settings and written back, so the prompt starts there next time. Otherwise the
            ' project's own folder is used.
            If settingsProfile.UseCustomLocations Then
                Dim savedFolder As String
                savedFolder = GetSetting(LEGACY_REGISTRY, REGISTRY_PROFILE, "ExportBcrSaveLocation", "")
                sNewLoc = QuasaVia.Core.Message.GetUserFolder(
                    "Choose the folder to save your BCR export to.",
                    savedFolder)

                If sNewLoc = "" Then
                    Message.ShowMessage(New ShowMessageBoxArgs(
                                        "Custom file location was not given. Ending process.", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Warning), Nothing)
                    ShowSuccess = False
                    ViewModel.UpdateProgress(0, 1, "")
                    Exit Sub
                End If

                SaveSetting(LEGACY_REGISTRY, REGISTRY_PROFILE, "ExportBcrSaveLocation", sNewLoc)
            Else
                ''Default Save File Location of the Project File Location
                sNewLoc = ProjectApp.ActiveProject.Path
            End If

            If Common.IsInvalidFullFileName(sNewLoc) Then
                ShowSuccess = False
                Message.ShowMessage(New ShowMessageBoxArgs("The default save location for the export file is invalid. " &
                                            "Please check your Project file's path " &
                                            "or use the ""Use Custom Save Location"" checkbox in the " &
                                            "BRIDEVIK Settings.", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Warning), Nothing)


                ViewModel.UpdateProgress(0, 1, "")
                Exit Sub
            End If

            ' For example, project "Plan.mpp" with BCR "42" produces Plan-BCR_42.csv in the chosen
            ' folder.
            Dim sProjFilenameOnly As String = Common.GetSafeProjectBaseName(ProjectApp.ActiveProject.Name)

            'Always add the Project's base Name regardless
            '   for valid and invalid paths for the Default Save File Location filepath
            If Path.HasExtension(sProjFilenameOnly) Then
                'Don't add "*.mpp" if the Project File's extension is something else
                sNewLoc = Path.Combine(sNewLoc, Path.GetFileNameWithoutExtension(sProjFilenameOnly))
            Else
                sNewLoc = Path.Combine(sNewLoc, sProjFilenameOnly)
            End If
            sNewLoc &= "-BCR_" & sBcrNumber & ".csv"

            If cancelToken.IsCancellationRequested Then
                ShowSuccess = False
                Exit Sub
            End If

            Try
                ' Overwrites any existing file, since append is False, and writes UTF-8 without a
                ' byte order mark.
                outputFile = My.Computer.FileSystem.OpenTextFileWriter(sNewLoc, False, utf8NoBom)
            Catch ex As Exception
                ShowSuccess = False
                Message.ShowMessage(New ShowMessageBoxArgs("Could not save the file to the selected location. " &
                                            "Please ensure the filename listed below is not in use, " &
                                            "and you have permission to save files in that location." &
                                            vbCrLf & vbCrLf & sNewLoc,
                                             TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error), Nothing)

                Exit Sub
            End Try

            'Write Column Titles
            exportLine = """BCR Number"",""Level"",""Control Account"",""ID"",""UID"",""Package ID""" &
                            ",""Description"",""EVT"",""CAM %C"",""Base WBS"",""Milestone ID"",""Milestone Wgt""" &
                            ",""Baseline Start"",""Baseline Finish"",""Actual Start"",""Actual Finish""" &
                            ",""UID Predecessors"",""UID Successors"",""Exemption"",""Task Calendar"",""Risk ID"""
            ' The header has 21 columns, and every row below must keep the same order.
            outputFile.WriteLine(exportLine)

            exportLine = ""
            escBaseWbs = ""
            escRiskId = ""

            ' "READY" matches no outline number, so the first active task always starts a new
            ' root.
            outlineRoot = "READY"
            For Each bt In tasksInScope
                ' Inactive tasks are left out of the file but still count in totalSteps.
                If bt.Active Then

                    If cancelToken.IsCancellationRequested Then
                        ShowSuccess = False
                        Exit Sub
                    End If

                    ViewModel.UpdateProgress(curStep, totalSteps, $"Exporting activity (UID: {bt.UID})")

                    ' A new root starts when the task is neither the current root nor below it.
                    ' Under root "3.1", task "3.1.2" stays with the root, while "3.2" starts a new
                    ' one.
                    If bt.OutlineNumber <> outlineRoot And InStr(bt.OutlineNumber, outlineRoot & ".") <> 1 Then
                        outlineRoot = bt.OutlineNumber
                        nTaskOLevel = CInt(bt.OutlineLevel)
                        lTaskID = bt.ID
                        ' Figure out lowest level of this line item
                        While InStr(ProjectApp.ActiveProject.Tasks(lTaskID).OutlineNumber, outlineRoot) > 0 _
                                        Or ProjectApp.ActiveProject.Tasks(lTaskID).OutlineNumber = outlineRoot
                            If ProjectApp.ActiveProject.Tasks(lTaskID).OutlineLevel < nTaskOLevel Then
                                nTaskOLevel = ProjectApp.ActiveProject.Tasks(lTaskID).OutlineLevel
                            End If

                            ' Walks forward by ID through the contiguous block under the root,
                            ' stepping over task entries that are Nothing, and stops at the end of
                            ' the task collection.
                            lTaskID = lTaskID + 1
                            If lTaskID > ProjectApp.ActiveProject.Tasks.Count Then Exit While
                            If ProjectApp.ActiveProject.Tasks(lTaskID) Is Nothing Then
                                While ProjectApp.ActiveProject.Tasks(lTaskID) Is Nothing
                                    lTaskID = lTaskID + 1
                                End While
                            End If
                        End While
                    End If

                    ' Tasks on "Standard" or "None" report the project calendar's name instead.
                    If bt.Calendar = "Standard" Or bt.Calendar = "None" Then
                        sCalendar = ProjectApp.ActiveProject.Calendar.Name
                    Else
                        sCalendar = bt.Calendar
                    End If

                    escBaseWbs = EscapeChars(bt.BaseWbs)
                    escRiskId = EscapeChars(bt.RiskId)

                    ' A Risk ID of "0" is written as an empty cell.
                    If escRiskId = "0" Then
                        escRiskId = ""
                    End If

                    ' Level is the task's outline level minus the lowest level in its root block,
                    ' so a root at level 2 writes 0 and its child at level 3 writes 1. CAM %C is
                    ' written as a fraction rounded to 4 places, so "75" becomes 0.75.
                    exportLine = """" & Trim(EscapeChars(sBcrNumber)) & """,""" &
                                      Trim(EscapeChars(CStr(CType(bt.OutlineLevel, Double) - nTaskOLevel))) & """,""" &
                                      Trim(EscapeChars(bt.ControlAccount)) & """,""" &
                                      Trim(EscapeChars(CStr(bt.ID))) & """,""" &
                                      Trim(EscapeChars(CStr(bt.UID))) & """,""" &
                                      Trim(EscapeChars(bt.WorkPackage)) & """,""" &
                                      Trim(EscapeChars(bt.Name)) & """,""" &
                                      Trim(EscapeChars(bt.EVT)) & """,""" &
                                      Trim(EscapeChars(CStr(Math.Round(CDbl(bt.CamPercentComplete) / 100, 4)))) & """,""" &
                                      Trim(escBaseWbs) & """,""" &
                                      Trim(EscapeChars(bt.MlsId)) & """,""" &
                                      Trim(EscapeChars(bt.MlsWeight)) & """,""" &
                                      Trim(EscapeChars(Format(bt.BaselineStart, EXPDATEFMT))) & """,""" &
                                      Trim(EscapeChars(Format(bt.BaselineFinish, EXPDATEFMT))) & """,""" &
                                      Trim(EscapeChars(Format(bt.ActualStart, EXPDATEFMT))) & """,""" &
                                      Trim(EscapeChars(Format(bt.ActualFinish, EXPDATEFMT))) & """,""" &
                                      Trim(EscapeChars(bt.UniqueIDPreds)) & """,""" &
                                      Trim(EscapeChars(bt.UniqueIDSuccs)) & """,""" &
                                      Trim(EscapeChars(bt.Exemption)) & """,""" &
                                      Trim(EscapeChars(sCalendar)) & """,""" &
                                      Trim(escRiskId) & """"
                    outputFile.WriteLine(exportLine)

                End If
            Next

            ' The path is recorded and success set only once every row is written.
            ExportLocation = sNewLoc
            outputFile.Close()
            ShowSuccess = True
            ViewModel.UpdateProgress(0, 1, "")

        Catch ex As Exception
            Throw ex
        Finally
            ' A cancelled or failed export still lets go of the file.
            If outputFile IsNot Nothing Then outputFile.Close()
            Try
                ViewModel.UpdateProgress(0, 1, "")
            Catch
            End Try

        End Try
    End Sub
    ''' <summary>
    ''' Prepares a value for a double-quoted CSV cell. Quotes are doubled, so 5" pipe becomes 5""
    ''' pipe; a CRLF pair becomes a space; and any literal "yyyy-MM-dd" text becomes "NA". A Nothing
    ''' value passes through, and the caller's Trim turns it into an empty string.
    ''' </summary>
    Private Function EscapeChars(sVal As String) As String
        Try
            EscapeChars = sVal

            ' Check for that naughty quotation mark
            If InStr(EscapeChars, """") > 0 Then
                EscapeChars = Replace(EscapeChars, """", """""")
            End If

            ' Check for return characters (carriage returns and line feeds)
            If InStr(EscapeChars, vbCrLf) > 0 Then
                ' Only the two-character CRLF pair is replaced; a lone CR or LF character is kept.
                EscapeChars = Replace(EscapeChars, vbCrLf, " ")
            End If

            If InStr(EscapeChars, EXPDATEFMT) > 0 Then
                EscapeChars = Replace(EscapeChars, EXPDATEFMT, "NA")
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns each outline ancestor of taskStart whose EVT field is non-empty, nearest first. The
    ''' task is looked up by UID in the add-in host's active project, not through ProjectApp.
    ''' </summary>
    Private Function GetTaskSummariesWithEVTs(taskStart As TaskData, evtFieldID As Long) As List(Of TaskData)

        Dim currentInstance As MSProject.Application = CType((AddinModule.CurrentInstance.HostApplication), MSProject.Application)
        Dim taskTest As Task
        Dim taskSummaries As New List(Of TaskData)
        Dim tempSettings As SettingsProfile = New SettingsProfile

        Try

            'start with the task itself and check each parent up the outline
            taskTest = currentInstance.ActiveProject.Tasks.UniqueID(CInt(taskStart.UID))

            ' The project summary task has UniqueID 0, so the walk ends there, after its field has
            ' been read as the parent of a top-level task. For task 1.2.3, the fields of 1.2, 1
            ' and the project summary are read.
            Do While taskTest.UniqueID <> 0

                If Not String.IsNullOrEmpty(taskTest.OutlineParent.GetField(CType(evtFieldID, PjField))) Then
                    ' Each ancestor is wrapped with a fresh default SettingsProfile.
                    taskSummaries.Add(New TaskData(taskTest.OutlineParent, tempSettings))
                End If

                taskTest = taskTest.OutlineParent

            Loop

            Return taskSummaries

        Catch ex As Exception
            Throw ex
        End Try

    End Function

End Class
End Namespace
