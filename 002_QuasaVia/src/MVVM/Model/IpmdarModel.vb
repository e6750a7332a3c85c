Imports System.IO
Imports System.IO.Compression
Imports Microsoft.Office.Interop.MSProject
Imports MSProject = Microsoft.Office.Interop.MSProject
Imports Newtonsoft.Json


Namespace MVVM.Model
Public Class IpmdarModel
    Inherits Core.ObservableObject

#Region "Declarations"

    Private Const AllowedEVTS As String = "PP|0/100|10/90|25/75|40/60|50/50|60/40|75/25|90/10|PC|LOE|MW|BE|AE|MWPC"
    Private Const FILTERNAME As String = "IPMDAR Filter"

    Private _projectApp As MSProject.Application
    Private _masterErrorList As New List(Of IpmdarError)

    Public Class SimpleData
        Inherits Core.ObservableObject

        Public Property ID As String
        Public Property Name As String
        Public Property NullString As String

    End Class

    ''' <summary>
    ''' This returns the live list, not a copy. It is cleared at the start of every ExportAll run.
    ''' </summary>
    Public ReadOnly Property MasterErrorList As List(Of IpmdarError)
        Get
            Return _masterErrorList
        End Get
    End Property

    ''' <summary>
    ''' The names and objects arrays are paired by index. Each name is the file written for the
    ''' object at the same index.
    ''' </summary>
    Public _exportNames As String() = {}
    Public _exportObjects As Object() = {}
    Private _bProj10Pro As Boolean = True

#End Region


    Public Sub New()
        Try
            ' If this fails, _bProj10Pro keeps its initial True, and ExportAll reads the host
            ' application again anyway.
            _projectApp = AddinModule.CurrentInstance.HostApplication
            ' support export in 10 Pro versions only
            _bProj10Pro = (CLng(_projectApp.Version) >= 14 AndAlso _projectApp.Edition = PjEditionType.pjEditionProfessional)
        Catch ex As Exception
            ' Do nothing. Should be opened by the user instead.
        End Try
    End Sub


    Public Function ExportAll(settings As IpmdarSettings,
                               reportingEndDate As Date,
                               showDurationInDays As Boolean,
                               useCustomExportLocation As Boolean,
                               Optional customPath As String = "",
                               Optional skipWarnings As Boolean = False) As String
        Try
            ' Clear the master error list for this run.
            _masterErrorList.Clear()
            _projectApp = AddinModule.CurrentInstance.HostApplication

            If Common.InEditMode(_projectApp) Then Return "The export cannot continue while Project is in edit mode."

            Dim prj As MSProject.Project = AddinModule.CurrentInstance.HostApplication.ActiveProject

            Dim sErrProject As String = Me.ValidateProject(prj)
            If Not (sErrProject = "") Then Return "Please correct the Project file issue(s) listed below before continuing:" & vbNewLine & vbNewLine & sErrProject

            ' Validate the settings in the settings profile.
            Dim sSettingsErrors As String = settings.ValidateForRun()
            If Not sSettingsErrors = "" Then
                Return "Please correct the Settings Profile issue(s) listed below before continuing:" & vbNewLine & vbNewLine & sSettingsErrors
            End If

            ' If user hasn't said to skip warnings and they set the Reporting End Date to be beyond the Status Date...
            If Not skipWarnings AndAlso (reportingEndDate > prj.StatusDate OrElse DateDiff(DateInterval.Day, reportingEndDate, prj.StatusDate) >= 21) Then
                ' Return a warning letting them cancel if they want. This is the only warning given by this procedure.
                Return "WARNING: The selected Reporting End Date is either greater than the schedule's Status Date or significantly behind it."
            End If

            ' If the user has the required Project version, apply the filter; otherwise proceed.
            Dim msTasks As MSProject.Tasks = Nothing
            ' Only Professional editions of version 14 or later get the filtered task list. All
            ' other editions export every task in prj.Tasks.
            If _bProj10Pro Then
                ' Define the filter and only apply it if it's available
                _projectApp.FilterEdit(FILTERNAME, True, True, True, , , "Active", , "equals", "Yes", , , False)
                SafeFilter(FILTERNAME)
                _projectApp.SelectSheet()
                ' The selection is taken while the Active filter is applied, so only rows with
                ' Active = Yes are gathered.
                msTasks = _projectApp.ActiveSelection.Tasks
                ' Called with the default "All Tasks" to remove the export filter after the
                ' selection is captured.
                SafeFilter
            Else
                msTasks = prj.Tasks
            End If

            ' Reset export lists.
            ReDim _exportNames(0)
            ReDim _exportObjects(0)

            ' Populate all the export structures and data with what we're going to export.
            Me.GatherAllMetadata(settings, prj)
            Me.GatherAllProjectData(settings, prj)
            Me.GatherAllCalendarData(settings, prj)
            Me.GatherAllTaskData(settings, prj, msTasks)

            ' If we have errors to the point of stopping, we need to show the user their errors.
            If _masterErrorList.Count > 0 Then
                ' Change this value to true if we find a reason to cancel this export.
                Dim bCancelExport As Boolean = False

                ' If we have any "Error" messages, our file isn't valid.
                For Each i As IpmdarError In _masterErrorList
                    ' One ERROR is enough to block the export. Any other severity can be passed by
                    ' skipWarnings.
                    If i.Severity = "ERROR" Then
                        bCancelExport = True
                        Exit For
                    End If
                Next

                ' Cancel the export for Errors and Warnings that we can't just ignore. 
                If bCancelExport Then Return "ERRORS: The process found errors preventing the export. Please resolve the errors and try again."
                ' With skipWarnings set, non-error entries stay in MasterErrorList but the export
                ' proceeds.
                If Not skipWarnings Then Return "WARNING: The process identified minor validation issues."
            End If

            ' If we got this far, we're ready to export.
            Dim sBrowsedPath As String

            If useCustomExportLocation AndAlso Not String.IsNullOrEmpty(customPath) Then
                sBrowsedPath = customPath
            Else
                sBrowsedPath = prj.Path
                ' Validate the path (whether default or custom)
                If Common.IsInvalidFullFileName(sBrowsedPath) Then Return "The default save location for the export file is invalid. Please check your Project file's path or use a custom location."
            End If

            ' Export the JSON objects to the specified location.          
            Me.ExportToJSON(sBrowsedPath)
            Return "SUCCESS: Export completed successfully! Your files are located in: " & sBrowsedPath

        Catch ex As Exception
            ' Every outcome reaches the caller as text. Exceptions rethrown by the gather and
            ' export steps end up here with an "ERROR:" prefix.
            Return $"ERROR: {ex.Message}"
        End Try
    End Function


    Private Sub GatherAllMetadata(settings As IpmdarSettings, prjTarget As Project)
        Try
            Dim tDatasetMetadata As New IpmdarDatasetMetadata
            Dim tTargetSoftware As New IpmdarSoftwareMetadata

            tDatasetMetadata.Gather(settings)
            tTargetSoftware.Gather(_projectApp, prjTarget.Name)

            'These objects will be exported
            Dim objects() As Object = {tDatasetMetadata, tTargetSoftware}
            Dim names() As String = {JSONFileNames.DATASETMETADATA, JSONFileNames.SOURCESOFTWAREMETADATA}

            Me.AddToMasterExport(objects, names)

        Catch ex As Exception
            Throw ex
        End Try

    End Sub


    Private Sub GatherAllProjectData(settings As IpmdarSettings, prjTarget As Project)
        Try

            Dim tProjectScheduleData As New IpmdarProjectScheduleData
            Dim listProjCustomFieldDef As New List(Of IpmdarProjectCustomFieldDefinitions)
            Dim listProjCustomFieldVal As New List(Of IpmdarProjectCustomFieldValues)

            tProjectScheduleData.Gather(prjTarget, settings.DurationInDays)
            GetCustomProjFieldDefsAndVals(settings, listProjCustomFieldDef, listProjCustomFieldVal)

            'These objects will be exported
            Dim objects() As Object = {tProjectScheduleData, listProjCustomFieldDef, listProjCustomFieldVal}
            Dim names() As String = {JSONFileNames.PROJECTSCHEDULEDATA, JSONFileNames.PROJECTCUSTOMFIELDDEFINITIONS, JSONFileNames.PROJECTCUSTOMFIELDVALUES}

            Me.AddToMasterExport(objects, names)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    Private Sub GatherAllCalendarData(settings As IpmdarSettings, prjTarget As Project)
        Try
            Dim tCalendars As IpmdarCalendar
            Dim listCalendars As New List(Of IpmdarCalendar)
            Dim listCalendarShifts As New List(Of IpmdarCalendarWorkshifts)
            Dim listCalendarExceptions As New List(Of IpmdarCalendarExceptions)

            'Handle subprojects
            Dim listProjects As New List(Of Project) From {prjTarget}
            If prjTarget.Subprojects.Count > 0 Then
                For Each orgProject As Subproject In prjTarget.Subprojects
                    listProjects.Add(orgProject.SourceProject)
                Next
            End If

            'Get the calendars.
            For Each prjThis As Project In listProjects
                For Each cal As Calendar In prjThis.BaseCalendars

                    If cal IsNot Nothing Then
                        ' Calendars are matched by name. The master project is listed first, so
                        ' its calendar wins over a same-named subproject calendar.
                        If listCalendars.Where(Function(x) x.Name = cal.Name).Count <= 0 Then

                            tCalendars = New IpmdarCalendar
                            tCalendars.Gather(cal)
                            listCalendars.Add(tCalendars)

                            GetClsCalendarWorkshifts(cal, listCalendarShifts)
                            ' A calendar without working days has no work shift. Find then returns
                            ' Nothing, and no exceptions are gathered for it.
                            GetClsCalendarExceptions(prjTarget, cal, listCalendarShifts.Find(Function(x) x.CalendarID = cal.Name), listCalendarExceptions)
                        End If
                    End If
                Next

            Next

            ' This runs after all calendars are gathered. A calendar with no matching work shift
            ' adds an ERROR, which cancels the export.
            ValidateCalendars(listCalendars, listCalendarShifts)

            'These objects will be exported
            Dim objects() As Object = {listCalendars, listCalendarShifts, listCalendarExceptions}
            Dim names() As String = {JSONFileNames.CALENDARS, JSONFileNames.CALENDARWORKSHIFTS, JSONFileNames.CALENDAREXCEPTIONS}

            Me.AddToMasterExport(objects, names)

        Catch ex As Exception
            Throw ex
        End Try

    End Sub


    Private Sub GatherAllTaskData(settings As IpmdarSettings, prjTarget As Project, msTasks As Tasks)
        Try
            Dim tTasks As IpmdarTasks = Nothing
            Dim listTasks As New List(Of IpmdarTasks)

            Dim tTaskScheduleData As IpmdarTaskScheduleData = Nothing
            Dim listTaskScheduleData As New List(Of IpmdarTaskScheduleData)

            Dim tTaskRelationships As IpmdarTaskRelationships = Nothing
            Dim listTaskRelationships As New List(Of IpmdarTaskRelationships)

            Dim tTaskConstraints As IpmdarTaskConstraints = Nothing
            Dim listTaskConstraints As New List(Of IpmdarTaskConstraints)

            Dim tTaskOutlineStructure As IpmdarTaskOutlineStructure = Nothing
            Dim listTaskOutlineStructure As New List(Of IpmdarTaskOutlineStructure)

            Dim tTaskCustomFieldValues As IpmdarTaskCustomFieldValues = Nothing
            Dim listTaskCustomFieldValues As New List(Of IpmdarTaskCustomFieldValues)

            Dim listTaskCustomFieldDef As New List(Of IpmdarTaskCustomFieldDefinitions)
            Dim dictNamesByField As New Dictionary(Of String, String)

            ' Chooses Guid keys over UniqueID keys for every task, outline and relationship record
            ' in this run.
            Dim bHasSubprojects As Boolean = (prjTarget.Subprojects.Count > 0)
            Dim hashAllTaskUIDs = New HashSet(Of String)
            Dim sRootID As String = "" ' Will store the outline root for the indicated task. Gets set first iteration down. Each task's Outline Root is the top-level parent of the task.

            'Set up master issues to contend with before beginning data retrieval.
            Me.GetCustomTaskFieldDefs(settings, listTaskCustomFieldDef, dictNamesByField)

            'Get a Parent ID flag for each task whether it is or isn't a Parent for later phases. While doing that, populate the full list of Unique IDs.
            For Each tSelTask As Task In msTasks
                If tSelTask IsNot Nothing Then
                    Dim sTaskUID As String

                    If bHasSubprojects Then
                        sTaskUID = CObj(tSelTask).Guid.ToString
                    Else
                        sTaskUID = tSelTask.UniqueID.ToString
                    End If

                    hashAllTaskUIDs.Add(sTaskUID)
                End If
            Next

            ' Parse each task according to the indicated attributes.
            For Each tSelTask As Task In msTasks

                'only make a class from the real (non-blank) rows
                If tSelTask IsNot Nothing AndAlso tSelTask.UniqueID > 0 Then

                    'Get the task for real.
                    tTasks = New IpmdarTasks
                    tTasks.Gather(settings, prjTarget, tSelTask, bHasSubprojects)
                    tTasks.Validate(settings, tSelTask)

                    'Get errors if we found any.
                    If tTasks.ErrorList.Count > 0 Then
                        MasterErrorList.AddRange(tTasks.ErrorList)
                    End If

                    listTasks.Add(tTasks)

                    'Get the schedule data now.
                    tTaskScheduleData = New IpmdarTaskScheduleData
                    tTaskScheduleData.Gather(settings, tSelTask, prjTarget.Calendar.Name, settings.DurationInDays, bHasSubprojects)
                    tTaskScheduleData.Validate(tSelTask)

                    'Get errors if we found any.
                    If tTaskScheduleData.ErrorList.Count > 0 Then
                        MasterErrorList.AddRange(tTaskScheduleData.ErrorList)
                    End If

                    listTaskScheduleData.Add(tTaskScheduleData)

                    'Get the outline structure now
                    If tSelTask.OutlineLevel = 1 Then sRootID = tTasks.ID ' This makes sure that subproject tasks can be cross-checked by Outline Root even if the root of the subproject is a summary row.
                    tTaskOutlineStructure = New IpmdarTaskOutlineStructure
                    tTaskOutlineStructure.Gather(tSelTask, bHasSubprojects, hashAllTaskUIDs, sRootID)
                    listTaskOutlineStructure.Add(tTaskOutlineStructure)

                    'Get Constraints
                    If tSelTask.ConstraintType <> PjConstraint.pjASAP Or IsDate(tSelTask.Deadline) Then
                        tTaskConstraints = New IpmdarTaskConstraints
                        tTaskConstraints.Gather(tSelTask, bHasSubprojects)
                        listTaskConstraints.Add(tTaskConstraints)
                    End If

                    'Get Task Custom Fields Values. First get the count of custom fields defined. Each row is then defined as such.
                    If listTaskCustomFieldDef.Count > 0 Then
                        For rowCounter = 0 To listTaskCustomFieldDef.Count - 1
                            tTaskCustomFieldValues = New IpmdarTaskCustomFieldValues
                            Dim sCFCode As String = listTaskCustomFieldDef(rowCounter).CustomFieldID ' Keep a variable for the CF code.
                            ' dictNamesByField always holds sCFCode, because
                            ' GetCustomTaskFieldDefs adds each definition and its dictionary entry
                            ' together.
                            tTaskCustomFieldValues.Gather(settings, tSelTask, sCFCode, dictNamesByField(sCFCode), _projectApp.FieldNameToFieldConstant(dictNamesByField(sCFCode), PjFieldType.pjTask), bHasSubprojects, listTaskCustomFieldDef(rowCounter).UseLookup) 'DATA RETRIEVAL.                     
                            listTaskCustomFieldValues.Add(tTaskCustomFieldValues)
                        Next
                    End If

                    'Get Task Relationships
                    For Each tRel As TaskDependency In tSelTask.TaskDependencies

                        ' Figure out the "From" value before proceeding.
                        ' To examine as the FromID for all tasks. If this FromID is not in the IDs List, we need to skip this relationship.
                        Dim sRelUID As String
                        If bHasSubprojects Then
                            sRelUID = CObj(tRel.From).Guid.ToString
                        Else
                            sRelUID = tRel.From.UniqueID.ToString
                        End If

                        ' Handle external relationships; otherwise, we get the relationship for real.
                        If tRel.From.ID <> tSelTask.ID AndAlso hashAllTaskUIDs.Contains(sRelUID) Then
                            tTaskRelationships = New IpmdarTaskRelationships
                            tTaskRelationships.Gather(tRel, bHasSubprojects)
                            listTaskRelationships.Add(tTaskRelationships)
                        End If
                    Next

                End If
            Next

            'These objects will be exported
            Dim objects() As Object = {listTasks, listTaskScheduleData, listTaskRelationships,
                                       listTaskOutlineStructure, listTaskConstraints, listTaskCustomFieldDef,
                                       listTaskCustomFieldValues}
            Dim names() As String = {JSONFileNames.TASKS, JSONFileNames.TASKSCHEDULEDATA, JSONFileNames.TASKRELATIONSHIPS,
                                     JSONFileNames.TASKOUTLINESTRUCTURE, JSONFileNames.TASKCONSTRAINTS, JSONFileNames.TASKCUSTOMFIELDDEFINITIONS,
                                     JSONFileNames.TASKCUSTOMFIELDVALUES}
            Me.AddToMasterExport(objects, names)

        Catch ex As Exception
            Throw ex
        End Try

    End Sub


    Private Sub GetCustomProjFieldDefsAndVals(settings As IpmdarSettings, ByRef listProjCustDef As List(Of IpmdarProjectCustomFieldDefinitions), ByRef listProjCustVal As List(Of IpmdarProjectCustomFieldValues))
        ' Get the custom fields and their Values as defined for the project. Name and ID will be applied to both.
        Try
            Dim index As Integer = 1

            ' Probes slots 1 to 10 by property name. Slots whose Name or Value property doesn't
            ' exist on settings are skipped.
            Do While index <= 10
                Dim nameProp As Reflection.PropertyInfo = settings.GetType().GetProperty($"ProjField{index}_Name")
                Dim valueProp As Reflection.PropertyInfo = settings.GetType().GetProperty($"ProjField{index}_Value")
                Dim commentProp As Reflection.PropertyInfo = settings.GetType().GetProperty($"ProjField{index}_Comments")

                If nameProp IsNot Nothing AndAlso valueProp IsNot Nothing Then
                    Dim sFieldName As String = CStr(nameProp.GetValue(settings))
                    Dim sFieldValue As String = CStr(valueProp.GetValue(settings))
                    Dim sFieldComment As String = CStr(commentProp?.GetValue(settings))

                    ' If it's null, then the row has nothing in it.
                    If Not String.IsNullOrEmpty(sFieldName) AndAlso sFieldName <> STARTTEXT_PROJ_NAME Then

                        ' Set up the Definitions fields and strings we need.
                        Dim tThisCustFieldDef As New IpmdarProjectCustomFieldDefinitions
                        ' The ID comes from the slot number, not from the count of kept rows. For
                        ' example, slot 3 is always "FIELD_03", even if slot 2 was skipped.
                        tThisCustFieldDef.CustomFieldID = $"FIELD_{index:D2}"
                        tThisCustFieldDef.Name = sFieldName
                        tThisCustFieldDef.Comments = sFieldComment

                        ' The values class cannot take a null value. We'll use a control to prevent it from being filled.
                        If Not String.IsNullOrEmpty(sFieldValue) AndAlso sFieldValue <> STARTTEXT_PROJ_VALUE Then

                            Dim tThisCustFieldValue As New IpmdarProjectCustomFieldValues
                            tThisCustFieldValue.CustomFieldID = $"FIELD_{index:D2}"
                            tThisCustFieldValue.Value = sFieldValue

                            ' One last trim.
                            IpmdarConstants.TrimAllProperties(tThisCustFieldDef)
                            IpmdarConstants.TrimAllProperties(tThisCustFieldValue)

                            'Add row to the respective lists.
                            listProjCustDef.Add(tThisCustFieldDef)
                            listProjCustVal.Add(tThisCustFieldValue)
                        End If

                    End If
                End If

                index += 1
            Loop

        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    Private Sub GetClsCalendarWorkshifts(msCalendar As Calendar, ByRef listCalShifts As List(Of IpmdarCalendarWorkshifts))
        Try
            Dim tCalendarWorkshifts As New IpmdarCalendarWorkshifts
            tCalendarWorkshifts.Gather(msCalendar)

            'Only add the workshift if it's to be included.
            If tCalendarWorkshifts.HasWorkingDays Then
                listCalShifts.Add(tCalendarWorkshifts)
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    Private Sub GetClsCalendarExceptions(prjTarget As Project, msCal As Calendar, thisCalShift As IpmdarCalendarWorkshifts, listCalExceptions As List(Of IpmdarCalendarExceptions))
        Try

            Dim iDayCount As Long
            Dim dStart As Date
            Dim dCurrent As Date
            Dim tCalExceptions As IpmdarCalendarExceptions

            ' No work shift means there are no reference hours to compare against.
            If thisCalShift Is Nothing Then Exit Sub

            'Make a test date from which we can retrive the period workhours that never changes.
            dStart = CDate(prjTarget.ProjectStart)
            dCurrent = CDate(prjTarget.ProjectStart)

            'Get the iterations between two dates.
            iDayCount = DateDiff("d", prjTarget.ProjectStart, prjTarget.ProjectFinish) + 365   ' add one year in case Project's Timeline View date range is wrong and goes beyond project's end date
            For i As Long = 1 To iDayCount

                'check if the calendar work hours match the default workshift hours.
                If IpmdarConstants.GetPeriodWorkhours(msCal.Period(dCurrent)) = thisCalShift.GetDateWorkHours(dCurrent) Then
                    'do nothing
                Else
                    'The dates mismatch, so let's note that as an exception.
                    tCalExceptions = New IpmdarCalendarExceptions
                    tCalExceptions.CalendarID = msCal.Name
                    tCalExceptions.ExceptionDate = IpmdarConstants.FormatDate(dCurrent.ToString)

                    ' Non-working exception days leave WorkHours unset.
                    If msCal.Period(dCurrent).Working Then tCalExceptions.WorkHours = IpmdarConstants.GetPeriodWorkhours(msCal.Period(dCurrent))

                    'trim the row before committing it.
                    IpmdarConstants.TrimAllProperties(tCalExceptions)

                    'Add the record
                    listCalExceptions.Add(tCalExceptions)
                End If

                'iterate
                dCurrent = DateAdd("d", i, dStart)
            Next

        Catch ex As Exception
            Throw ex
        End Try

    End Sub


    Private Sub ValidateCalendars(ByRef listCals As List(Of IpmdarCalendar), ByRef listCalShifts As List(Of IpmdarCalendarWorkshifts))
        Try
            Dim validate As Boolean
            For i As Integer = 0 To listCals.Count - 1
                validate = False
                For j As Integer = 0 To listCalShifts.Count - 1
                    If listCals(i).ID = listCalShifts(j).CalendarID Then
                        validate = True
                        Exit For
                    End If
                Next

                If Not validate Then
                    Dim myError As New IpmdarError("ERROR", $"Each Calendar must have at least one associated work shift - See calendar '{listCals(i).Name}'", JSONFileNames.CALENDARS)
                    _masterErrorList.Add(myError)
                End If
            Next

        Catch ex As Exception
            Throw ex
        End Try

    End Sub


    Private Sub GetCustomTaskFieldDefs(settings As IpmdarSettings, ByRef listDefs As List(Of IpmdarTaskCustomFieldDefinitions), ByRef dictRealFieldNames As Dictionary(Of String, String))
        ' Get the custom fields IPMDAR Names and Defintions as defined for the project.
        Try

            For index As Integer = 1 To 10
                Dim fieldProp As Reflection.PropertyInfo = settings.GetType().GetProperty($"TaskField{index}_Field")
                Dim nameProp As Reflection.PropertyInfo = settings.GetType().GetProperty($"TaskField{index}_Name")
                Dim commentProp As Reflection.PropertyInfo = settings.GetType().GetProperty($"TaskField{index}_Comments")
                Dim lookupProp As Reflection.PropertyInfo = settings.GetType().GetProperty($"TaskField{index}_UseLookup")

                If fieldProp IsNot Nothing AndAlso nameProp IsNot Nothing Then
                    Dim sFieldEntry As String = CStr(fieldProp.GetValue(settings))
                    Dim sFieldName As String = CStr(nameProp.GetValue(settings))
                    Dim sFieldComment As String = CStr(commentProp?.GetValue(settings))
                    ' If the UseLookup property is missing, lookupProp is Nothing and CBool gives
                    ' False.
                    Dim bUsesLookup As Boolean = CBool(lookupProp?.GetValue(settings))

                    ' If it's null, then the row has nothing in it.
                    If Not String.IsNullOrEmpty(sFieldEntry) AndAlso sFieldEntry <> CBNAVAL Then

                        ' Set up the Definitions fields and strings we need.
                        Dim tThisCustFieldDef As New IpmdarTaskCustomFieldDefinitions
                        ' As with project fields, the ID follows the slot number, so skipped slots
                        ' leave gaps in the numbering.
                        tThisCustFieldDef.CustomFieldID = $"FIELD_{index:D2}"
                        tThisCustFieldDef.Name = sFieldName
                        tThisCustFieldDef.Comments = sFieldComment
                        tThisCustFieldDef.UseLookup = bUsesLookup

                        'Trim the entry
                        IpmdarConstants.TrimAllProperties(tThisCustFieldDef)
                        IpmdarConstants.TrimAllProperties(sFieldEntry)

                        'Add row to the list.
                        listDefs.Add(tThisCustFieldDef)
                        ' Maps each FIELD_nn ID to the Project field name the user chose, which
                        ' GatherAllTaskData turns into a field constant.
                        dictRealFieldNames.Add($"FIELD_{index:D2}", sFieldEntry)
                    End If
                End If
            Next

        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    Private Function ValidateProject(prjTarget As Project) As String
        Try
            Dim iNumOfErrors As Integer = 0
            Dim sErrString As String = ""

            ' This returns at once because every later check reads prjTarget.
            If prjTarget Is Nothing Then
                iNumOfErrors += 1
                sErrString &= iNumOfErrors & ") You must have an active schedule loaded in Microsoft Project." & vbNewLine
                Return sErrString
            End If

            If prjTarget.Subprojects.Count > 0 Then
                For Each orgProject As Subproject In prjTarget.Subprojects
                    If orgProject.SourceProject Is Nothing Then
                        iNumOfErrors += 1
                        sErrString &= iNumOfErrors & ") One or more subprojects in your schedule cannot be accessed. Please ensure all subprojects are available and try again." & vbNewLine
                        ' Reported once, however many subprojects are missing.
                        Exit For
                    End If
                Next
            End If

            If Not IsDate(prjTarget.StatusDate) Then
                iNumOfErrors += 1
                sErrString &= iNumOfErrors & ") The active project must have a valid Status Date in order to continue." & vbNewLine
            End If

            If Not IsDate(prjTarget.ProjectStart) Then
                iNumOfErrors += 1
                sErrString &= iNumOfErrors & ") The active project must have a valid Project Start Date in order to continue." & vbNewLine
            End If

            If Not IsDate(prjTarget.ProjectFinish) Then
                iNumOfErrors += 1
                sErrString &= iNumOfErrors & ") The active project must have a valid Project Finish Date in order to continue." & vbNewLine
            End If

            ' Return the result
            Return sErrString

        Catch ex As Exception
            Throw ex
        End Try
    End Function


    Private Sub ExportToJSON(sFilePath As String)
        Try

            'This is the filepaths to each json object.
            Dim fFiles() As String = Nothing

            'Write files
            Dim fileFullName As String
            Dim jsonNames() As String
            Dim jsonData As String
            Dim objSettings As New JsonSerializerSettings With {.DefaultValueHandling = DefaultValueHandling.Include,
                    .Formatting = Formatting.Indented, .NullValueHandling = NullValueHandling.Include}

            ' Runs one index past the last export object. Indices 0..UBound hold the JSON objects,
            ' and the extra final index writes FileType.txt. fFiles keeps the same index as the
            ' export arrays.
            For i As Integer = 0 To UBound(_exportObjects) + 1
                If i < UBound(_exportObjects) + 1 Then
                    If _exportObjects(i) IsNot Nothing Then ' skip empty object  
                        jsonNames = {sFilePath, _exportNames(i)}

                        ReDim Preserve fFiles(i)
                        fFiles(i) = Path.Combine(jsonNames)
                        ' StreamWriter overwrites any same-named file already in the folder. The
                        ' JSON files are left in place after zipping.
                        Dim textWriter As New StreamWriter(fFiles(i))
                        jsonData = JsonConvert.SerializeObject(_exportObjects(i), objSettings)
                        textWriter.Write(jsonData)
                        textWriter.Close()
                    End If
                Else ' create file type
                    jsonNames = {sFilePath, JSONFileNames.FILETYPE_NAME}
                    jsonData = JSONFileNames.FILETYPE_TEXT

                    ReDim Preserve fFiles(i)
                    fFiles(i) = Path.Combine(jsonNames)
                    Dim textWriter As New StreamWriter(fFiles(i))
                    textWriter.Write(jsonData)
                    textWriter.Close()

                End If
            Next

            'Create the full name of the output
            Dim datetimenow As String = Format(Now, "yyyyMMdd_hhmmtt")
            fileFullName = sFilePath & "\IPMDAR Result - " & datetimenow & ".zip"

            'Zip everything
            If File.Exists(fileFullName) Then
                Dim sZipName As String
                ' Appends " (1)", " (2)" and so on until the name is free, so earlier archives are
                ' kept.
                Dim f As Integer = 1 'I know it's a bad loop, but I want to not destroy old files, so create an increment
                Do
                    sZipName = $"{Path.GetFileNameWithoutExtension(fileFullName)} ({f}).zip"
                    f += 1
                Loop Until Not File.Exists($"{sFilePath}\{sZipName}")

                fileFullName = $"{sFilePath}\{sZipName}"
            End If
            Me.ZipFiles(fileFullName, fFiles)

        Catch ex As Exception
            Throw ex
        End Try


    End Sub


    ''' <summary>
    ''' Appends to the paired name and object arrays. An upper bound of 0 is treated as empty, so
    ''' slot 0 from the reset in ExportAll is overwritten. For example, the first call with 2 items
    ''' gives 0..1, and a following call with 3 items gives 2..4.
    ''' </summary>
    Private Sub AddToMasterExport(oObjects() As Object, oNames() As String)
        Try
            'Track out lengths
            Dim oldLength As Integer = UBound(_exportNames)
            Dim newLength As Integer = UBound(_exportNames) + oNames.GetLength(0)

            'resize arrays
            If oldLength > 0 Then
                oldLength += 1
            Else
                newLength -= 1
            End If

            ReDim Preserve _exportNames(newLength)
            ReDim Preserve _exportObjects(newLength)


            'Put new values in the arrays
            For i As Integer = oldLength To newLength
                _exportNames(i) = oNames(i - oldLength)
                _exportObjects(i) = oObjects(i - oldLength)
            Next

        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    Private Sub ZipFiles(sResultFullName As String, sFiles() As String)
        Try

            ' Nothing to zip when no file was written.
            If sFiles Is Nothing Then Exit Sub

            'Zip everything
            Dim archive As ZipArchive = ZipFile.Open(sResultFullName, ZipArchiveMode.Create)

            For Each file As String In sFiles
                'Add a file to the zip archive being created.
                'The second parameter specifies how to compress the file.
                'The third parameter is the name that the file should have in the archive.
                archive.CreateEntryFromFile(file, Path.GetFileName(file), CompressionLevel.Optimal)
            Next

            'Dispose the zip archive to release the file handle.
            archive.Dispose()

        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    Private Sub SafeFilter(Optional ByVal sFilterName As String = "All Tasks")
        ' Always try to apply the indicated filter from a task view to avoid a crash. Switches the view if it needs to.

        Try
            ' If we need to launch a Task-based view, try to do so before applying any filter.
            If _projectApp.ActiveWindow.TopPane.View.Screen = PjViewScreen.pjTaskSheet _
                Or _projectApp.ActiveWindow.TopPane.View.Screen = PjViewScreen.pjGantt Then

                ' Close all details pane if we're in a Task View (no risk of crashing applying filter).   
                _projectApp.WindowActivate(, , True)
                _projectApp.SelectRow(0)

            End If

            _projectApp.FilterApply(sFilterName)

        Catch ex As Exception
            ' Any failure here replaces the original message with this one. ExportAll returns it
            ' with the "ERROR:" prefix.
            Throw New Exception("The utility failed to focus a task based view to filter your Project file.")
        End Try

    End Sub


End Class
End Namespace
