' Exports status for the tasks of a Microsoft Project plan as comma-separated files, reporting
' five-step progress through the status window's view model. ExportStatus runs the stages in
' order: guard checks, recalculation, choice of folder, reading every task into TaskData,
' filtering to the tasks in scope, validating them, building CSV text and writing the files. Each
' helper polls the shared CancellationTokenSource and returns Nothing when cancellation is
' requested, and ExportStatus then stops without a message. Validation problems are gathered as
' StatusLogicIssue entries and shown in a modal list, and in that case nothing is written. When a
' cost contract field is configured, rows are split into one file per cost contract code.
Imports System.IO
Imports System.Text
Imports System.Threading
Imports Microsoft.Office.Interop.MSProject
Imports MSProject = Microsoft.Office.Interop.MSProject
Imports QuasaVia.Core

Namespace MVVM.Model

    Public Class ExportStatusModel

#Region "Fields"
        ''' <summary>
        ''' Caption of every message box raised by this class.
        ''' </summary>
        Private Const TITLE As String = "Export Status"
        ''' <summary>
        ''' Output key used for all rows when the export is not split by cost contract, and the key
        ''' that gets the file name without a bracketed prefix.
        ''' </summary>
        Private Const DEFKEY As String = "Default"
        ''' <summary>
        ''' Used both for the date columns of the CSV rows and for the actual-finish text used
        ''' during validation.
        ''' </summary>
        Private Const DATE_FORMAT As String = "yyyy-MM-dd"
        ''' <summary>
        ''' Created in the constructor and read for validity, the folder choice, the cost contract
        ''' field ID and the EVT field ID. ExportStatus builds a separate SettingsProfile that is
        ''' handed to each TaskData.
        ''' </summary>
        Private _settingsProfile As SettingsProfile
        ''' <summary>
        ''' Advanced by SetStatus, which ExportStatus calls once per stage, so the five stages show
        ''' as steps 1 to 5 of _totalSteps.
        ''' </summary>
        Private _currentStep As Integer = 0
        Private _totalSteps As Integer = 5
#End Region

