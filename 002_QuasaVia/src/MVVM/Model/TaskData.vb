' Copies one Microsoft Project task into plain properties. Standard fields are read directly, and
' custom fields are read through field IDs supplied by a SettingsProfile. The constructor does all
' the filling through one call to CreateFromTask, so a Nothing task leaves every property at its
' default. Dates that Project reports as "NA" become Nothing, and blank milestone ID and weight
' become "0", which IsMilestone relies on.
Imports Microsoft.Office.Interop.MSProject
Namespace MVVM.Model
Public Class TaskData
    Public Property Active As Boolean
    Public Property ID As Long
    Public Property UID As Long
    Public Property Name As String
    Public Property OutlineNumber As String
    Public Property OutlineLevel As String
    Public Property Calendar As String
    Public Property Bcr As String
    Public Property WorkPackage As String
    Public Property ControlAccount As String
    Public Property CamPercentComplete As String
    Public Property EVT As String
    Public Property MlsId As String
    Public Property MlsWeight As String
    Public Property BaseWbs As String
    Public Property Exemption As String
    Public Property RiskId As String
    Public Property CostContractCode As String
    Public Property BaselineDuration As Long
    Public Property Start As Date
    Public Property Finish As Date
    Public Property Duration As Long
    Public Property TotalSlack As Long
    Public Property BaselineStart As Date?
    Public Property BaselineFinish As Date?
    Public Property ActualStart As Date?
    Public Property ActualFinish As Date?
    Public Property Summary As Boolean
    Public Property UniqueIDPreds As String
    Public Property UniqueIDSuccs As String
    Public Property OutlineChildren As Tasks
    Public Property OutlineParent As Task

    Public ReadOnly Property IsMilestone As Boolean
        Get
            ' True when either the milestone ID or the weight is anything but "0". A task whose
            ' two fields were blank was set to "0" and so is not a milestone. If the constructor
            ' got Nothing, both stay Nothing, which VB compares as an empty string, so the result
            ' is True.
            Return MlsId <> "0" Or MlsWeight <> "0"
        End Get
    End Property

    ''' <summary>
    ''' Only the listed earned-value technique codes return True. Any other value, including Nothing
    ''' or a blank field, falls to Case Else and returns False.
    ''' </summary>
    Public ReadOnly Property RequiresStartStopMilestones As Boolean
        Get
            Dim result As Boolean

            Select Case EVT
                Case "0/100" : result = True
                Case "10/90" : result = True
                Case "25/75" : result = True
                Case "40/60" : result = True
                Case "50/50" : result = True
                Case "90/10" : result = True
                Case "75/25" : result = True
                Case "60/40" : result = True
                Case "PP" : result = True
                Case "LOE" : result = True
                Case "BE" : result = True
                Case "PC" : result = True
                Case "ES" : result = True
                Case "AE" : result = True
                Case "AP" : result = True
                Case Else : result = False
            End Select

            Return result
        End Get
    End Property

    ''' <summary>
    ''' All population happens here. There is no other way to fill the object besides setting
    ''' properties one by one.
    ''' </summary>
    Public Sub New(task As Task, settingsProfile As SettingsProfile)
        CreateFromTask(task, settingsProfile)
    End Sub

    Private Sub CreateFromTask(task As Task, settingsProfile As SettingsProfile)
        If task IsNot Nothing Then
            ' Active is read by late binding through Object rather than through the typed Task
            ' interface.
            Me.Active = CObj(task).Active
            Me.ID = task.ID
            Me.UID = task.UniqueID
            Me.Name = task.Name
            Me.Summary = task.Summary
            Me.OutlineNumber = task.OutlineNumber
            Me.OutlineChildren = task.OutlineChildren
            Me.OutlineParent = task.OutlineParent
            Me.OutlineLevel = task.OutlineLevel
            Me.Calendar = task.Calendar
            Me.Start = task.Start
            Me.Finish = task.Finish
            Me.Duration = task.Duration
            Me.TotalSlack = task.TotalSlack
            Me.UniqueIDPreds = task.UniqueIDPredecessors
            Me.UniqueIDSuccs = task.UniqueIDSuccessors
            Me.BaselineDuration = task.BaselineDuration
            ' An unset date comes back as a value whose text is "NA", so a task that was never
            ' baselined gets Nothing here. Any other value converts to a Date.
            Me.BaselineStart = If(task.BaselineStart.ToString() <> "NA", task.BaselineStart, Nothing)
            Me.BaselineFinish = If(task.BaselineFinish.ToString() <> "NA", task.BaselineFinish, Nothing)
            Me.ActualStart = If(task.ActualStart.ToString() <> "NA", task.ActualStart, Nothing)
            Me.ActualFinish = If(task.ActualFinish.ToString() <> "NA", task.ActualFinish, Nothing)
            ' GetField takes the numeric field ID held in the profile, cast to Integer, and
            ' returns the field's display text.
            Me.Bcr = task.GetField(CInt(settingsProfile.BcrNumberFieldID))
            Me.WorkPackage = task.GetField(CInt(settingsProfile.WpFieldID))
            Me.ControlAccount = task.GetField(CInt(settingsProfile.CaFieldID))
            Me.EVT = task.GetField(CInt(settingsProfile.EVTFieldID))
            Me.MlsId = task.GetField(CInt(settingsProfile.MlsIdFieldID))
            Me.MlsWeight = task.GetField(CInt(settingsProfile.MlsWeightFieldID))
            Me.Exemption = task.GetField(CInt(settingsProfile.ExemptionsFieldID))
            Me.CamPercentComplete = task.GetField(CInt(settingsProfile.CamPcFieldID))

            ' An ID of zero or less marks an optional field as not configured. BaseWbs and
            ' CostContractCode then stay Nothing, while RiskId gets the literal "NA".
            If settingsProfile.BaseWbsFieldID > 0 Then
                Me.BaseWbs = task.GetField(CInt(settingsProfile.BaseWbsFieldID))
            End If

            If settingsProfile.RiskIdFieldID > 0 Then
                Me.RiskId = task.GetField(CInt(settingsProfile.RiskIdFieldID))
            Else
                Me.RiskId = "NA"
            End If

            If settingsProfile.CostContractFieldID > 0 Then
                Me.CostContractCode = task.GetField(CInt(settingsProfile.CostContractFieldID))
            End If

            ' Normalising blanks to "0" must happen after the GetField reads above, so that
            ' IsMilestone treats an empty field the same as "0".
            If String.IsNullOrEmpty(MlsId) Then
                MlsId = "0"
            End If

            If String.IsNullOrEmpty(MlsWeight) Then
                MlsWeight = "0"
            End If
        End If
    End Sub


End Class
End Namespace
