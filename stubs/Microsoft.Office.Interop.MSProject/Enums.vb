' Stand-in for the Microsoft Project type library (Microsoft.Office.Interop.MSProject), which is COM and not to be had
' here: the enums the add-in names. PjField holds the task fields the add-in names or reads; its values are this
' stand-in's own numbering, kept only consistent within it.
Namespace Microsoft.Office.Interop.MSProject

    Public Enum PjField
        pjTaskActualCost = 188743680
        pjTaskActualDuration = 188743681
        pjTaskActualFinish = 188743682
        pjTaskActualStart = 188743683
        pjTaskActive = 188743684
        pjTaskBaselineCost = 188743685
        pjTaskBaselineDuration = 188743686
        pjTaskBaselineFinish = 188743687
        pjTaskBaselineStart = 188743688
        pjTaskCalendar = 188743689
        pjTaskConstraintDate = 188743690
        pjTaskConstraintType = 188743691
        pjTaskContact = 188743692
        pjTaskCost = 188743693
        pjTaskDeadline = 188743694
        pjTaskDuration = 188743695
        pjTaskFinish = 188743696
        pjTaskFreeSlack = 188743697
        pjTaskHyperlink = 188743698
        pjTaskHyperlinkAddress = 188743699
        pjTaskHyperlinkSubAddress = 188743700
        pjTaskID = 188743701
        pjTaskMilestone = 188743702
        pjTaskName = 188743703
        pjTaskNotes = 188743704
        pjTaskPercentComplete = 188743705
        pjTaskPhysicalPercentComplete = 188743706
        pjTaskPredecessors = 188743707
        pjTaskPriority = 188743708
        pjTaskResourceNames = 188743709
        pjTaskStart = 188743710
        pjTaskSuccessors = 188743711
        pjTaskSummary = 188743712
        pjTaskTotalSlack = 188743713
        pjTaskType = 188743714
        pjTaskUniqueID = 188743715
        pjTaskWBS = 188743716
        pjTaskWork = 188743717
        pjTaskText1 = 188743718
        pjTaskText2 = 188743719
        pjTaskText3 = 188743720
        pjTaskText4 = 188743721
        pjTaskText5 = 188743722
        pjTaskText6 = 188743723
        pjTaskText7 = 188743724
        pjTaskText8 = 188743725
        pjTaskText9 = 188743726
        pjTaskText10 = 188743727
        pjTaskText11 = 188743728
        pjTaskText12 = 188743729
        pjTaskText13 = 188743730
        pjTaskText14 = 188743731
        pjTaskText15 = 188743732
        pjTaskText16 = 188743733
        pjTaskText17 = 188743734
        pjTaskText18 = 188743735
        pjTaskText19 = 188743736
        pjTaskText20 = 188743737
        pjTaskText21 = 188743738
        pjTaskText22 = 188743739
        pjTaskText23 = 188743740
        pjTaskText24 = 188743741
        pjTaskText25 = 188743742
        pjTaskText26 = 188743743
        pjTaskText27 = 188743744
        pjTaskText28 = 188743745
        pjTaskText29 = 188743746
        pjTaskText30 = 188743747
        pjTaskNumber1 = 188743748
        pjTaskNumber2 = 188743749
        pjTaskNumber3 = 188743750
        pjTaskNumber4 = 188743751
        pjTaskNumber5 = 188743752
        pjTaskNumber6 = 188743753
        pjTaskNumber7 = 188743754
        pjTaskNumber8 = 188743755
        pjTaskNumber9 = 188743756
        pjTaskNumber10 = 188743757
        pjTaskNumber11 = 188743758
        pjTaskNumber12 = 188743759
        pjTaskNumber13 = 188743760
        pjTaskNumber14 = 188743761
        pjTaskNumber15 = 188743762
        pjTaskNumber16 = 188743763
        pjTaskNumber17 = 188743764
        pjTaskNumber18 = 188743765
        pjTaskNumber19 = 188743766
        pjTaskNumber20 = 188743767
        pjTaskFlag1 = 188743768
        pjTaskFlag2 = 188743769
        pjTaskFlag3 = 188743770
        pjTaskFlag4 = 188743771
        pjTaskFlag5 = 188743772
        pjTaskFlag6 = 188743773
        pjTaskFlag7 = 188743774
        pjTaskFlag8 = 188743775
        pjTaskFlag9 = 188743776
        pjTaskFlag10 = 188743777
        pjTaskFlag11 = 188743778
        pjTaskFlag12 = 188743779
        pjTaskFlag13 = 188743780
        pjTaskFlag14 = 188743781
        pjTaskFlag15 = 188743782
        pjTaskFlag16 = 188743783
        pjTaskFlag17 = 188743784
        pjTaskFlag18 = 188743785
        pjTaskFlag19 = 188743786
        pjTaskFlag20 = 188743787
        pjTaskDate1 = 188743788
        pjTaskDate2 = 188743789
        pjTaskDate3 = 188743790
        pjTaskDate4 = 188743791
        pjTaskDate5 = 188743792
        pjTaskDate6 = 188743793
        pjTaskDate7 = 188743794
        pjTaskDate8 = 188743795
        pjTaskDate9 = 188743796
        pjTaskDate10 = 188743797
        pjTaskStart1 = 188743798
        pjTaskStart2 = 188743799
        pjTaskStart3 = 188743800
        pjTaskStart4 = 188743801
        pjTaskStart5 = 188743802
        pjTaskStart6 = 188743803
        pjTaskStart7 = 188743804
        pjTaskStart8 = 188743805
        pjTaskStart9 = 188743806
        pjTaskStart10 = 188743807
        pjTaskFinish1 = 188743808
        pjTaskFinish2 = 188743809
        pjTaskFinish3 = 188743810
        pjTaskFinish4 = 188743811
        pjTaskFinish5 = 188743812
        pjTaskFinish6 = 188743813
        pjTaskFinish7 = 188743814
        pjTaskFinish8 = 188743815
        pjTaskFinish9 = 188743816
        pjTaskFinish10 = 188743817
        pjTaskCost1 = 188743818
        pjTaskCost2 = 188743819
        pjTaskCost3 = 188743820
        pjTaskCost4 = 188743821
        pjTaskCost5 = 188743822
        pjTaskCost6 = 188743823
        pjTaskCost7 = 188743824
        pjTaskCost8 = 188743825
        pjTaskCost9 = 188743826
        pjTaskCost10 = 188743827
        pjTaskDuration1 = 188743828
        pjTaskDuration2 = 188743829
        pjTaskDuration3 = 188743830
        pjTaskDuration4 = 188743831
        pjTaskDuration5 = 188743832
        pjTaskDuration6 = 188743833
        pjTaskDuration7 = 188743834
        pjTaskDuration8 = 188743835
        pjTaskDuration9 = 188743836
        pjTaskDuration10 = 188743837
        pjTaskOutlineCode1 = 188743838
        pjTaskOutlineCode2 = 188743839
        pjTaskOutlineCode3 = 188743840
        pjTaskOutlineCode4 = 188743841
        pjTaskOutlineCode5 = 188743842
        pjTaskOutlineCode6 = 188743843
        pjTaskOutlineCode7 = 188743844
        pjTaskOutlineCode8 = 188743845
        pjTaskOutlineCode9 = 188743846
        pjTaskOutlineCode10 = 188743847
    End Enum

    Public Enum PjFieldType
        pjTask = 0
    End Enum

    ''' <summary>Custom field IDs; the same numbers as the PjField members of the custom fields (Visual Basic needs one member).</summary>
    Public Enum PjCustomField
        ''' <summary>
        ''' Only this one member is declared here. Project's PjCustomField lists a constant for
        ''' every custom field, so in this stub any other custom field can be given only as a
        ''' converted number.
        ''' </summary>
        pjCustomTaskText1 = PjField.pjTaskText1
    End Enum

    Public Enum PjCalculation
        pjManual = 0
        pjAutomatic = -1
    End Enum

    Public Enum PjConstraint
        pjASAP = 0
        pjALAP = 1
        pjMSO = 2
        pjMFO = 3
        pjSNET = 4
        pjSNLT = 5
        pjFNET = 6
        pjFNLT = 7
    End Enum

    Public Enum PjEditionType
        pjEditionProfessional = 1
    End Enum

    Public Enum PjViewScreen
        pjGantt = 1
        pjTaskSheet = 13
    End Enum

    Public Enum PjValueListItem
        pjValueListValue = 0
        pjValueListDescription = 1
    End Enum

    Public Enum PjTaskLinkType
        pjFinishToFinish = 0
        pjFinishToStart = 1
        pjStartToFinish = 2
        pjStartToStart = 3
    End Enum

End Namespace