#Region "Properties"
        Public Property ViewModel As ViewModel.ExportStatusViewModel
        Public Property ViewWindow As View.ExportStatusView
        Public Property ProjectApp As MSProject.Application
        Public Property ThisProject As MSProject.Project
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Captures the project that is active at construction time. Task data, the project name
        ''' and the status date come from ThisProject, while the default save folder is read from
        ''' ProjectApp.ActiveProject during the export.
        ''' </summary>
        Public Sub New(ByVal projectApp As MSProject.Application, ByVal vm As ViewModel.ExportStatusViewModel, ByVal view As View.ExportStatusView)
            Me.ProjectApp = projectApp
            Me.ThisProject = projectApp.ActiveProject
            Me.ViewModel = vm
            Me.ViewWindow = view
            _settingsProfile = New SettingsProfile()
        End Sub
#End Region

#Region "Methods"
        ''' <summary>
        ''' Runs the export end to end. Every early exit, whether from a guard, a user cancel, a
        ''' Nothing result from a helper or a failed write, still passes through the Finally block,
        ''' which clears the status text without counting a step.
        ''' </summary>
        Public Sub ExportStatus(ByVal cancelToken As CancellationTokenSource)
            ' Passing False gives UTF-8 without a byte order mark, so each file begins directly
            ' with the first data row.
            Dim encoder As New UTF8Encoding(False)
            Dim saveLocation As String
            Dim fileName As String = ""
            Dim fullFilePath As String = ""
            Dim exportIsValid As Boolean = True
            Dim profile As SettingsProfile
            Dim allTasks As List(Of TaskData)
            Dim tasksInScope As List(Of TaskData)
            Dim issues As List(Of StatusLogicIssue)

            Try
                ' Both guards run before any SetStatus call, so an export refused here never
                ' advances the step counter.
                If Common.InEditMode(Me.ProjectApp) Then
                    Message.ShowMessage(New ShowMessageBoxArgs("The export cannot continue while Project is in edit mode.", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error), Me.ViewWindow)
                    Exit Sub
                End If

                If Not _settingsProfile.IsValid Then
                    Message.ShowMessage(New ShowMessageBoxArgs("The settings profile is not valid. Please check your settings.", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error), Me.ViewWindow)
                    Exit Sub
                End If

                ' Cancellation is checked here between stages and again inside each helper's loop,
                ' which is where it usually takes effect.
                If cancelToken.IsCancellationRequested Then Exit Sub
                SetStatus("Calculating Project...")
                ' Recalculates first, so the start, finish and actual dates copied into TaskData
                ' reflect the current schedule.
                Me.ProjectApp.CalculateProject()

                If _settingsProfile.UseCustomLocations = True Then
                    ' The last folder chosen is remembered under ExportStatusSaveLoc in the legacy
                    ' registry area, with the project's own path as the fallback. An empty result
                    ' from the folder dialog ends the export silently, and only a chosen folder is
                    ' saved back.
                    saveLocation = Message.GetUserFolder("Choose the folder to export the Status to.", GetSetting(LEGACY_REGISTRY, REGISTRY_PROFILE, "ExportStatusSaveLoc", Me.ProjectApp.ActiveProject.Path))
                    If saveLocation = "" Then Exit Sub
                    SaveSetting(LEGACY_REGISTRY, REGISTRY_PROFILE, "ExportStatusSaveLoc", saveLocation)
                Else
                    saveLocation = Me.ProjectApp.ActiveProject.Path
                    ' Without custom locations the files go beside the project file, so a project
                    ' whose path fails this check cannot be exported this way.
                    If Common.IsInvalidFullFileName(saveLocation) = True Then
                        Message.ShowMessage(New ShowMessageBoxArgs("The default save location for the export file is invalid. " &
                                                               "Please check your Project file's path or " &
                                                               "use the 'Use Custom Save Location' checkbox in the BRIDEVIK Settings.",
                                                               TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error), Me.ViewWindow)
                        Exit Sub
                    End If
                End If

                SetStatus("Gathering task data...")
                profile = New SettingsProfile()
                ' Reads every task, including those filtered out later, because validation looks
                ' up the children of MW summaries across the whole plan.
                allTasks = GetAllTasks(cancelToken, profile)
                If allTasks Is Nothing Then Exit Sub

                ' Returns Nothing only on cancellation. An empty list means nothing qualified,
                ' which gets its own message below.
                tasksInScope = RemoveOutOfScopeTasks(cancelToken, allTasks, profile)

                If tasksInScope Is Nothing Then Exit Sub
                If tasksInScope.Count = 0 Then
                    Message.ShowMessage(New ShowMessageBoxArgs("There are no tasks in the project that can be exported for status.", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Information), Me.ViewWindow)
                    Exit Sub
                End If

                SetStatus("Validating task data...")
                ' In-scope tasks are the ones checked, and allTasks supplies the child lists for
                ' MW and MWPC summaries.
                issues = ValidateExportTasks(tasksInScope, allTasks, cancelToken)
                If issues Is Nothing Then Exit Sub
                ' A single issue blocks the entire export. The list opens modally, owned by the
                ' status window, and the method returns before any CSV text is built.
                If issues.Count > 0 Then
                    exportIsValid = False
                    Message.ShowMessage(New ShowMessageBoxArgs("There are issues with the task data that prevent a valid export. Please review the issues and resolve them before exporting again.", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error), Me.ViewWindow)
                    Dim issuesView As New View.ErrorView(issues)
                    issuesView.Owner = Me.ViewWindow
                    issuesView.ShowDialog()
                    Exit Sub
                End If

                SetStatus("Formatting task data into comma-separated values...")
                Dim output As Dictionary(Of String, String) = GetOutputFromTasks(tasksInScope, cancelToken)
                If output Is Nothing Then Exit Sub

                ' Strips the extension from the project name used inside each output file name.
                Dim projName As String = IO.Path.GetFileNameWithoutExtension(Me.ThisProject.Name)
                SetStatus("Writing task data to CSV...")
                For Each kvp As KeyValuePair(Of String, String) In output
                    If cancelToken.IsCancellationRequested Then Exit Sub
                    ' For project "Plan.mpp" the unsplit file is "Plan-BRIDEVIK_STATUS.csv", and key
                    ' "A_1" gives "[A_1] Plan-BRIDEVIK_STATUS.csv". A cost contract code of exactly
                    ' "Default" also takes the unbracketed name.
                    If kvp.Key = DEFKEY Then
                        fileName = projName & "-BRIDEVIK_STATUS.csv"
                    Else
                        fileName = "[" & kvp.Key & "] " & projName & "-BRIDEVIK_STATUS.csv"
                    End If

                    ' saveLocation is either the folder the user chose or the project's own path.
                    fullFilePath = Path.Combine(saveLocation, fileName)

                    ' A failed write stops the loop, and any files written for earlier keys stay
                    ' on disk.
                    Try
                        File.WriteAllText(fullFilePath, kvp.Value, encoder)
                    Catch ex As Exception
                        Message.ShowMessage(New ShowMessageBoxArgs("Could not save the file to the selected location. " &
                                                                   "Please ensure the filename listed below is not in use, " &
                                                                   "and you have permission to save files in that location." &
                                                                   vbCrLf & vbCrLf &
                                                                   fullFilePath, TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error), Me.ViewWindow)
                        Exit Sub
                    End Try
                Next

                ' Clears the status line without advancing the step. Finally clears it again on
                ' every path.
                SetStatus("", False)

                If exportIsValid = True Then Message.ShowMessage(New ShowMessageBoxArgs("Process Complete! Your export file(s) can be found here:" & vbCrLf & vbCrLf & saveLocation, TITLE, MessageBoxButtons.OK, MessageBoxIcon.Information), Me.ViewWindow)

            Catch ex As Exception
                ' Any unexpected exception goes to the caller after Finally has reset the status.
                Throw ex
            Finally
                SetStatus("", False)
            End Try

        End Sub

        ''' <summary>
        ''' Builds the CSV text for each output key, with one line per task and no header, in the ID
        ''' order given by RemoveOutOfScopeTasks. Columns are work package, milestone ID, start,
        ''' finish, actual start, actual finish and CAM percent complete. Missing actual dates leave
        ''' empty fields, so a started, unfinished task at 40 in package 100 with milestone 2 gives
        ''' "100,2,start,finish,actualstart,,40".
        ''' </summary>
        Private Function GetOutputFromTasks(ByVal tasks As List(Of TaskData), ByVal cancelToken As CancellationTokenSource) As Dictionary(Of String, String)
            Dim output As New Dictionary(Of String, String)
            Dim outputLine As String
            Dim key As String = DEFKEY
            ' Splitting is on whenever a cost contract field ID is configured. Otherwise every row
            ' stays under DEFKEY and only one file is produced.
            Dim splitByCC As Boolean = _settingsProfile.CostContractFieldID > 0

            For Each t As TaskData In tasks
                If cancelToken.IsCancellationRequested Then
                    Return Nothing
                End If

                If splitByCC = True Then
                    ' Spaces become underscores, so codes "A 1" and "A_1" share one key and
                    ' therefore one file.
                    key = t.CostContractCode.Replace(" ", "_")
                End If

                If output.ContainsKey(key) = False Then output.Add(key, "")

                outputLine =
                    t.WorkPackage & "," &
                    t.MlsId & "," &
                    Format(t.Start, DATE_FORMAT) & "," &
                    Format(t.Finish, DATE_FORMAT) & "," &
                    If(t.ActualStart.HasValue, Format(t.ActualStart, DATE_FORMAT), "") & "," &
                    If(t.ActualFinish.HasValue, Format(t.ActualFinish, DATE_FORMAT), "") & "," &
                    t.CamPercentComplete & vbCrLf

                ' Each key's text grows by concatenation, and every line ends with CRLF.
                output(key) = output(key) & outputLine
            Next

            Return output
        End Function

        ''' <summary>
        ''' Wraps every non-null task of ThisProject in a TaskData built with the given profile,
        ''' reporting progress per task. Project's Tasks collection can yield Nothing for blank
        ''' rows, and these are skipped without being counted.
        ''' </summary>
        Private Function GetAllTasks(ByVal cancelToken As CancellationTokenSource, ByVal profile As SettingsProfile) As List(Of TaskData)
            Dim allTasks As New List(Of TaskData)
            Try
                Dim hostProgressCounter As Long = Me.ViewModel.ProgressValue
                Dim hostProgressTotal As Long = Me.ViewModel.ProgressMaximum
                Dim tasksCounter As Long = 0
                Dim tasksTotal As Long = ThisProject.Tasks.Count
                For Each t As MSProject.Task In ThisProject.Tasks
                    If cancelToken.IsCancellationRequested Then
                        Return Nothing
                    End If
                    ' Reported before the task is added, so the first update reads "0 of N", and N
                    ' counts blank rows while the counter does not.
                    Me.ViewModel.UpdateProgress(tasksCounter, tasksTotal, $"Step 2 of 5: Gathering task data... {tasksCounter} of {tasksTotal}", False)
                    If t IsNot Nothing Then
                        allTasks.Add(New TaskData(t, profile))
                        tasksCounter += 1
                    End If
                Next
            Catch ex As Exception
                Throw ex
            End Try
            Return allTasks
        End Function

        ''' <summary>
        ''' Keeps only the tasks that can appear in a status file and returns them sorted by ID, or
        ''' Nothing on cancellation.
        ''' </summary>
        Private Function RemoveOutOfScopeTasks(ByVal cancelToken As CancellationTokenSource, ByVal allTasks As List(Of TaskData), ByVal profile As SettingsProfile) As List(Of TaskData)
            ' Works on a copy, because allTasks must stay complete for the child lookups during
            ' validation.
            Dim tasksInScope As List(Of TaskData) = allTasks.ToList
            ' Walks backwards so that RemoveAt shifts only entries that have already been visited.
            For i As Integer = tasksInScope.Count - 1 To 0 Step -1
                If cancelToken.IsCancellationRequested Then
                    Return Nothing
                End If
                Dim taskToEval As TaskData = tasksInScope(i)

                ' Tests run in order, and the first match removes the task: no work package; no
                ' EVT and also no milestone ID (blank or "0"); EVT of AE or BE; or an inactive
                ' task. A milestone row with no EVT but a real milestone ID therefore stays.
                If String.IsNullOrWhiteSpace(taskToEval.WorkPackage) Then
                    tasksInScope.RemoveAt(i)
                ElseIf String.IsNullOrWhiteSpace(taskToEval.EVT) AndAlso
                        (String.IsNullOrWhiteSpace(taskToEval.MlsId) OrElse
                        taskToEval.MlsId = "0") Then

                    tasksInScope.RemoveAt(i)
                ElseIf taskToEval.EVT = "AE" OrElse
                        taskToEval.EVT = "BE" Then
                    tasksInScope.RemoveAt(i)
                ElseIf taskToEval.Active = False Then
                    tasksInScope.RemoveAt(i)
                End If
            Next

            ' Sorting by ID restores outline order, so an MW summary is visited before its child
            ' milestones during validation.
            tasksInScope = tasksInScope.OrderBy(Function(t) t.ID).ToList

            Return tasksInScope
        End Function

        ''' <summary>
        ''' Returns every StatusLogicIssue found, or Nothing on cancellation. One pass over the
        ''' in-scope tasks applies the per-task rules, and a second pass looks for repeated
        ''' milestone IDs inside each work package. Many rules end with Continue For, which skips
        ''' the remaining rules for that task.
        ''' </summary>
        Private Function ValidateExportTasks(ByVal tasksInScope As List(Of TaskData), ByVal allTasks As List(Of TaskData), ByVal cancelToken As CancellationTokenSource) As List(Of StatusLogicIssue)
            Dim issues As New List(Of StatusLogicIssue)
            ' Holds the most recent MW or MWPC summary met in ID order. Later milestones are
            ' tested against it, and it is never reset.
            Dim parentMW As TaskData = Nothing
            Dim packageEVT As New Dictionary(Of String, String)
            Dim tasksByPackage As New Dictionary(Of String, List(Of TaskData))
            ' Kept as Object and compared late-bound with the task dates further down.
            Dim statusDate As Object = Me.ThisProject.StatusDate
            Dim ccCode As String
            Dim actualFinishText As String
            Dim camPCT As Single
            Dim hasCostContract As Boolean = (_settingsProfile.CostContractFieldID > 0)
            Try
                'Set up data to validate
                For Each t As TaskData In tasksInScope
                    If cancelToken.IsCancellationRequested Then
                        Return Nothing
                    End If
                    'Check for summary tasks with milestone EVT
                    If t.EVT = "MW" OrElse
                        t.EVT = "MWPC" Then
                        ' A non-summary task with an MW or MWPC EVT is flagged, and all further
                        ' checks are skipped, including recording its package.
                        If t.Summary = False Then
                            issues.Add(New StatusLogicIssue(t.ID, t.UID, "A 'MW' or 'MWPC' EVT is assigned to a non-summary task."))
                            Continue For
                        Else
                            parentMW = t
                            Dim children As List(Of TaskData) = GetAllChildren(t, allTasks)
                            ' Children come from allTasks, so milestones filtered out of scope
                            ' still set the bounds the summary must match.
                            Dim milestoneChildren As List(Of TaskData) = children.Where(Function(c) c.IsMilestone).ToList
                            If milestoneChildren.Any Then
                                ' Min and Max skip Nothing values. A <> with Nothing on either
                                ' side yields Nothing, which If treats as false, so this issue
                                ' appears only when a start or finish pair has both dates and they
                                ' differ.
                                Dim firstMilestoneStart As Date? = milestoneChildren.Min(Function(c) c.ActualStart)
                                If firstMilestoneStart <> t.ActualStart OrElse
                                        milestoneChildren.Max(Function(c) c.ActualFinish) <> t.ActualFinish Then
                                    issues.Add(New StatusLogicIssue(t.ID, t.UID, "The summary's Actual Start/Finish dates do not align with its milestone children's Actual Start/Finish dates."))
                                End If

                                ' The empty Then branch means a match passes. A mismatch records
                                ' an issue and skips the rest, so the summary is not registered
                                ' under its package.
                                If milestoneChildren.Min(Function(c) c.Start) = t.Start AndAlso
                                        milestoneChildren.Max(Function(c) c.Finish) = t.Finish Then
                                Else
                                    issues.Add(New StatusLogicIssue(t.ID, t.UID, "The summary's Start/Finish dates do not align with its milestone children's Start/Finish dates."))
                                    Continue For
                                End If
                            End If
                        End If
                    End If

                    'Check for duplicate packages/EVTs
                    If Not String.IsNullOrEmpty(t.WorkPackage) Then
                        If Not tasksByPackage.ContainsKey(t.WorkPackage) Then
                            tasksByPackage.Add(t.WorkPackage, New List(Of TaskData))
                        End If
                        tasksByPackage(t.WorkPackage).Add(t)
                    End If
                    If Not String.IsNullOrEmpty(t.WorkPackage) AndAlso
                        Not String.IsNullOrEmpty(t.EVT) Then
                        ' The first task with both a package and an EVT claims the package. If a
                        ' later one with an EVT arrives, every task collected so far under that
                        ' package is flagged. For example, A and B in package 100 both with EVTs
                        ' give issues for A and B. Milestone rows without an EVT never trigger
                        ' this.
                        If packageEVT.ContainsKey(t.WorkPackage) Then
                            For Each dTask As TaskData In tasksByPackage(t.WorkPackage)
                                issues.Add(New StatusLogicIssue(dTask.ID, dTask.UID, "Duplicated EV packages identified."))
                            Next
                            Continue For
                        Else
                            packageEVT.Add(t.WorkPackage, t.EVT)
                        End If
                    End If

                    'Check for CC Required
                    If _settingsProfile.CostContractFieldID > 0 Then
                        ' Spaces are replaced first, so a code that is empty or exactly "0" counts
                        ' as missing.
                        ccCode = t.CostContractCode.Replace(" ", "_")
                        If String.IsNullOrEmpty(ccCode) OrElse ccCode = "0" Then
                            issues.Add(New StatusLogicIssue(t.ID, t.UID, "Cost Contract Code field didn't contain a value."))
                            Continue For
                        End If
                    Else
                        ccCode = DEFKEY
                    End If

                    ' An empty EVT passes this check, so milestone rows without an EVT still get
                    ' the date, weight and parent checks below. Any other EVT must be a whole
                    ' entry of the list.
                    If t.EVT <> "" AndAlso Not ALLOWED_EVTs.Split("|"c).Contains(t.EVT) Then
                        issues.Add(New StatusLogicIssue(t.ID, t.UID, "The assigned earned value technique of '" & t.EVT & "' is invalid"))
                    Else
                        ' Only tested for emptiness below, so an MW task without an actual finish
                        ' is treated as 0 percent complete.
                        actualFinishText = If(t.ActualFinish.HasValue, Format(t.ActualFinish, DATE_FORMAT), String.Empty)
                        camPCT = t.CamPercentComplete

                        If String.IsNullOrEmpty(actualFinishText) AndAlso t.EVT = "MW" Then
                            ' Changes only the local copy used for the percent rules, not the
                            ' TaskData value.
                            If camPCT <> 0 Then camPCT = 0
                        End If

                        If hasCostContract Then
                            If String.IsNullOrEmpty(t.CostContractCode) Then
                                issues.Add(New StatusLogicIssue(t.ID, t.UID, "The Cost Contract Code field didn't contain a value."))
                                Continue For
                            ElseIf ClearInvalidFileNameChars(t.CostContractCode, "").Length <> t.CostContractCode.Length Then
                                issues.Add(New StatusLogicIssue(t.ID, t.UID, "The Cost Contract Code field cannot contain invalid filename characters."))
                                Continue For
                            End If
                        End If

                        ' And binds tighter than OrElse, so this reads as
                        ' RequiresStartStopMilestones, or a milestone ID that is neither empty nor
                        ' "0".
                        If t.RequiresStartStopMilestones OrElse t.MlsId <> "" And t.MlsId <> "0" Then
                            If t.ActualStart Is Nothing AndAlso camPCT > 0 Then
                                issues.Add(New StatusLogicIssue(t.ID, t.UID, "CAM % Complete is > 0 but no Actual Start given."))
                            End If
                            If t.ActualStart IsNot Nothing Then
                                ' With an actual start, no actual finish and CAM 100, both this
                                ' issue and the "no Actual Finish" issue below are recorded.
                                If t.ActualFinish Is Nothing AndAlso (camPCT < 0 Or camPCT >= 100) Then
                                    issues.Add(New StatusLogicIssue(t.ID, t.UID, "CAM % Complete must be between 0 and 99.99 for tasks with an Actual Start but not an Actual Finish."))
                                End If
                            End If
                            If t.ActualFinish IsNot Nothing Then
                                If camPCT < 100 Then
                                    issues.Add(New StatusLogicIssue(t.ID, t.UID, "Actual Finish given with CAM % Complete < 100."))
                                End If
                            ElseIf Not t.ActualFinish IsNot Nothing And camPCT >= 100 Then
                                issues.Add(New StatusLogicIssue(t.ID, t.UID, "CAM % Complete >= 100 but no Actual Finish given."))
                            End If
                        End If
                        If t.MlsId <> "" AndAlso t.MlsId <> "0" Then
                            If t.MlsWeight = "0" OrElse
                                    String.IsNullOrEmpty(t.MlsWeight) Then
                                issues.Add(New StatusLogicIssue(t.ID, t.UID, "Milestone with no Milestone Weight assigned."))
                            End If
                            If parentMW IsNot Nothing Then
                                ' Fetches the live Project task by unique ID, so the outline can
                                ' be walked through interop.
                                Dim mTask As Microsoft.Office.Interop.MSProject.Task = ThisProject.Tasks.UniqueID(t.UID)
                                ' The milestone belongs to parentMW only if the nearest MW or MWPC
                                ' ancestor found by FindHighestMilestoneParent is that same
                                ' summary. A milestone must then carry its summary's work package.
                                If parentMW.UID = FindHighestMilestoneParent(mTask, _settingsProfile.EVTFieldID).UniqueID Then
                                    If String.IsNullOrEmpty(t.WorkPackage) Then
                                        issues.Add(New StatusLogicIssue(t.ID, t.UID, "Milestone with no Work Package ID assigned."))
                                    ElseIf t.WorkPackage <> parentMW.WorkPackage Then
                                        issues.Add(New StatusLogicIssue(t.ID, t.UID, "Milestone's Work Package ID doesn't match its summary's."))
                                    End If
                                Else
                                    issues.Add(New StatusLogicIssue(t.ID, t.UID, "Milestone not summarized by a task with EVT of MW or MWPC."))
                                End If
                            Else
                                issues.Add(New StatusLogicIssue(t.ID, t.UID, "Milestone not summarized by a task with EVT of MW or MWPC."))
                            End If
                        End If
                        ' Summary rows skip the status-date rules. A forecast date before the
                        ' status date with no matching actual date ends the checks for the task,
                        ' and the actual-date rules report at most one of start or finish.
                        If t.Summary = False Then
                            If t.Start < statusDate Then
                                If t.ActualStart Is Nothing Then
                                    issues.Add(New StatusLogicIssue(t.ID, t.UID, "The task has a forecast Start date prior to the Status Date."))
                                    Continue For
                                End If
                            End If
                            If t.Finish < statusDate Then
                                If t.ActualFinish Is Nothing Then
                                    issues.Add(New StatusLogicIssue(t.ID, t.UID, "The task has a forecast Finish date prior to the Status Date."))
                                    Continue For
                                End If
                            End If
                            If t.ActualStart IsNot Nothing AndAlso
                                    t.ActualStart > statusDate Then
                                issues.Add(New StatusLogicIssue(t.ID, t.UID, "The task has an Actual Start date beyond the Status Date."))
                            ElseIf t.ActualFinish IsNot Nothing AndAlso
                                    t.ActualFinish > statusDate Then
                                issues.Add(New StatusLogicIssue(t.ID, t.UID, "The task has an Actual Finish date beyond the Status Date."))
                            End If
                        End If
                    End If
                Next

                'Dupe milestones in package check
                For Each grpKVP As KeyValuePair(Of String, List(Of TaskData)) In tasksByPackage
                    If cancelToken.IsCancellationRequested Then Return Nothing
                    Dim tasks = grpKVP.Value
                    Dim mswDupeGroup = tasks.GroupBy(
                                                            Function(t) If(String.IsNullOrWhiteSpace(t.MlsId) OrElse t.MlsId = "0",
                                                                       String.Empty,
                                                                       t.MlsId.Trim())) _
                                    .Where(Function(grpt) Not String.IsNullOrEmpty(grpt.Key) AndAlso grpt.Count() > 1) _
                                    .SelectMany(Function(g) g) _
                                    .ToList()
                    If mswDupeGroup.Any() Then
                        For Each dupeTask In mswDupeGroup
                            issues.Add(New StatusLogicIssue(dupeTask.ID, dupeTask.UID, $"Duplicate Milestone ID '{dupeTask.MlsId}' " &
                                       $"identified in Work Package ID '{grpKVP.Key}'."))
                        Next
                    End If
                Next
            Catch ex As Exception
                Throw ex
            End Try

            Return issues
        End Function

        ''' <summary>
        ''' Depth-first list of all descendants, found by matching each task's outline parent unique
        ''' ID to the parent's UID and recursing into every match. Each level rescans the whole
        ''' list.
        ''' </summary>
        Private Function GetAllChildren(ByVal parentTask As TaskData, ByVal allTasks As List(Of TaskData)) As List(Of TaskData)
            Dim children As New List(Of TaskData)

            For Each t As TaskData In allTasks
                If t.OutlineParent IsNot Nothing Then
                    If t.OutlineParent.UniqueID = parentTask.UID Then
                        children.Add(t)
                        children.AddRange(GetAllChildren(t, allTasks))
                    End If
                End If
            Next

            Return children
        End Function

        ''' <summary>
        ''' Climbs the live outline from the given task and stops at the first task, itself
        ''' included, whose EVT field is MW or MWPC, or at the task whose outline parent has Index
        ''' 0. For example, a milestone under an MW summary returns that summary. A non-summary
        ''' parent is returned as it is, without climbing further.
        ''' </summary>
        Private Function FindHighestMilestoneParent(ByVal projTask As Microsoft.Office.Interop.MSProject.Task, ByVal evtFieldID As Long) As Microsoft.Office.Interop.MSProject.Task
            If projTask.OutlineParent.Index = 0 OrElse
                    (projTask.GetField(evtFieldID) = "MW" OrElse
                    projTask.GetField(evtFieldID) = "MWPC") Then
                Return projTask
            End If

            Dim parentTask = projTask.OutlineParent

            If parentTask.Summary Then
                parentTask = FindHighestMilestoneParent(parentTask, evtFieldID)
            End If

            Return parentTask
        End Function

        ''' <summary>
        ''' Removes every character that Path.GetInvalidFileNameChars reports, one character at a
        ''' time, and returns as soon as nothing is left.
        ''' </summary>
        Private Function ClearInvalidFileNameChars(ByVal value As String, Optional ByVal replacement As String = "") As String
            Dim invalidChars As Char() = Path.GetInvalidFileNameChars()

            For i As Integer = LBound(invalidChars) To UBound(invalidChars)
                value = Replace(value, CStr(invalidChars(i)), replacement)
                If String.IsNullOrEmpty(value) Then
                    Return value
                End If
            Next

            Return value
        End Function

        ''' <summary>
        ''' Every call pushes the text to the view model with _currentStep out of _totalSteps.
        ''' updateStep False lets the final clearing calls reuse the current step instead of going
        ''' past the fifth.
        ''' </summary>
        Private Sub SetStatus(ByVal [text] As String, Optional updateStep As Boolean = True)
            If updateStep Then _currentStep += 1
            Me.ViewModel.UpdateProgress(_currentStep, _totalSteps, [text], True)
        End Sub
#End Region

    End Class

End Namespace
