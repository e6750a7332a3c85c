' Turns one Microsoft Project task into a task record for the tasks JSON file and checks it.
' Gather fills the record: it reads eleven configured custom fields from the task, resolving them
' through lookup tables where set, and works out the task type from the task's flags. It then maps
' the earned-value code to a technique plus a detail label and trims the properties. Validate
' reads the properties Gather set, so it must run after Gather. Each failed check is appended to
' ErrorList, which is never cleared here and is kept out of the serialized JSON.
Imports Newtonsoft.Json

Namespace MVVM.Model
Public Class IpmdarTasks
    Private Const AllowedEVTS = "PP|0/100|10/90|25/75|40/60|50/50|60/40|75/25|90/10|PC|LOE|MW|BE|AE|MWPC"
    ''' <summary>
    ''' Passed to every IpmdarError this class creates, so each message names the tasks file it
    ''' belongs to.
    ''' </summary>
    Private Const myFileName As String = JSONFileNames.TASKS
    ''' <summary>
    ''' JsonIgnore keeps the collected errors out of the task record when it is serialized. Calling
    ''' Validate twice on the same instance adds duplicate entries.
    ''' </summary>
    <JsonIgnore()>
    Public ErrorList As New List(Of IpmdarError)

    Public Property ID As String
    Public Property Name As String
    Public Property TaskTypeID As String
    Public Property TaskSubtypeID As String
    Public Property TaskPlanningLevelID As String
    Public Property WBSElementID As String
    Public Property OBSElementID As String
    Public Property ControlAccountID As String
    Public Property WorkPackageID As String
    Public Property IMPElementID As String
    Public Property SOWReference As String
    Public Property SubcontractorReference As String
    Public Property EarnedValueTechniqueID As String
    Public Property OtherEarnedValueTechnique As String
    Public Property SourceSubprojectReference As String
    Public Property SourceTaskReference As String
    Public Property Comments As String

    ''' <summary>
    ''' Runs every check without stopping at the first failure, so one task can add several entries.
    ''' The msTask UniqueID labels each message, and for planning packages the task's EVT field is
    ''' read again.
    ''' </summary>
    Public Sub Validate(ByVal settings As IpmdarSettings, ByVal msTask As Microsoft.Office.Interop.MSProject.Task)
        Try
            'Task Subtype
            Dim thisError As IpmdarError = Nothing
            Dim TaskEVT As String = ""

            ' Nothing means no subtype was gathered, because no field is configured or the lookup
            ' had no match, so there is nothing to check.
            If TaskSubtypeID IsNot Nothing Then
                'Must be one of the allowed values
                If Not (TaskSubtypeID = TaskSubtype.CONTRACTUAL_MILESTONE Or TaskSubtypeID = TaskSubtype.RISK_MITIGATION_TASK Or TaskSubtypeID = TaskSubtype.SCHEDULE_MARGIN Or TaskSubtypeID = TaskSubtype.SCHEDULE_VISIBILITY_TASK) Then
                    thisError = New IpmdarError("ERROR", "[UID " & msTask.UniqueID & "] Invalid Task Subtype - Value must match predetermined list.", myFileName)
                    ErrorList.Add(thisError)
                End If
            End If

            ' Only ACTIVITY tasks need a planning level; Nothing and an empty string both count as
            ' missing.
            If TaskTypeID = TaskType.ACTIVITY Then
                'Must be populated
                If TaskPlanningLevelID Is Nothing OrElse TaskPlanningLevelID = "" Then
                    thisError = New IpmdarError("ERROR", String.Format("[UID {0}] Invalid Task Planning Level - Tasks with type '{1}' must have a Planning Level value.", msTask.UniqueID, "ACTIVITY"), myFileName)
                    ErrorList.Add(thisError)
                End If
            End If

            If TaskPlanningLevelID IsNot Nothing Then
                'Must be one of the allowed values
                If Not (TaskPlanningLevelID = TaskPlanningLevel.ACTIVITY _
                    Or TaskPlanningLevelID = TaskPlanningLevel.CONTROL_ACCOUNT _
                    Or TaskPlanningLevelID = TaskPlanningLevel.PLANNING_PACKAGE _
                    Or TaskPlanningLevelID = TaskPlanningLevel.WORK_PACKAGE _
                    Or TaskPlanningLevelID = TaskPlanningLevel.SUMMARY_LEVEL_PLANNING_PACKAGE) Then
                    thisError = New IpmdarError("ERROR", String.Format("[UID {0}] Invalid Task Planning Level - Value must match predetermined list.", msTask.UniqueID), myFileName)
                    ErrorList.Add(thisError)
                End If

                'If PLANNING_PACKAGE then EVT must be PercentComplete
                If TaskPlanningLevelID = TaskPlanningLevel.PLANNING_PACKAGE Then
                    'Get Task EVT
                    If settings.EarnedValueTechnique.Length > 0 Then
                        'Simplification of the TaskData.
                        'Example: "Network Schedule Performance Charting Method (NSPCM) | Percent complete)"
                        If settings.DictLookupFieldTables.ContainsKey(settings.EarnedValueTechnique) Then
                            ' The raw EVT code is read again from the task instead of using
                            ' EarnedValueTechniqueID, because that property holds the mapped
                            ' technique and GetEVTFromIPMEVT maps "PP" to Nothing. Unlike
                            ' GetCoreField, the lookup here depends only on whether a table exists
                            ' for the field name, not on the UseLookup flag. If the table lacks
                            ' the task's value, TaskEVT stays "".
                            If settings.DictLookupFieldTables(settings.EarnedValueTechnique).ContainsKey(msTask.GetField(settings.EarnedValueTechniqueFieldId)) Then
                                TaskEVT = settings.DictLookupFieldTables(settings.EarnedValueTechnique)(msTask.GetField(settings.EarnedValueTechniqueFieldId))
                            End If
                        Else
                            'Not a Lookup Table... Just get value.
                            TaskEVT = msTask.GetField(settings.EarnedValueTechniqueFieldId)
                        End If
                    End If
                    ' A missing EVT field or a lookup miss leaves TaskEVT as "", so those planning
                    ' packages get this warning too. It is a WARNING, not an ERROR.
                    If TaskEVT <> "PP" Then
                        thisError = New IpmdarError("WARNING", String.Format("[UID {0}] Task Planning Level is '{1}' with EVT not equal to 'PP'", msTask.UniqueID, "PLANNING_PACKAGE"), myFileName)
                        ErrorList.Add(thisError)
                    End If
                End If
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' useGuid chooses whether ID comes from the task's Guid or its UniqueID.
    ''' </summary>
    Public Sub Gather(ByVal settings As IpmdarSettings, ByRef msThisProject As Microsoft.Office.Interop.MSProject.Project, ByVal msTask As Microsoft.Office.Interop.MSProject.Task, ByVal useGuid As Boolean)
        Dim fieldLabel As String = Nothing
        ' The three arrays run in parallel with eleven slots each (upper bound 10). The same index
        ' joins a setting name, its field ID, its lookup flag and the property set in the Select
        ' Case below, so all four must change together.
        Dim fieldNames(10) As String
        Dim fieldIDs(10) As Long
        Dim usesLookups(10) As Boolean
        Dim index As Integer = 0
        Try
            fieldNames(0) = settings.TaskSubtype
            fieldNames(1) = settings.PlanningLevel
            fieldNames(2) = settings.WbsElement
            fieldNames(3) = settings.ObsAssignment
            fieldNames(4) = settings.ControlAccount
            fieldNames(5) = settings.WorkPackageId
            fieldNames(6) = settings.ImpElement
            fieldNames(7) = settings.SowReference
            fieldNames(8) = settings.Subcontractor
            fieldNames(9) = settings.IpmdarComments
            fieldNames(10) = settings.EarnedValueTechnique
            fieldIDs(0) = settings.TaskSubtypeFieldId
            fieldIDs(1) = settings.PlanningLevelFieldId
            fieldIDs(2) = settings.WbsElementFieldId
            fieldIDs(3) = settings.ObsAssignmentFieldId
            fieldIDs(4) = settings.ControlAccountFieldId
            fieldIDs(5) = settings.WorkPackageIdFieldId
            fieldIDs(6) = settings.ImpElementFieldId
            fieldIDs(7) = settings.SowReferenceFieldId
            fieldIDs(8) = settings.SubcontractorFieldId
            fieldIDs(9) = settings.IpmdarCommentsFieldId
            fieldIDs(10) = settings.EarnedValueTechniqueFieldId
            usesLookups(0) = settings.TaskSubtype_UseLookup
            usesLookups(1) = settings.PlanningLevel_UseLookup
            usesLookups(2) = settings.WbsElement_UseLookup
            usesLookups(3) = settings.ObsAssignment_UseLookup
            usesLookups(4) = settings.ControlAccount_UseLookup
            usesLookups(5) = settings.WorkPackageId_UseLookup
            usesLookups(6) = settings.ImpElement_UseLookup
            usesLookups(7) = settings.SowReference_UseLookup
            usesLookups(8) = settings.Subcontractor_UseLookup
            usesLookups(9) = settings.IpmdarComments_UseLookup
            usesLookups(10) = settings.EarnedValueTechnique_UseLookup

            If useGuid Then
                ' CObj makes the Guid read a late-bound call on the COM task object, resolved at
                ' runtime.
                Me.ID = CObj(msTask).Guid.ToString()
            Else
                Me.ID = msTask.UniqueID.ToString
            End If

            Me.Name = msTask.Name
            ' The type comes from the task's summary, milestone and link flags, not from any
            ' configured field.
            Me.TaskTypeID = GetTaskType(msTask)

            ' EarnedValueTechnique is the last index, so after the loop fieldLabel still holds its
            ' label for the OtherEarnedValueTechnique step.
            For index = 0 To UBound(fieldNames)
                fieldLabel = GetCoreField(settings, msTask, fieldNames(index), fieldIDs(index), usesLookups(index))
                Select Case index
                    Case 0 'TaskSubtypeID
                        Me.TaskSubtypeID = fieldLabel
                    Case 1 'TaskPlanningLevelID
                        Me.TaskPlanningLevelID = fieldLabel
                    Case 2 'WBSElementID
                        Me.WBSElementID = fieldLabel
                    Case 3 'OBSElementID
                        Me.OBSElementID = fieldLabel
                    Case 4 'ControlAccountID
                        Me.ControlAccountID = fieldLabel
                    Case 5 'WorkPackageID
                        Me.WorkPackageID = fieldLabel
                    Case 6 'IMPElementID
                        Me.IMPElementID = fieldLabel
                    Case 7 'SOWReference
                        Me.SOWReference = fieldLabel
                    Case 8 'SubcontractorReference
                        Me.SubcontractorReference = fieldLabel
                    Case 9 'Comments
                        Me.Comments = fieldLabel
                    Case 10 'EarnedValueTechniqueID
                        ' Only the EVT slot is transformed. For example "MWPC" becomes MILESTONE,
                        ' while "PP" or an unlisted code gives Nothing.
                        Me.EarnedValueTechniqueID = GetEVTFromIPMEVT(fieldLabel)
                End Select
            Next

            ' Passes the EVT label that EarnedValueTechniqueID came from (the last field read, so
            ' lookup-resolved when the EVT field uses a lookup), e.g. "25/75" gives
            ' OtherEarnedValueTechnique "25/75" and "BE" gives "BCWP Entry".
            If Me.EarnedValueTechniqueID = EarnedValueTechnique.OTHER_DISCRETE Or Me.EarnedValueTechniqueID = EarnedValueTechnique.FIXED_X_Y Then
                Me.OtherEarnedValueTechnique = GetOtherEVT(fieldLabel)
            Else
                Me.OtherEarnedValueTechnique = Nothing
            End If

            'Trim and Truncate where necessary.
            IpmdarConstants.TrimAllProperties(Me)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when the setting name is empty or CBNAVAL, which means no field is
    ''' configured. With useLookup set and a table present, it returns the mapped label, or Nothing
    ''' when the task's raw value is not a key. Otherwise, including useLookup with no table, it
    ''' returns the raw field text.
    ''' </summary>
    Private Function GetCoreField(ByVal settings As IpmdarSettings, ByVal msTask As Microsoft.Office.Interop.MSProject.Task, ByVal sFieldName As String, ByVal lFieldID As Long, ByVal useLookup As Boolean) As String
        'Simplification of the TaskData.
        'Example: "Network Schedule Performance Charting Method (NSPCM) | Percent complete)"
        If sFieldName = "" Or sFieldName = CBNAVAL Then
            Return Nothing
        Else
            If useLookup AndAlso settings.DictLookupFieldTables.ContainsKey(sFieldName) Then
                If settings.DictLookupFieldTables(sFieldName).ContainsKey(msTask.GetField(lFieldID)) Then
                    Return settings.DictLookupFieldTables(sFieldName)(msTask.GetField(lFieldID))
                Else
                    Return Nothing
                End If
            Else
                Return msTask.GetField(lFieldID)
            End If
        End If
    End Function

    ''' <summary>
    ''' Checks run in priority order, so a task that is both summary and milestone reports SUMMARY.
    ''' HAMMOCK needs an empty Predecessors string and LinkedFields true; everything else is
    ''' ACTIVITY.
    ''' </summary>
    Public Function GetTaskType(ByVal msTask As Microsoft.Office.Interop.MSProject.Task) As String
        If msTask.Summary Then
            Return TaskType.SUMMARY
        ElseIf msTask.Milestone Then
            Return TaskType.MILESTONE
        ElseIf msTask.Predecessors = "" And msTask.LinkedFields Then
            Return TaskType.HAMMOCK
        Else
            Return TaskType.ACTIVITY
        End If
    End Function

    ''' <summary>
    ''' Maps the short code to a technique. For example "10/90" becomes FIXED_X_Y, and "MW" and
    ''' "MWPC" both become MILESTONE. Matching is exact, and any code not listed, including "PP",
    ''' returns Nothing.
    ''' </summary>
    Public Function GetEVTFromIPMEVT(ByVal sIPMEVT As String) As String
        Select Case sIPMEVT
            Case "BE"
                Return EarnedValueTechnique.OTHER_DISCRETE
            Case "10/90", "25/75", "40/60", "50/50", "60/40", "75/25", "90/10"
                Return EarnedValueTechnique.FIXED_X_Y
            Case "0/100"
                Return EarnedValueTechnique.FIXED_0_100
            Case "PC"
                Return EarnedValueTechnique.PERCENT_COMPLETE
            Case "LOE"
                Return EarnedValueTechnique.LEVEL_OF_EFFORT
            Case "MW", "MWPC"
                Return EarnedValueTechnique.MILESTONE
            Case "AE"
                Return EarnedValueTechnique.APPORTIONED_EFFORT
            Case Else
                Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' Gives text only for the codes that map to OTHER_DISCRETE or FIXED_X_Y, the two techniques
    ''' Gather calls this for. Any other input returns Nothing.
    ''' </summary>
    Public Function GetOtherEVT(ByVal sOriginalIPMEVT As String) As String
        Select Case sOriginalIPMEVT
            Case "BE"
                Return "BCWP Entry"
            Case "10/90", "25/75", "40/60", "50/50", "60/40", "75/25", "90/10"
                'All 7 Non-PC XY-Rules create FIXED_X_Y EVT
                Return sOriginalIPMEVT
            Case Else
                Return Nothing
        End Select
    End Function
End Class
End Namespace
