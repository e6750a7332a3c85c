' Gather fills this object's string properties from an MS Project project. Each date is passed
' through IpmdarConstants.FormatDate, and the duration unit is chosen by the caller's flag. The
' object is then handed to IpmdarConstants.TrimAllProperties, so callers should read the
' properties only after Gather returns.
Imports MSProject = Microsoft.Office.Interop.MSProject

Namespace MVVM.Model
Public Class IpmdarProjectScheduleData
    Public Property StatusDate As String
    Public Property CurrentStartDate As String
    Public Property CurrentFinishDate As String
    Public Property BaselineStartDate As String
    Public Property BaselineFinishDate As String
    Public Property ActualStartDate As String
    Public Property ActualFinishDate As String
    Public Property DurationUnitsID As String

    Public Sub Gather(prjTarget As MSProject.Project, bDurationInDays As Boolean)
        'ProjectScheduleData
        Dim sActualStart As String = CStr(prjTarget.GetType().InvokeMember("ActualStart", Reflection.BindingFlags.GetProperty, Nothing, prjTarget, Nothing))
        Dim sActualFinish As String = CStr(prjTarget.GetType().InvokeMember("ActualFinish", Reflection.BindingFlags.GetProperty, Nothing, prjTarget, Nothing))
        Me.StatusDate = IpmdarConstants.FormatDate(prjTarget.StatusDate.ToString)
        Me.CurrentStartDate = IpmdarConstants.FormatDate(prjTarget.ProjectStart.ToString)
        Me.CurrentFinishDate = IpmdarConstants.FormatDate(prjTarget.ProjectFinish.ToString)
        Me.BaselineStartDate = IpmdarConstants.FormatDate(prjTarget.BaselineStart.ToString)
        Me.BaselineFinishDate = IpmdarConstants.FormatDate(prjTarget.BaselineFinish.ToString)
        Me.ActualStartDate = IpmdarConstants.FormatDate(sActualStart)
        Me.ActualFinishDate = IpmdarConstants.FormatDate(sActualFinish)
        ' Only True selects DAYS; False selects HOURS.
        If bDurationInDays = True Then
            Me.DurationUnitsID = DurationUnits.DAYS
        Else
            Me.DurationUnitsID = DurationUnits.HOURS
        End If
        ' Trimming comes last so that it covers every property assigned above, including
        ' DurationUnitsID.
        IpmdarConstants.TrimAllProperties(Me)
    End Sub
End Class
End Namespace
