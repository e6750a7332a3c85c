Imports Microsoft.Office.Interop.MSProject

Namespace MVVM.Model
''' <summary>
''' One link between two exported tasks.
''' </summary>
Public Class IpmdarTaskRelationships
    Public Property PredecessorTaskID As String
    Public Property SuccessorTaskID As String
    Public Property TaskRelationshipTypeID As String

    ''' <summary>
    ''' The predecessor is the dependency's From task and the successor its To task. Both go through
    ''' TaskKey with the one useGuid flag, so the IDs can only match exported task rows keyed the
    ''' same way.
    ''' </summary>
    Public Sub Gather(ByVal msDependency As Microsoft.Office.Interop.MSProject.TaskDependency, ByVal useGuid As Boolean)
        Try
            Me.PredecessorTaskID = TaskKey(msDependency.From, useGuid)
            Me.SuccessorTaskID = TaskKey(msDependency.To, useGuid)

            Select Case msDependency.Type
                Case PjTaskLinkType.pjFinishToFinish
                    Me.TaskRelationshipTypeID = TaskRelationshipType.FINISH_TO_FINISH
                Case PjTaskLinkType.pjStartToFinish
                    Me.TaskRelationshipTypeID = TaskRelationshipType.START_TO_FINISH
                Case PjTaskLinkType.pjStartToStart
                    Me.TaskRelationshipTypeID = TaskRelationshipType.START_TO_START
                ' Finish-to-start and any link type not named above are both reported as
                ' FINISH_TO_START.
                Case Else
                    Me.TaskRelationshipTypeID = TaskRelationshipType.FINISH_TO_START
            End Select

            IpmdarConstants.TrimAllProperties(Me)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
End Class
End Namespace
