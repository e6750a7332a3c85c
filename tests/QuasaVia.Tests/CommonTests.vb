''' <summary>
''' The shared schedule and file helpers in MVVM/Model/Common.vb that the tools rest on.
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
    End Sub

    <Fact>
    Public Sub EnsureUniqueFilename_NumbersTheCopyAfterTheWholeBaseName()
        Dim folder As String = NewFolder()
        Dim original As String = IO.Path.Combine(folder, "status.xlsx notes.xlsx")
        IO.File.WriteAllText(original, "")

        Assert.Equal(IO.Path.Combine(folder, "status.xlsx notes (1).xlsx"), MVVM.Model.Common.EnsureUniqueFilename(original))
        Assert.Equal(IO.Path.Combine(folder, "free.xlsx"), MVVM.Model.Common.EnsureUniqueFilename(IO.Path.Combine(folder, "free.xlsx")))
        IO.Directory.Delete(folder, True)
    End Sub
End Class
