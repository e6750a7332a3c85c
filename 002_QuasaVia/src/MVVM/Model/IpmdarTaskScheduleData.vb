Imports Newtonsoft.Json

Namespace MVVM.Model
''' <summary>
''' The dates and durations of one task. Durations are in days or hours as the export asks,
''' rounded to two places; dates pass through FormatDate, so "NA" gives Nothing.
''' </summary>
Public Class IpmdarTaskScheduleData
    Private Const myFileName As String = JSONFileNames.TASKSCHEDULEDATA
    <JsonIgnore()>
    Public ErrorList As New List(Of IpmdarError)

    Public Property TaskID As String
    Public Property CalendarID As String
    Public Property CurrentDuration As Decimal
    Public Property CurrentStartDate As String
    Public Property CurrentFinishDate As String
    Public Property BaselineDuration As Decimal?
    Public Property BaselineStartDate As String
    Public Property BaselineFinishDate As String
    Public Property ActualStartDate As String
    Public Property ActualFinishDate As String
    Public Property TotalFloatDuration As Decimal
    Public Property PhysicalPercentComplete As Decimal

    Public Sub Gather(ByVal settings As IpmdarSettings, ByVal msTask As Microsoft.Office.Interop.MSProject.Task, ByVal sCalendarName As String, ByVal bDurationInDays As Boolean, ByVal useGuid As Boolean)
        Try
            Dim dHoursPerDay As Decimal = 1
            If bDurationInDays Then dHoursPerDay = msTask.Parent.HoursPerDay

            Me.TaskID = TaskKey(msTask, useGuid)
            ' "None" means the task follows the project calendar.
            If msTask.Calendar = "None" Then
                Me.CalendarID = sCalendarName
            Else
                Me.CalendarID = msTask.Calendar
            End If

            ' Project gives durations and slack in minutes.
            Me.CurrentDuration = Math.Round(MinsToHrs(msTask.Duration) / dHoursPerDay, 2)
            Me.TotalFloatDuration = Math.Round(MinsToHrs(msTask.TotalSlack) / dHoursPerDay, 2)
            Me.CurrentStartDate = FormatDate(msTask.Start.ToString)
            Me.CurrentFinishDate = FormatDate(msTask.Finish.ToString)
            Me.BaselineStartDate = FormatDate(msTask.BaselineStart.ToString)
            Me.BaselineFinishDate = FormatDate(msTask.BaselineFinish.ToString)
            ' A task without a baseline has no baseline duration either.
            If Me.BaselineStartDate IsNot Nothing Then Me.BaselineDuration = Math.Round(MinsToHrs(msTask.BaselineDuration) / dHoursPerDay, 2)
            Me.ActualStartDate = FormatDate(msTask.ActualStart.ToString)
            Me.ActualFinishDate = FormatDate(msTask.ActualFinish.ToString)
            Me.PhysicalPercentComplete = msTask.PhysicalPercentComplete

            IpmdarConstants.TrimAllProperties(Me)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Call after Gather. Errors are appended to ErrorList.
    ''' </summary>
    Public Sub Validate(ByVal msTask As Microsoft.Office.Interop.MSProject.Task)
        If Me.ActualFinishDate IsNot Nothing AndAlso Me.ActualStartDate Is Nothing Then
            ErrorList.Add(New IpmdarError("ERROR", "[UID " & msTask.UniqueID & "] Task has an Actual Finish but no Actual Start.", myFileName))
        End If
        If (Me.BaselineStartDate Is Nothing) <> (Me.BaselineFinishDate Is Nothing) Then
            ErrorList.Add(New IpmdarError("WARNING", "[UID " & msTask.UniqueID & "] Task has only one of Baseline Start and Baseline Finish.", myFileName))
        End If
    End Sub
End Class
End Namespace
