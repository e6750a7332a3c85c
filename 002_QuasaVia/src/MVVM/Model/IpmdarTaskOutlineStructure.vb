Namespace MVVM.Model
''' <summary>
''' Places one task in the outline: its parent, when that parent is exported too, and the
''' top-level task it sits under.
''' </summary>
Public Class IpmdarTaskOutlineStructure
    Public Property TaskID As String
    Public Property ParentTaskID As String
    Public Property OutlineRootTaskID As String

    Public Sub Gather(ByVal msTask As Microsoft.Office.Interop.MSProject.Task, ByVal useGuid As Boolean, ByVal hashAllTaskIDs As HashSet(Of String), ByVal sRootID As String)
        Try
            Me.TaskID = TaskKey(msTask, useGuid)
            ' Top-level tasks hang off the project summary task (Unique ID 0), which is not
            ' exported, and a parent outside the export set is left out as well.
            Dim msParent As Microsoft.Office.Interop.MSProject.Task = msTask.OutlineParent
            If msParent IsNot Nothing AndAlso msParent.UniqueID > 0 AndAlso hashAllTaskIDs.Contains(TaskKey(msParent, useGuid)) Then
                Me.ParentTaskID = TaskKey(msParent, useGuid)
            End If
            Me.OutlineRootTaskID = sRootID

            IpmdarConstants.TrimAllProperties(Me)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
End Class
End Namespace
