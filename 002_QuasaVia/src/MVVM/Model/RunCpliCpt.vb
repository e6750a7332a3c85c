Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.MSProject
Imports QuasaVia.Core

Namespace MVVM.Model

Public Class RunCpliCpt

    ''' <summary>
    ''' Both checks reuse and overwrite this one filter name.
    ''' </summary>
    Private Const FILTERNAME As String = "BRIDEVIK Utilities Filter"
    Private _title As String = "BRIDEVIK Utilities"
    Private _proj10Pro As Boolean
    ''' <summary>
    ''' Snapshot of a task's constraint and deadline; ConstDate and Deadline stay Nothing when the
    ''' task had no date.
    ''' </summary>
    Private Class Milestone
        Public Property ID As Long
        Public Property ConstType As Integer
        Public Property ConstDate As Object
        Public Property Deadline As Object
    End Class
    Private Class CpliCheck
        Public Property IndexValue As Single
        Public Property StatusDateWhenRun As Date
        Public Property PathLength As Long
        Public Property TaskUID As Long

        ''' <summary>
        ''' Document property names; renaming them leaves results saved under the old names unread.
        ''' </summary>
        Public ReadOnly Property ResultTagName
            Get
                Return "CPLI_Result"
            End Get
        End Property
        Public ReadOnly Property DateTagName
            Get
                Return "CPLI_Date"
            End Get
        End Property
        Public ReadOnly Property LengthTagName
            Get
                Return "CPLI_Length"
            End Get
        End Property
        Public ReadOnly Property UIDTagName
            Get
                Return "CPLI_UID"
            End Get
        End Property
    End Class
    Private Class CptCheck
        Public Property Result As CptResult
        Public Property StatusDateWhenRun As Date

        Public ReadOnly Property ResultTagName As Object
            Get
                Return "CPT_Result"
            End Get
        End Property
        Public ReadOnly Property DateTagName As Object
            Get
                Return "CPT_Date"
            End Get
        End Property
    End Class
    Private Enum CptResult
        PASS
        UNKNOWN
        FAIL
    End Enum
    Private Property ProjectApp As Application
    Private Property SettingsProfile As SettingsProfile
    Private Property StatusDate As Date

    Sub New()
        ProjectApp = AddinModule.CurrentInstance.HostApplication
        SettingsProfile = New SettingsProfile
        ' Gates the Active criterion in both checks' filters.
        _proj10Pro = ProjectApp.Version >= 14 AndAlso ProjectApp.Edition = PjEditionType.pjEditionProfessional
    End Sub
    Sub RunChecks()

        Dim strStatusDate As String = ProjectApp.ActiveProject.StatusDate

        ' A status date that does not parse stops the run before any filter or milestone is
        ' changed.
        If Not Date.TryParse(strStatusDate, StatusDate) Then
            Message.ShowMessage(New ShowMessageBoxArgs("This schedule does not have a Status Date assigned. Please assign a status date and try again.",
                                                       _title, MessageBoxButtons.OK, MessageBoxIcon.Warning))
            Exit Sub
        ElseIf SettingsProfile.MajorEventFieldID <= 0 OrElse SettingsProfile.EVTFieldID <= 0 Then
            Message.ShowMessage(New ShowMessageBoxArgs("The Major Event or EVT field settings are not set in the BRIDEVIK Utilities settings. Please check your Settings Profile and try again.",
                                                       _title, MessageBoxButtons.OK, MessageBoxIcon.Warning))
            Exit Sub
        End If

        Dim checkCpli As CpliCheck
        Dim checkCpt As CptCheck

        ' CPLI runs first and restores its milestones before CPT changes them again. Any exception
        ' logs and exits, so no results are written or shown.
        Try
            checkCpli = Me.CheckCpli()
            checkCpt = Me.CheckCpt()
            WriteResultsToSchedule(checkCpt, checkCpli)
        Catch ex As Exception
            Dim _ErrorLogger As New ErrorLogger(Nothing)
            _ErrorLogger.LogException(ex)
            Exit Sub
        End Try

        Dim total As String = ""
        If checkCpli IsNot Nothing OrElse checkCpt IsNot Nothing Then
            total = "Checks completed! Please see the results below." & vbNewLine & vbNewLine
        End If

        If checkCpli IsNot Nothing Then
            total &= "DCMA Critical Path Length Index: " & checkCpli.IndexValue.ToString & vbNewLine & vbNewLine
        End If

        If checkCpt IsNot Nothing Then
            total &= "DCMA Critical Path Test: " & checkCpt.Result.ToString & vbNewLine & vbNewLine
        End If

        ' When both checks returned Nothing, no message is shown.
        If Not String.IsNullOrEmpty(total) Then
            total &= "Please save your schedule to retain these results and view them later from within BRIDEVIK."

            Message.ShowMessage(New ShowMessageBoxArgs(total,
                                                       _title, MessageBoxButtons.OK, MessageBoxIcon.Information))
        End If

    End Sub

    Private Function CheckCpli() As CpliCheck

        Dim tskLastIncompleteCriticalTask As Task = Nothing
        Dim dblRemainingDuration As Double = 0
        Dim dblProjectTotalSlack As Double = 0
        Dim colMilestonesSnapshot As New List(Of Milestone)

        Dim oFilteredTasks As Tasks = Nothing
        Dim strMajorEventFieldName As String = ProjectApp.FieldConstantToFieldName(SettingsProfile.MajorEventFieldID)
        Dim strEVTFieldName As String = ProjectApp.FieldConstantToFieldName(SettingsProfile.EVTFieldID)

        Dim cpli As New CpliCheck
        Try
            '1. Identify tasks that are not LOE; are incomplete as of the status date; 
            ' and have a baseline finish after the status date
            ' The Major Event flag is No by default, but assumed is an LOE milestone, since LOE is not allowed in the schedule anyway
            ProjectApp.FilterEdit(FILTERNAME, True, True, True, , ,
                                  strMajorEventFieldName, , "does not equal", "")
            ' The first FilterEdit creates or overwrites the shared filter; each later call with a
            ' new field name appends one row joined by And.
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", strEVTFieldName, "does not equal", "LOE", "And")
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Actual Finish", "equals", "NA", "And")
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Baseline Finish", "is greater than", StatusDate, "And")
            Common.SafeFilter(FILTERNAME)

            '2. Sort tasks by baseline finish
            'This is for doing the comparison below to find the project finish date or the milestone 
            ' with the last baseline finish to get Remaining duration
            ProjectApp.SelectSheet()
            oFilteredTasks = ProjectApp.ActiveSelection.Tasks

            ' An empty filter result ends the check before any milestone is changed.
            If oFilteredTasks Is Nothing Then
                Return Nothing
            End If

            ' ActiveSelection.Tasks keeps the order it had when selected, so the sheet is selected
            ' again after sorting.
            ProjectApp.Sort("Finish", False)

            '3. Store the task with the last baseline finish
            ProjectApp.SelectSheet()
            oFilteredTasks = ProjectApp.ActiveSelection.Tasks
            ' The Tasks collection is 1-based; the first row of the sheet sorted descending finishes last.
            tskLastIncompleteCriticalTask = oFilteredTasks(1)

            '4. Store the task with the latest baseline finish date for calculating the Remaining Duration of the milestone
            colMilestonesSnapshot = StoreMilestones(oFilteredTasks)

            '5. Confirm tasks' cost-related milestone settings are the same for CPL and CPLI (CPT)
            '    For those with the Major Event milestone flag of Yes, set the milestone flag and constraint type to No and ASAP,  see below)
            ReleaseMilestones(oFilteredTasks)

            '6. Recalculate the project
            ProjectApp.CalculateProject()

            '6a. Remove the filter testing for just tasks with the Major Event milestone flag set to No
            ' so that future user analysis is not confused
            Common.SafeFilter("All Tasks")

            '7. Calculate cpath length (difference, in work hours, between current status date and baseline finish date of the tasks with the latest baseline finish)
            dblRemainingDuration = ProjectApp.DateDifference(StatusDate, tskLastIncompleteCriticalTask.Finish) / (ProjectApp.ActiveProject.HoursPerDay * 60)

            '8. Remove diff in 8 from first task and calculate negative slack (decrease). Record this result separately in the Master Tracking file
            tskLastIncompleteCriticalTask.ConstraintType = PjConstraint.pjFNLT
            ' A finish-no-later-than constraint at the baseline finish makes the total slack show
            ' how far the forecast finish is from baseline; it is negative when the forecast is
            ' later.
            tskLastIncompleteCriticalTask.ConstraintDate = tskLastIncompleteCriticalTask.BaselineFinish

            ProjectApp.CalculateProject()

            ' TotalSlack is in minutes, e.g. -960 at 8 hours per day is -2 days.
            dblProjectTotalSlack = tskLastIncompleteCriticalTask.TotalSlack / (ProjectApp.ActiveProject.HoursPerDay * 60)

            '8a. Update the Constraint Type to be ASAP so that the project returns to its original state
            ' the dialog has already been satisfied with regard to Total Slack, and so is no longer needed
            tskLastIncompleteCriticalTask.ConstraintType = PjConstraint.pjASAP

            '9. Reset the original settings of the restricted milestones
            ResetMilestones(colMilestonesSnapshot)
            ProjectApp.CalculateProject()

            '10. Save result in the Master Tracking file for future reference: 
            '     a.	Path Length (count of tasks)
            '     b.	Index (numeric)
            cpli.TaskUID = tskLastIncompleteCriticalTask.UniqueID
            cpli.StatusDateWhenRun = StatusDate
            ' PathLength is a Long, so the rounded value becomes a whole number of days,
            ' half-to-even, e.g. 12.47 gives 12 and 12.5 gives 12.
            cpli.PathLength = Math.Round(dblRemainingDuration, 2)
            If dblRemainingDuration = 0 Then
                cpli.IndexValue = 0.0
            Else
                ' Index = (remaining + slack) / remaining, e.g. 100 days remaining with -5 days
                ' slack gives 95 / 100 = 0.95. Zero remaining is handled above to avoid dividing
                ' by zero.
                cpli.IndexValue = Math.Round((dblRemainingDuration + dblProjectTotalSlack) / dblRemainingDuration, 2)
            End If

        Catch ex As Exception
            ' A failure after step 4 puts back the snapshotted constraints and deadlines, the
            ' temporary one of step 8 included, as step 9 does.
            If colMilestonesSnapshot IsNot Nothing AndAlso colMilestonesSnapshot.Count > 0 Then
                ResetMilestones(colMilestonesSnapshot)
            End If
            Throw ex
        End Try
        Return cpli
    End Function
    Private Function CheckCpt() As CptCheck
        Dim oIncompleteNetworkedTasks As Tasks
        Dim tskLastIncompleteNetworkedTask As Task = Nothing
        Dim colMilestonesSnapshot As New List(Of Milestone)
        Dim datCurrentProjectFinishDate As Date
        Dim datDeltaProjectFinish As Date
        Dim objDurationSnapshot As Object = Nothing
        Dim blnDurationChanged As Boolean = False

        Dim cpt As New CptCheck
        Dim strMajorEventFieldName As String = ProjectApp.FieldConstantToFieldName(SettingsProfile.MajorEventFieldID)
        Try
            ' FAIL is the default; only the finish comparison below can set PASS.
            cpt.Result = CptResult.FAIL

            '1.	Identify the milestones' cost-related fields. 
            '       Turn on “Accounting” table. 
            '       Note any milestones with both Cost and Duration fields populated.
            ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , strMajorEventFieldName, , "does not equal", "")
            Common.SafeFilter(FILTERNAME)

            ProjectApp.SelectSheet()
            oIncompleteNetworkedTasks = ProjectApp.ActiveSelection.Tasks
            If oIncompleteNetworkedTasks Is Nothing Then
                Message.ShowMessage(New ShowMessageBoxArgs("Process must end because there are no tasks identified as milestones. " &
                                    String.Format("Please check the field '{0}'.", strMajorEventFieldName),
                                                           _title, MessageBoxButtons.OK, MessageBoxIcon.Warning))
                Return Nothing
            End If

            '2.	Confirm tasks' cost-related milestone settings are the same for CPL and CPLI (CPT)
            '    For those with the Major Event milestone flag of Yes, set the milestone flag and 
            '       constraint type to No and ASAP, respectively
            '3.	For those with the Major Event milestone flag of Yes, note the constraint type 
            'for...later.

            '4.	Set Filter to find: 
            'a.	incomplete tasks (actual finish field for the task is NA) that are critical (0 Total Slack) that are not LNM
            colMilestonesSnapshot = StoreMilestones(oIncompleteNetworkedTasks)
            ReleaseMilestones(oIncompleteNetworkedTasks)

            'b.	Recalculate the schedule and 
            ProjectApp.CalculateProject()
            Common.SafeFilter("All Tasks")

            'c.	find any task that has had its Total Slack change from 0
            ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , "Total Slack", , "is less than", "0")
            ' The Active field is filtered only on the professional edition from version 14 on.
            If _proj10Pro Then
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Active", "equals", "Yes", "And")
            End If
            Common.SafeFilter(FILTERNAME)

            ProjectApp.SelectSheet()
            oIncompleteNetworkedTasks = ProjectApp.ActiveSelection.Tasks
            ' Any negative slack ends the check with Nothing, so no CPT result is written; the
            ' milestones are still restored in Finally.
            If oIncompleteNetworkedTasks IsNot Nothing Then
                'slack is negative, that's not good. Force the user to resolve slack first before checking this
                Message.ShowMessage(New ShowMessageBoxArgs("The DCMA Critical Path check found negative slack in your schedule. " &
                                                       "Please resolve this in order to continue this check.",
                                                       _title, MessageBoxButtons.OK, MessageBoxIcon.Warning))
                Return Nothing
            End If

            '5.	If none found, for those with a project critical mile-stone (Project Finish) : 
            '	Change the project finish to a value 600 work day later.

            'note that the Project Finish field sometimes returns "assumed zero time" when it's not really set
            '   So set the value as if it returns assumed zero time
            '   This is NOT the same as "NA", it's just zero time added to the current schedule Finish date
            'The amount passed to DaysToMins is expected to be an integer (not decimal) larger than 7
            datCurrentProjectFinishDate = ProjectApp.ActiveProject.ProjectFinish
            ' The 600 working days are added in minutes through the project calendar, e.g. 600 × 8
            ' × 60 = 288000 minutes at 8 hours per day.
            datDeltaProjectFinish = ProjectApp.DateAdd(datCurrentProjectFinishDate, DaystoMins(600, ProjectApp.ActiveProject.HoursPerDay))

            '6.	Change the Filter to find: 
            '   a.	incomplete tasks (actual finish field for the task is NA) that are critical (0 Total Slack) that are not LNM
            Common.SafeFilter("All Tasks")
            ' Overwriting rebuilds the filter, dropping the negative-slack criterion from step c.
            ProjectApp.FilterEdit(FILTERNAME, True, True, True, , , "Total Slack", , "equals", "0") 'remove the negative slack check and just look for 0
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Actual Finish", "equals", "NA", "And")

            'filter out summary tasks
            ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Summary", "equals", "No", "And")
            If _proj10Pro Then
                ProjectApp.FilterEdit(FILTERNAME, True, , , , , "", "Active", "equals", "Yes", "And")
            End If

            'make sure it's active
            Common.SafeFilter(FILTERNAME)

            '7.	Select the tasks with the first 5 early start dates.
            ProjectApp.Sort("Start")
            ProjectApp.SelectSheet()
            oIncompleteNetworkedTasks = ProjectApp.ActiveSelection.Tasks

            If oIncompleteNetworkedTasks Is Nothing Then
                'if there are no critical tasks in the selection that aren't milestones, then we end
                Message.ShowMessage(New ShowMessageBoxArgs("The DCMA Critical Path check cannot continue since there are no incomplete tasks with 0 Total Slack.",
                                                           _title, MessageBoxButtons.OK, MessageBoxIcon.Warning))
                Return Nothing
            Else
                tskLastIncompleteNetworkedTask = oIncompleteNetworkedTasks(1)

                'store, then add 600 work days to this task's duration
                objDurationSnapshot = tskLastIncompleteNetworkedTask.Duration
                tskLastIncompleteNetworkedTask.Duration += DaystoMins(600, ProjectApp.ActiveProject.HoursPerDay)
                ' Set only after the change succeeds, so the catch block puts the snapshot back
                ' only when the duration was changed.
                blnDurationChanged = True

                ' PASS only when the new finish equals the original finish plus the same 600
                ' working days, meaning the lengthened task drives the finish day for day. Any
                ' other finish leaves the FAIL set at the start.
                ProjectApp.CalculateProject()

                'check whether the project finish hasn't moved
                If ProjectApp.ActiveProject.ProjectFinish = datDeltaProjectFinish Then
                    'Project Finish has not moved, since it's compared against a value that includes the extra 600 days (both dates are equal)
                    cpt.Result = CptResult.PASS
                End If

                'this gets saved at the end of the macro, no need to do it here
                cpt.StatusDateWhenRun = StatusDate

                'reset the duration back to its original value
                tskLastIncompleteNetworkedTask.Duration = objDurationSnapshot
                ' Recalculation must happen before the finish is compared with its original value.
                ProjectApp.CalculateProject()

                'remove the temporary task filter
                Common.SafeFilter("All Tasks")

                'Project Finish should now be back to original value datCurrentProjectFinishDate
                If ProjectApp.ActiveProject.ProjectFinish > datCurrentProjectFinishDate Then
                    Message.ShowMessage(New ShowMessageBoxArgs(String.Format("After task ID '{0}' had its duration increased/decreased for the Critical Path Test, ", tskLastIncompleteNetworkedTask.ID) &
                                                               String.Format("the Project Finish date did not pull back to its original value of '{0}'. ", datCurrentProjectFinishDate.ToString) &
                                                               "You should close the schedule without saving, and then determine what network logic caused " &
                                                               "the Project Finish to remain in the future after the duration was reset.",
                                                               _title, MessageBoxButtons.OK, MessageBoxIcon.Warning))
                End If
            End If
        Catch ex As Exception
            If ProjectApp IsNot Nothing Then
                If blnDurationChanged Then
                    tskLastIncompleteNetworkedTask.Duration = objDurationSnapshot
                End If
            End If
            Throw ex
        Finally
            ' Runs on every exit, including early returns and exceptions, so milestones are
            ' restored once they were snapshotted. It is skipped when StoreMilestones returned
            ' Nothing or found no rows.
            If colMilestonesSnapshot IsNot Nothing AndAlso colMilestonesSnapshot.Count > 0 Then
                'handle condition when Check Constraint has not yet been run, but for some reason CPT is triggered outside of the form
                'ResultRow has not yet been added to, so it's not possible to resave anything because doing so saves nothing important anyway

                'step 5.b.	Retrieve values from the Master Tracking file.
                ResetMilestones(colMilestonesSnapshot)

                'The NetworkDelayAnalysis macro was effectively already clearing the filter results with the Clear method
                'The filter was resaved (to add a summary task = no requirement)
                'Therefore after this macro runs, the filter screen has this filter still active,
                ' and running the AG modification could result in a "command is disabled" message display
                ' because macro clearing the filter is not same as user clicking [All Tasks]
                Common.SafeFilter("All Tasks")
            End If
        End Try

        Return cpt
    End Function

    ''' <summary>
    ''' A check that returned Nothing writes no properties.
    ''' </summary>
    Private Sub WriteResultsToSchedule(checkCpt As CptCheck, checkCpli As CpliCheck)
        'see doc: CP Checks macros supporting methodology.docx
        Try
            If checkCpt IsNot Nothing Then
                ' The enum is stored as its number (PASS 0, UNKNOWN 1, FAIL 2), so reordering the
                ' enum changes the meaning of results already saved.
                Common.SetCustomDocumentProperty(checkCpt.ResultTagName, checkCpt.Result, MsoDocProperties.msoPropertyTypeNumber)
                Common.SetCustomDocumentProperty(checkCpt.DateTagName, checkCpt.StatusDateWhenRun, MsoDocProperties.msoPropertyTypeDate)
            End If

            If checkCpli IsNot Nothing Then
                Common.SetCustomDocumentProperty(checkCpli.UIDTagName, checkCpli.TaskUID, MsoDocProperties.msoPropertyTypeNumber)
                Common.SetCustomDocumentProperty(checkCpli.LengthTagName, checkCpli.PathLength, MsoDocProperties.msoPropertyTypeNumber)
                Common.SetCustomDocumentProperty(checkCpli.DateTagName, checkCpli.StatusDateWhenRun, MsoDocProperties.msoPropertyTypeDate)
                Common.SetCustomDocumentProperty(checkCpli.ResultTagName, checkCpli.IndexValue, MsoDocProperties.msoPropertyTypeFloat)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Rows are recorded by ID, not UniqueID, and restored by ID, so no task may be added, deleted
    ''' or renumbered between store and reset. Any error returns Nothing, and then nothing is
    ''' restored.
    ''' </summary>
    Private Function StoreMilestones(oFilteredTasks As Tasks) As List(Of Milestone)
        Dim tskCurrentTask As Task
        Dim tskCurrentMilestone As Milestone
        Dim colFilteredTasks As New List(Of Milestone)

        Try
            For Each tskCurrentTask In oFilteredTasks
                If tskCurrentTask IsNot Nothing Then
                    tskCurrentMilestone = New Milestone With {.ID = tskCurrentTask.ID,
                                                              .ConstType = Nothing,
                                                              .ConstDate = Nothing,
                                                              .Deadline = Nothing}

                    ' Only values that read as dates are kept; others stay Nothing and are not
                    ' written back.
                    If IsDate(tskCurrentTask.ConstraintDate) Then
                        tskCurrentMilestone.ConstDate = tskCurrentTask.ConstraintDate
                    End If
                    If IsNumeric(tskCurrentTask.ConstraintType) Then
                        tskCurrentMilestone.ConstType = CInt(tskCurrentTask.ConstraintType)
                    End If
                    If IsDate(tskCurrentTask.Deadline) Then
                        tskCurrentMilestone.Deadline = tskCurrentTask.Deadline
                    End If

                    colFilteredTasks.Add(tskCurrentMilestone)
                End If
            Next
        Catch ex As Exception
            colFilteredTasks = Nothing
        End Try
        Return colFilteredTasks
    End Function
    ''' <summary>
    ''' A failure part way is reported but not rethrown, so the check continues with whichever tasks
    ''' were already released.
    ''' </summary>
    Private Sub ReleaseMilestones(oFilteredTasks As Tasks)
        Try
            For Each tsk As Task In oFilteredTasks
                If tsk IsNot Nothing Then
                    tsk.ConstraintType = PjConstraint.pjASAP
                    tsk.Deadline = "NA"
                End If
            Next
        Catch ex As Exception
            Message.ShowMessage(New ShowMessageBoxArgs("The process failed to release the milestones in your project. " &
                                    "Please close the file without saving and contact OBTEREL for assistance.",
                                                       _title, MessageBoxButtons.OK, MessageBoxIcon.Warning))
        End Try
    End Sub
    ''' <summary>
    ''' ConstType is an Integer and always numeric, so the constraint type is always rewritten;
    ''' dates and deadlines are written only if a date was saved.
    ''' </summary>
    Private Sub ResetMilestones(milestones As List(Of Milestone))
        Dim savedMilestone As Milestone
        Try
            For Each savedMilestone In milestones
                With ProjectApp.ActiveProject.Tasks(savedMilestone.ID)
                    If IsNumeric(savedMilestone.ConstType) Then
                        .ConstraintType = savedMilestone.ConstType
                    End If

                    If IsDate(savedMilestone.ConstDate) Then
                        .ConstraintDate = savedMilestone.ConstDate
                    End If

                    If IsDate(savedMilestone.Deadline) Then
                        .Deadline = savedMilestone.Deadline
                    End If

                End With
            Next
        Catch ex As Exception
            Message.ShowMessage(New ShowMessageBoxArgs("The milestone field and constraints were not restored properly after performing the check. " &
                                    "Please close the file without saving and contact OBTEREL.",
                                                       _title, MessageBoxButtons.OK, MessageBoxIcon.Warning))
        End Try
    End Sub
    ''' <summary>
    ''' 600 days at 8 hours per day gives 288000 minutes.
    ''' </summary>
    Private Function DaystoMins(sgDays As Single, sgHoursInDay As Single) As Single
        'returns value in minutes, NOT working days
        DaystoMins = sgDays * sgHoursInDay * 60
    End Function
    ''' <summary>
    ''' 480 minutes at 8 hours per day gives 1 day.
    ''' </summary>
    Private Function MinsToDays(sgMinutes As Single, sgHoursInDay As Single) As Single
        MinsToDays = sgMinutes / (60 * sgHoursInDay)
    End Function

End Class
End Namespace
