<System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization", "CA1303:Do not pass literals as localized parameters", MessageId:="AddinExpress.MSO.ADXRibbonTab.set_Caption(System.String)"),  _
 System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization", "CA1303:Do not pass literals as localized parameters", MessageId:="AddinExpress.MSO.ADXRibbonGroup.set_Caption(System.String)"),  _
 System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization", "CA1303:Do not pass literals as localized parameters", MessageId:="AddinExpress.MSO.ADXRibbonButton.set_Description(System.String)"),  _
 System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization", "CA1303:Do not pass literals as localized parameters", MessageId:="AddinExpress.MSO.ADXRibbonButton.set_Caption(System.String)"),  _
 System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization", "CA1303:Do not pass literals as localized parameters", MessageId:="AddinExpress.MSO.ADXAddinModule.set_Description(System.String)"),  _
 System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization", "CA1303:Do not pass literals as localized parameters", MessageId:="AddinExpress.MSO.ADXAddinModule.set_FriendlyName(System.String)")>  _
Partial Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

    'Required by the Add-in Express Add-in Module

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AddinModule))
        Me.AdxRibbonTab = New AddinExpress.MSO.ADXRibbonTab(Me.components)
        Me.rbngrp_BRIDEVIK = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbnbtn_BRIDEVIK_Settings = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbnbtn_BRIDEVIK_ImportStatus = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbnbtn_BRIDEVIK_ExportBCR = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbnbtn_BRIDEVIK_ExportStatus = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbnbtn_IPMDAR_Main = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbnbtn_BRIDEVIK_RunCpliCpt = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.AdxRibbonSeparator2 = New AddinExpress.MSO.ADXRibbonSeparator(Me.components)
        Me.rbnbtn_BRIDEVIK_ImportBaselineEV = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbnbtn_BRIDEVIK_MLtoPNG = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbnbtn_About = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbnbtn_Help = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.adxProjectEvents = New AddinExpress.MSO.ADXProjectAppEvents(Me.components)
        Me.AdxShortcut_Ctrl_Shift_F = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        '
        'AdxRibbonTab
        '
        Me.AdxRibbonTab.Caption = "OBTEREL"
        Me.AdxRibbonTab.Controls.Add(Me.rbngrp_BRIDEVIK)
        Me.AdxRibbonTab.Id = "adxRibbonTab_9eefbd9c90a0499bb32d17946b19ccfd"
        Me.AdxRibbonTab.InsertAfterIdMso = "TabFormat"
        Me.AdxRibbonTab.Ribbons = CType(8589934592, AddinExpress.MSO.ADXRibbons)
        Me.AdxRibbonTab.Shared = True
        '
        'rbngrp_BRIDEVIK
        '
        Me.rbngrp_BRIDEVIK.Caption = "BRIDEVIK Utilities"
        Me.rbngrp_BRIDEVIK.Controls.Add(Me.rbnbtn_BRIDEVIK_Settings)
        Me.rbngrp_BRIDEVIK.Controls.Add(Me.rbnbtn_BRIDEVIK_ImportStatus)
        Me.rbngrp_BRIDEVIK.Controls.Add(Me.rbnbtn_BRIDEVIK_ExportStatus)
        Me.rbngrp_BRIDEVIK.Controls.Add(Me.rbnbtn_BRIDEVIK_ExportBCR)
        Me.rbngrp_BRIDEVIK.Controls.Add(Me.rbnbtn_IPMDAR_Main)
        Me.rbngrp_BRIDEVIK.Controls.Add(Me.rbnbtn_BRIDEVIK_RunCpliCpt)
        Me.rbngrp_BRIDEVIK.Controls.Add(Me.AdxRibbonSeparator2)
        Me.rbngrp_BRIDEVIK.Controls.Add(Me.rbnbtn_BRIDEVIK_ImportBaselineEV)
        Me.rbngrp_BRIDEVIK.Controls.Add(Me.rbnbtn_BRIDEVIK_MLtoPNG)
        Me.rbngrp_BRIDEVIK.Controls.Add(Me.rbnbtn_About)
        Me.rbngrp_BRIDEVIK.Controls.Add(Me.rbnbtn_Help)
        Me.rbngrp_BRIDEVIK.Id = "adxRibbonGroup_78a5fc2498ea42bba392e80aa2d0a0a7"
        Me.rbngrp_BRIDEVIK.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbngrp_BRIDEVIK.Ribbons = CType(8589934592, AddinExpress.MSO.ADXRibbons)
        '
        'rbnbtn_BRIDEVIK_Settings
        '
        Me.rbnbtn_BRIDEVIK_Settings.Caption = "BRIDEVIK Settings"
        Me.rbnbtn_BRIDEVIK_Settings.Description = "Use this window to establish your BRIDEVIK field mappings. These correspond to the 'M" & _
            "ap Data' fields in BRIDEVIK."
        Me.rbnbtn_BRIDEVIK_Settings.Id = "adxRibbonButton_ba338e5b4a3049b0b502262b5adbf49b"
        Me.rbnbtn_BRIDEVIK_Settings.ImageMso = "PageMenu"
        Me.rbnbtn_BRIDEVIK_Settings.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtn_BRIDEVIK_Settings.Ribbons = CType(8589934592, AddinExpress.MSO.ADXRibbons)
        Me.rbnbtn_BRIDEVIK_Settings.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        '
        'rbnbtn_BRIDEVIK_ImportStatus
        '
        Me.rbnbtn_BRIDEVIK_ImportStatus.Caption = "Import Status"
        Me.rbnbtn_BRIDEVIK_ImportStatus.Description = "Use this utility to import that latest schedule status from an BRIDEVIK Status instanc" & _
            "e."
        Me.rbnbtn_BRIDEVIK_ImportStatus.Id = "adxRibbonButton_2ac765fab78b452a9499dc5a3f7b8a2b"
        Me.rbnbtn_BRIDEVIK_ImportStatus.ImageMso = "CopyToPersonalTaskList"
        Me.rbnbtn_BRIDEVIK_ImportStatus.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtn_BRIDEVIK_ImportStatus.Ribbons = CType(8589934592, AddinExpress.MSO.ADXRibbons)
        Me.rbnbtn_BRIDEVIK_ImportStatus.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        '
        'rbnbtn_BRIDEVIK_ExportBCR
        '
        Me.rbnbtn_BRIDEVIK_ExportBCR.Caption = "Export BCR"
        Me.rbnbtn_BRIDEVIK_ExportBCR.Description = "Use this utility to export a target Baseline Change Request to BRIDEVIK."
        Me.rbnbtn_BRIDEVIK_ExportBCR.Id = "adxRibbonButton_46a33351f8554cbaad1904e3b8ad744e"
        Me.rbnbtn_BRIDEVIK_ExportBCR.ImageMso = "ReadingViewTrackChanges"
        Me.rbnbtn_BRIDEVIK_ExportBCR.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtn_BRIDEVIK_ExportBCR.Ribbons = CType(8589934592, AddinExpress.MSO.ADXRibbons)
        Me.rbnbtn_BRIDEVIK_ExportBCR.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        '
        'rbnbtn_BRIDEVIK_ExportStatus
        '
        Me.rbnbtn_BRIDEVIK_ExportStatus.Caption = "Export Status"
        Me.rbnbtn_BRIDEVIK_ExportStatus.Description = "Use this utility to export your schedule's status to BRIDEVIK."
        Me.rbnbtn_BRIDEVIK_ExportStatus.Id = "adxRibbonButton_a6298da4c5a6426d9e58665de48c7409"
        Me.rbnbtn_BRIDEVIK_ExportStatus.ImageMso = "ReturnToTaskList"
        Me.rbnbtn_BRIDEVIK_ExportStatus.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtn_BRIDEVIK_ExportStatus.Ribbons = CType(8589934592, AddinExpress.MSO.ADXRibbons)
        Me.rbnbtn_BRIDEVIK_ExportStatus.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        '
        'rbnbtn_IPMDAR_Main
        '
        Me.rbnbtn_IPMDAR_Main.Caption = "Export IPMDAR"
        Me.rbnbtn_IPMDAR_Main.Description = "Use this utility to create an IPMDAR-SPD export form your schedule."
        Me.rbnbtn_IPMDAR_Main.Id = "adxRibbonButton_1493dc344c3740f784edea2ed3f73359"
        Me.rbnbtn_IPMDAR_Main.ImageMso = "BuildingBlocksCreateTableOfAuthorities"
        Me.rbnbtn_IPMDAR_Main.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtn_IPMDAR_Main.Ribbons = CType(8589934592, AddinExpress.MSO.ADXRibbons)
        Me.rbnbtn_IPMDAR_Main.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        '
        'rbnbtn_BRIDEVIK_RunCpliCpt
        '
        Me.rbnbtn_BRIDEVIK_RunCpliCpt.Caption = "Run CPLI  && CPT"
        Me.rbnbtn_BRIDEVIK_RunCpliCpt.Description = "Run the DCMA 14-Point checks for Critical Path Length Index and Critical Path Tes" & _
            "t. The results are saved as a custom property to your schedule so the results may" & _
            " be viewed in BRIDEVIK."
        Me.rbnbtn_BRIDEVIK_RunCpliCpt.Id = "adxRibbonButton_1ac15744682a4182a14bb26c35bb306d"
        Me.rbnbtn_BRIDEVIK_RunCpliCpt.ImageMso = "FormPreview"
        Me.rbnbtn_BRIDEVIK_RunCpliCpt.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtn_BRIDEVIK_RunCpliCpt.Ribbons = CType(8589934592, AddinExpress.MSO.ADXRibbons)
        Me.rbnbtn_BRIDEVIK_RunCpliCpt.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        '
        'AdxRibbonSeparator2
        '
        Me.AdxRibbonSeparator2.Id = "adxRibbonSeparator_0c23f89218a04b85a587d93f779659d0"
        Me.AdxRibbonSeparator2.Ribbons = CType(8589934592, AddinExpress.MSO.ADXRibbons)
        '
        'rbnbtn_BRIDEVIK_ImportBaselineEV
        '
        Me.rbnbtn_BRIDEVIK_ImportBaselineEV.Caption = "Import Baseline EV Data"
        Me.rbnbtn_BRIDEVIK_ImportBaselineEV.Description = "Use this utility to import the baseline data established in BRIDEVIK to your schedule."
        Me.rbnbtn_BRIDEVIK_ImportBaselineEV.Id = "adxRibbonButton_0028addfa8d441f3ad195dd980925202"
        Me.rbnbtn_BRIDEVIK_ImportBaselineEV.ImageMso = "PivotTableGrandTotalsOnForRowsOnly"
        Me.rbnbtn_BRIDEVIK_ImportBaselineEV.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtn_BRIDEVIK_ImportBaselineEV.Ribbons = CType(8589934592, AddinExpress.MSO.ADXRibbons)
        '
        'rbnbtn_BRIDEVIK_MLtoPNG
        '
        Me.rbnbtn_BRIDEVIK_MLtoPNG.Caption = "MilestonesPro to PNG"
        Me.rbnbtn_BRIDEVIK_MLtoPNG.Description = "Use this utility to transform several Milestones Professional charts to images w" & _
            "hich can be uploaded to BRIDEVIK."
        Me.rbnbtn_BRIDEVIK_MLtoPNG.Id = "adxRibbonButton_58d6377006b041d5aa577f0804fc7ad7"
        Me.rbnbtn_BRIDEVIK_MLtoPNG.ImageMso = "PictureSwapMenu"
        Me.rbnbtn_BRIDEVIK_MLtoPNG.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtn_BRIDEVIK_MLtoPNG.Ribbons = CType(8589934592, AddinExpress.MSO.ADXRibbons)
        '
        'rbnbtn_About
        '
        Me.rbnbtn_About.Caption = "About / Help"
        Me.rbnbtn_About.Description = "Learn more about using the BRIDEVIK Utilities."
        Me.rbnbtn_About.Id = "adxRibbonButton_665fc5f9844041c28eef63540b39ecb4"
        Me.rbnbtn_About.ImageMso = "Info"
        Me.rbnbtn_About.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtn_About.Ribbons = CType(8589934592, AddinExpress.MSO.ADXRibbons)
        '
        'rbnbtn_Help
        '
        Me.rbnbtn_Help.Caption = "Help"
        Me.rbnbtn_Help.Description = "Open the BRIDEVIK Utilities documentation."
        Me.rbnbtn_Help.Id = "adxRibbonButton_9c48fd63e5224494aa84e105dfe39194"
        Me.rbnbtn_Help.ImageMso = "Help"
        Me.rbnbtn_Help.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtn_Help.Ribbons = CType(8589934592, AddinExpress.MSO.ADXRibbons)
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "About.ico")
        Me.ImageList1.Images.SetKeyName(1, "ExportCalendars.ico")
        Me.ImageList1.Images.SetKeyName(2, "ExportStatus.ico")
        Me.ImageList1.Images.SetKeyName(3, "ImportStatus.ico")
        Me.ImageList1.Images.SetKeyName(4, "DownloadUpdate.ico")
        Me.ImageList1.Images.SetKeyName(5, "Help.ico")
        Me.ImageList1.Images.SetKeyName(6, "NavigateTasks.ico")
        Me.ImageList1.Images.SetKeyName(7, "FindUID.ico")
        Me.ImageList1.Images.SetKeyName(8, "InspectSchedule.ico")
        Me.ImageList1.Images.SetKeyName(9, "SetRelMS.ico")
        Me.ImageList1.Images.SetKeyName(10, "Settings.ico")
        Me.ImageList1.Images.SetKeyName(11, "NewTask.ico")
        Me.ImageList1.Images.SetKeyName(12, "IniProj.ico")
        Me.ImageList1.Images.SetKeyName(13, "ImportBSLEV.ico")
        Me.ImageList1.Images.SetKeyName(14, "ExportBCR.ico")
        Me.ImageList1.Images.SetKeyName(15, "MilestonesProtoPNG.ico")
        Me.ImageList1.Images.SetKeyName(16, "DefinePrintStyles.ico")
        '
        'AdxShortcut_Ctrl_Shift_F
        '
        Me.AdxShortcut_Ctrl_Shift_F.ShortcutText = "Ctrl+Shift+F"
        Me.AdxShortcut_Ctrl_Shift_F.SupportedApps = CType(32, AddinExpress.MSO.ADXOfficeHostApp)
        '
        'AddinModule
        '
        Me.AddinName = "BRIDEVIK Utilities"
        Me.HandleShortcuts = True
        Me.Namespace = "OBTEREL"
        Me.RegisterForAllUsers = True
        Me.SupportedApps = CType(32, AddinExpress.MSO.ADXOfficeHostApp)
    End Sub
    Friend WithEvents rbnbtn_Help As AddinExpress.MSO.ADXRibbonButton
End Class
