''' <summary>
''' The IPMDAR profile kept in the schedule's "IPMUDAR-" document properties.
''' </summary>
Public Class IpmdarSettingsTests

    <Fact>
    Public Sub Settings_SavedToScheduleAndReadBack()
        Dim app As Application = Nothing
        Dim prj As Project = NewSchedule(app)
        Dim saved As New IpmdarSettings("Test") With {
            .ContractName = "Alpha", .DurationInDays = True, .ReportingEndDate = #5/31/2026#,
            .WbsElementFieldId = PjField.pjTaskText7, .TaskField2_FieldId = PjField.pjTaskNumber1, .TaskField2_Name = "Weight"}
        saved.SaveSettingsToSchedule()
        ' The count is taken after the first save, so the second save must add no property.
        Dim count As Integer = prj.CustomDocumentProperties.Count
        saved.ContractName = "Beta"
        saved.SaveSettingsToSchedule() ' the second save updates the properties in place

        Assert.Equal(count, prj.CustomDocumentProperties.Count)
        Assert.Equal("Beta", prj.CustomDocumentProperties("IPMUDAR-ContractName").Value)
        ' A new instance reads its values back from the schedule's document properties.
        Dim read As New IpmdarSettings("Test")
        ' A mapped field is read back as both its name ("Text7") and its numeric ID, and
        ' SecurityMarking reads back UNCLASSIFIED although it was never set.
        Assert.Equal({"Beta", "True", "2026-05-31", "Text7", CStr(CLng(PjField.pjTaskText7)), "Number1", "Weight", "UNCLASSIFIED"},
                     {read.ContractName, CStr(read.DurationInDays), read.ReportingEndDate.ToString("yyyy-MM-dd"), read.WbsElement,
                      CStr(read.WbsElementFieldId), read.TaskField2_Field, read.TaskField2_Name, read.SecurityMarking})
        ' An empty result means that the run found no problem.
        Assert.Equal("", read.ValidateForRun())

        app.Projects.Add("Other.mpp") ' a schedule without a profile gives the defaults
        Dim fresh As New IpmdarSettings("Test")
        ' Without a profile, the names are empty and the reporting end date is today.
        Assert.Equal({"", "", Date.Today.ToString("d")}, {fresh.ContractName, fresh.WbsElement, fresh.ReportingEndDate.ToString("d")})
    End Sub

    <Fact>
    Public Sub ValidateForRun_ListsEachFieldThatIsNoTaskField()
        Dim app As Application = Nothing
        NewSchedule(app)
        ' Text9 is a task field, so only the two numeric IDs, which are not, are reported.
        Dim settings As New IpmdarSettings("Test") With {.TaskSubtypeFieldId = 12345, .TaskField3_FieldId = 54321, .WbsElementFieldId = PjField.pjTaskText9}

        ' The findings come back as numbered lines separated by new lines, and empty pieces are
        ' dropped.
        Dim lines As String() = settings.ValidateForRun().Split({vbNewLine}, StringSplitOptions.RemoveEmptyEntries)

        Assert.Equal({"1) The field mapped for TaskSubtype is not a task field of this schedule.",
                      "2) The field mapped for TaskField3 is not a task field of this schedule."}, lines)
    End Sub
End Class
