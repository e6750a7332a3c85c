''' <summary>
''' The BRIDEVIK Settings profile kept in the schedule's "IPMU-" document properties.
''' </summary>
Public Class SettingsProfileTests

    ''' <summary>
    ''' Round trip: one profile writes its field choices to the schedule, a second one reads them
    ''' back, and IsValid is then checked with a required field cleared and with an unknown field
    ''' ID.
    ''' </summary>
    <Fact>
    Public Sub Profile_WrittenToScheduleReadBackAndChecked()
        Dim app As Application = Nothing
        ' NewSchedule makes this application the add-in module's host, so profile writes and reads
        ' go to this schedule.
        Dim prj As Project = NewSchedule(app)
        Dim written As New SettingsProfile With {
            .EVTFieldID = PjField.pjTaskText1, .WpFieldID = PjField.pjTaskText2, .MlsIdFieldID = PjField.pjTaskText3,
            .MlsWeightFieldID = PjField.pjTaskNumber1, .ExemptionsFieldID = PjField.pjTaskText4, .CamPcFieldID = PjField.pjTaskNumber2,
            .BcrNumberFieldID = PjField.pjTaskText5, .CaFieldID = PjField.pjTaskText6, .MajorEventFieldID = PjField.pjTaskFlag1,
            .BaseWbsFieldID = -1, .CostContractFieldID = -1, .RiskIdFieldID = -1, .UseCustomLocations = True}
        written.WriteToSchedule()

        ' The test expects a newly constructed profile to already hold the values written above.
        Dim read As New SettingsProfile
        Assert.Equal({CLng(PjField.pjTaskText1), CLng(PjField.pjTaskNumber1), CLng(PjField.pjTaskFlag1), -1L}, {read.EVTFieldID, read.MlsWeightFieldID, read.MajorEventFieldID, read.RiskIdFieldID})
        Assert.True(read.UseCustomLocations)
        Assert.True(read.IsValid()) ' Risk ID, Base WBS and Cost Contract may stay undefined
        ' -1 marks a field as undefined, which Major Event is not allowed to be.
        read.MajorEventFieldID = -1
        Assert.False(read.IsValid())
        read.MajorEventFieldID = 12345 ' no field of Project
        Assert.False(read.IsValid())
    End Sub

    <Fact>
    Public Sub ProfileTag_TakenFromKeywordsIntoTheScheduleOnce()
        Dim app As Application = Nothing
        Dim prj As Project = NewSchedule(app)
        ' The tag is the text after "BRIDEVIK:". "Draft " is what should remain in Keywords.
        prj.BuiltinDocumentProperties("Keywords").Value = "Draft BRIDEVIK:Alpha"

        ' The first call is expected to remove the tag from Keywords and store "Alpha" in the
        ' BRIDEVIK_Profile custom property.
        Assert.Equal("Alpha", AddinModule.CurrentInstance.GetProfileTag())
        Assert.Equal("Draft ", prj.BuiltinDocumentProperties("Keywords").Value)
        Assert.Equal("Alpha", prj.CustomDocumentProperties("BRIDEVIK_Profile").Value)
        Assert.Equal("Alpha", AddinModule.CurrentInstance.GetProfileTag()) ' now read from the custom property
    End Sub
End Class
