Imports Microsoft.Office.Interop.MSProject

Namespace MVVM.Model
''' <summary>
''' One constraint row per task. A constraint other than As Soon As Possible is recorded with its
''' date; otherwise the task's deadline is recorded as DEADLINE.
''' </summary>
Public Class IpmdarTaskConstraints
    Public Property TaskID As String
    Public Property TaskConstraintTypeID As String
    Public Property ConstraintDate As String

    ''' <summary>
    ''' Fills the row from one Project task. TaskID comes from TaskKey with the same useGuid flag,
    ''' so callers must use one flag throughout for the IDs to match across rows.
    ''' </summary>
    Public Sub Gather(ByVal msTask As Microsoft.Office.Interop.MSProject.Task, ByVal useGuid As Boolean)
        Try
            Me.TaskID = TaskKey(msTask, useGuid)

            ' The constraint date is taken first for every case. The As Soon As Possible and As
            ' Late As Possible branches below overwrite it, and every other branch keeps it.
            Me.ConstraintDate = FormatDate(msTask.ConstraintDate.ToString)
            Select Case msTask.ConstraintType
                Case PjConstraint.pjASAP
                    ' As Soon As Possible is not exported as a constraint. The row reports the
                    ' task's Deadline date under DEADLINE instead.
                    Me.TaskConstraintTypeID = TaskConstraintType.DEADLINE
                    Me.ConstraintDate = FormatDate(msTask.Deadline.ToString)
                Case PjConstraint.pjALAP
                    Me.TaskConstraintTypeID = TaskConstraintType.AS_LATE_AS_POSSIBLE
                    ' As Late As Possible carries no date, so the date read above is dropped.
                    Me.ConstraintDate = Nothing
                Case PjConstraint.pjMSO
                    Me.TaskConstraintTypeID = TaskConstraintType.MUST_START_ON
                Case PjConstraint.pjMFO
                    Me.TaskConstraintTypeID = TaskConstraintType.MUST_FINISH_ON
                Case PjConstraint.pjSNET
                    Me.TaskConstraintTypeID = TaskConstraintType.START_NO_EARLIER_THAN
                Case PjConstraint.pjSNLT
                    Me.TaskConstraintTypeID = TaskConstraintType.START_NO_LATER_THAN
                Case PjConstraint.pjFNET
                    Me.TaskConstraintTypeID = TaskConstraintType.FINISH_NO_EARLIER_THAN
                Case PjConstraint.pjFNLT
                    Me.TaskConstraintTypeID = TaskConstraintType.FINISH_NO_LATER_THAN
                Case Else
                    ' Only a value matched by none of the cases above lands here, and it keeps the
                    ' constraint date.
                    Me.TaskConstraintTypeID = TaskConstraintType.OTHER
            End Select

            ' Trimming runs after both the type and the final date are set, so it sees the values
            ' that are kept.
            IpmdarConstants.TrimAllProperties(Me)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
End Class
End Namespace
