''' <summary>
''' The shared schedule helpers in MVVM/Model/Common.vb that the tools rest on.
''' </summary>
Public Class CommonTests

    <Fact>
    Public Sub ExpandToTask_ExpandsEveryAncestorOnThePath()
        Dim app As Application = Nothing
        Dim prj As Project = NewSchedule(app)
        For level As Integer = 1 To 4 ' A (1) > B (1.1) > C (1.1.1) > D (1.1.1.1)
            prj.Tasks.Add(ChrW(64 + level)).OutlineLevel = level
        Next
        prj.Tasks.Add("E").OutlineLevel = 2 ' a sibling of B off the path

        MVVM.Model.Common.ExpandToTask(prj.Tasks.UniqueID(4))

        Assert.Equal("True|True|True|False|False", String.Join("|", prj.Tasks.Cast(Of Task).Select(Function(t) t.SubtasksShown)))

        Dim top As Task = prj.Tasks.Add("F") ' a top-level task: nothing above it can hide it
        MVVM.Model.Common.ExpandToTask(top)
        Assert.True(top.SubtasksShown)
    End Sub
End Class
