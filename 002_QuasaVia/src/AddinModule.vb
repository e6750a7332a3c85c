' Hosts the add-in inside Microsoft Project: it registers with COM through Add-in Express, exposes
' the host application, and connects ribbon buttons to views opened through one shared
' ViewManager. Every feature button except Help runs the activation check first if the module is
' not yet activated, and acts only once IsActivated is true. The result is cached, so later clicks
' skip the check. Switching windows enables the task-based buttons only when the active project
' has tasks. Closing Project stops the documentation server and then closes every managed form.
Imports AddinExpress.MSO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports QuasaVia.MVVM.ViewModel
Imports QuasaVia.MVVM.Model
Imports QuasaVia.Core
Imports MSProject = Microsoft.Office.Interop.MSProject

<GuidAttribute("25D4459A-362E-4BB6-A145-7D56CB8E7C88"), ProgIdAttribute("BRIDEVIK.AddinModule")> _
Public Class AddinModule
    Inherits ADXAddinModule
    Public bUIDOpen As Boolean = False
    Public bInspectSchedOpen As Boolean = False
    Public bNavTaskOpen As Boolean = False
    Public bExportBCROpen As Boolean = False
    Public bExportStatusOpen As Boolean = False
    Public bIPMDAROpen As Boolean = False
    ''' <summary>
    ''' Late bound as Object, so the property assignments in CheckActivation are resolved at run
    ''' time against whatever IxveTo.ActivationObject exposes.
    ''' </summary>
    Dim objActv As Object
    Private _isActivated As Boolean = False
    ''' <summary>
    ''' Cached outcome of the last activation check; it starts False, so the first feature click of
    ''' a session calls CheckActivation, and once it is True no further checks run for this module
    ''' instance.
    ''' </summary>
    Property IsActivated() As Boolean
        Get
            Return _isActivated
        End Get
        Set(ByVal Value As Boolean)
            _isActivated = Value
        End Set
    End Property
    ''' <summary>
    ''' Created together with the module and shared by all ribbon handlers, so the show-or-focus
    ''' rules live in ViewManager and CloseAllForms at shutdown reaches every view opened here.
    ''' </summary>
    Public Property ViewWindowManager As New ViewManager()


    Dim bActivated As Boolean = False

    Public HELPURL As String = "https://help.example/wiki/doku.php?id=msproject_addin"
    Private Const IPMSETTINGS_SAVE As String = "SharedFlds_BRIDEVIKUtils"
    Private Const ALLPROFILE As String = "AllProfiles"
    ''' <summary>
    ''' Passed to the activation object as ApplicationName in CheckActivation.
    ''' </summary>
    Private Const UtilsAppName As String = "QuasaVia2026"
    Public HRES_ACTOBJ64 As Integer = -2146233088

#Region " Add-in Express Automatic Code"

    Friend WithEvents AdxRibbonTab As AddinExpress.MSO.ADXRibbonTab
    Friend WithEvents rbnbtn_BRIDEVIK_ImportBaselineEV As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbnbtn_BRIDEVIK_ImportStatus As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbnbtn_BRIDEVIK_ExportStatus As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents adxProjectEvents As AddinExpress.MSO.ADXProjectAppEvents
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents AdxShortcut_Ctrl_Shift_F As AddinExpress.MSO.ADXKeyboardShortcut
    Friend WithEvents rbnbtn_BRIDEVIK_Settings As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbnbtn_About As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbnbtn_BRIDEVIK_ExportBCR As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbnbtn_BRIDEVIK_MLtoPNG As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbnbtn_IPMDAR_Main As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents AdxRibbonSeparator2 As AddinExpress.MSO.ADXRibbonSeparator
    Friend WithEvents rbngrp_BRIDEVIK As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents rbnbtn_BRIDEVIK_RunCpliCpt As AddinExpress.MSO.ADXRibbonButton

    ' Required by Add-in Express - do not modify
    ' it can be modified using the Add-in Express Integration Wizard

#Region " "
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' Creates the container lazily on the first call; later calls return the same instance, so
    ''' designer components all share one container.
    ''' </summary>
    Public Overrides Function GetContainer() As System.ComponentModel.IContainer
        If components Is Nothing Then
            components = New System.ComponentModel.Container
        End If
        GetContainer = components
    End Function
    ''' <summary>
    ''' Runs during COM registration of the assembly and leaves writing the add-in's registration to
    ''' Add-in Express; AddinUnregister mirrors it on unregistration.
    ''' </summary>
    <ComRegisterFunction()> Public Shared Sub AddinRegister(ByVal t As Type)
        ADXAddinModule.ADXRegister(t)
    End Sub
    <ComUnregisterFunction()> Public Shared Sub AddinUnregister(ByVal t As Type)
        ADXAddinModule.ADXUnregister(t)
    End Sub
    Public Overrides Sub UninstallControls()
        MyBase.UninstallControls()
    End Sub
#End Region

#End Region

    Public Sub New()
        MyBase.New()

        ' Must run before InitializeComponent so that any Windows Forms controls created
        ' afterwards get themed visual styles.
        System.Windows.Forms.Application.EnableVisualStyles()
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Shadows the base CurrentInstance with a typed version, so callers can reach members such as
    ''' ViewWindowManager and IsActivated without converting the result themselves.
    ''' </summary>
    Public Shared Shadows ReadOnly Property CurrentInstance() As AddinModule
        Get
            Return CType(ADXAddinModule.CurrentInstance, AddinModule)
        End Get
    End Property

    ''' <summary>
    ''' Typed view of HostApplication for callers that want early-bound Project calls; the handlers
    ''' in this class keep using HostApplication late bound.
    ''' </summary>
    Public ReadOnly Property MSProjectApp() As MSProject._MSProject
        Get
            Return CType(Me.HostApplication, MSProject._MSProject)
        End Get
    End Property
    ''' <summary>
    ''' Reads the settings profile from the active project. A Keywords value of "Draft BRIDEVIK:Alpha" yields
    ''' "Alpha" (the word after the tag), stores it in the BRIDEVIK_Profile custom property and removes
    ''' "BRIDEVIK:Alpha" from Keywords, so later calls read the custom property instead.
    ''' </summary>
    Public Function GetProfileTag() As String
        'function to get bridevik_profile tag from keywords in active project. Note bridevik_profile must also be saved in File Properties
        Dim sKeywords As String
        Dim sProfile As String
        Try
            sKeywords = HostApplication.ActiveProject.BuiltinDocumentProperties.Item("Keywords").value
            ' Only the first "BRIDEVIK:" is read, and the profile runs up to the next space: for
            ' "Draft BRIDEVIK:Alpha Final", InStr gives 7, Mid starts at 7 + 9 = 16 and yields
            ' "Alpha Final", and Split keeps "Alpha". A tag with nothing after it yields and
            ' stores an empty profile.
            If sKeywords <> "" And InStr(sKeywords, "BRIDEVIK:") > 0 Then
                sProfile = Split(Mid(sKeywords, InStr(sKeywords, "BRIDEVIK:") + Len("BRIDEVIK:")), " ")(0)
                ' The custom property is written before Keywords is changed, so the profile is
                ' already saved when the tag is removed.
                Common.SetCustomDocumentProperty("BRIDEVIK_Profile", sProfile, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString)
                ' Replace strips every occurrence of the tag but leaves the surrounding spaces.
                ' Once the tag is gone, the next call takes the Else branch and reads the stored
                ' property.
                HostApplication.ActiveProject.BuiltinDocumentProperties.item("Keywords").value = Replace(HostApplication.ActiveProject.BuiltinDocumentProperties.item("Keywords").value, "BRIDEVIK:" & sProfile, "")
                Return sProfile
            Else
                sProfile = Common.GetCustomDocumentProperty("BRIDEVIK_Profile")
                ' An empty or absent BRIDEVIK_Profile falls back to the "Options" profile.
                If sProfile = "" Then
                    Return "Options"
                End If
                Return sProfile
            End If
        Catch ex As NullReferenceException
            MessageBox.Show("GetProfileTag function failed to retrieve settings profile because there is no active project. Please contact OBTEREL for assistance.", "BRIDEVIK Utilities", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return "Options"
        End Try
    End Function
    ''' <summary>
    ''' Uses a file dialog as a folder picker. With name validation and the file-exists check turned
    ''' off, the user can accept the placeholder name in any existing folder. Choosing C:\Data gives
    ''' FileName "C:\Data\Select Folder", and GetDirectoryName returns "C:\Data". Cancel returns "".
    ''' </summary>
    Public Function BrowseForFolder(ByVal sDisplayTitle As String, ByVal sSelectedPath As String) As String
        ' Displays the dialog for selecting a folder
        Dim ofd As New OpenFileDialog

        ofd.ValidateNames = False
        ' The file needn't exists
        ofd.CheckFileExists = False
        ' But the path has to exists
        ofd.CheckPathExists = True
        'false multiselect
        ofd.Multiselect = False
        ' The dialog title
        ofd.Title = sDisplayTitle
        ' The filename is set to select folder
        ofd.FileName = "Select Folder"
        ' The filter for the type of files. Any file can have this filename
        ofd.Filter = "Select Folder|*.folders"
        ' Check if the directory exists
        If IO.Directory.Exists(sSelectedPath) Then
            ' The control has a valid setting, use it
            ofd.InitialDirectory = sSelectedPath
        Else
            ' The control hasn't a valid setting, the user probably is visiting
            ' this panel for the first time or deleted a directory. Start from My Documents
            ofd.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        End If
        'Return selected path
        If ofd.ShowDialog() = DialogResult.OK Then
            Return IO.Path.GetDirectoryName(ofd.FileName)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Tries the documentation manager first. If that throws, it opens HELPURL in the default
    ''' browser, and only if that also fails does it show the error box. The cursor is reset in the
    ''' inner Finally, so it covers the browser path only.
    ''' </summary>
    Private Sub LaunchHelp()
        Try
            DocumentationManager.Instance.LaunchHelp()

        Catch ex As Exception
            Try
                Cursor.Current = Cursors.AppStarting
                ' Start the default web browser and open the URL
                System.Diagnostics.Process.Start(HELPURL)
            Catch exn As Exception
                MessageBox.Show("The utility encountered a runtime error. Please close your file without saving and contact OBTEREL with the error information below." & vbCrLf & _
                             "Module: AddinModule.vb" & vbCrLf & _
                             "Procedure: LaunchHelp" & vbCrLf & _
                             "Line Number: " & Err.Erl & vbCrLf & _
                             "Error Number: " & Err.Number & vbCrLf & _
                             "Description: " & Err.Description, "BRIDEVIK Utilities Help", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                Cursor.Current = Cursors.Default
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Loads host-window position and version details into the activation object. It then copies
    ''' UpdateAvailable into Common.UpdatePage and the activation state into IsActivated. On any
    ''' exception it shows an error and leaves IsActivated unchanged, so the calling handler opens
    ''' nothing.
    ''' </summary>
    Private Sub CheckActivation()

        Try
            objActv = New IxveTo.ActivationObject

            ' Each coordinate is the host window's near edge plus half its size, scaled by 20: Top
            ' 100 and Height 600 give 2000 + 6000 = 8000.
            objActv.FormTopPosition = (HostApplication.Top * 20) + (HostApplication.Height * 10)
            objActv.FormLeftPosition = (HostApplication.Left * 20) + (HostApplication.Width * 10)
            objActv.ApplicationName = UtilsAppName
            objActv.DisplayName = "BRIDEVIK Utilities"
            objActv.SupportEmailAddress = "support@utilities.example"
            objActv.SupportPhoneNumber = "555-010-0100 ext. 14"
            ' Version parts come from the add-in assembly's own version, split into major, minor
            ' and revision.
            objActv.VersionNumberRev = My.Application.Info.Version.Revision.ToString
            objActv.VersionNumberMinor = My.Application.Info.Version.Minor.ToString
            objActv.VersionNumberMajor = My.Application.Info.Version.Major.ToString
            objActv.MaxUsesNumber = 30
            Common.UpdatePage = objActv.UpdateAvailable
            IsActivated = objActv.IsActivated
            ' The object is released as soon as its results are copied, so nothing from the check
            ' stays alive between clicks.
            objActv = Nothing
        Catch ex As Exception
            MessageBox.Show("The utility encountered a runtime error. Please close your file without saving and contact OBTEREL with the error information below." & vbCrLf & _
                            "Module: AddinModule.vb" & vbCrLf & _
                            "Procedure: CheckActivation" & vbCrLf & _
                            "Line Number: " & Err.Erl & vbCrLf & _
                            "Error Number: " & Err.Number & vbCrLf & _
                            "Description: " & Err.Description, "BRIDEVIK Utilities Help", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Every feature handler follows this shape: activate if needed, re-check, then ask ViewManager
    ''' to show or focus the view. The Boolean passed is True here and for the status import,
    ''' settings, about and PNG views, and False for status export, BCR export and the IPMDAR home
    ''' view; its effect is decided inside ShowOrFocusView.
    ''' </summary>
    Private Sub rbnbtn_BRIDEVIK_ImportBaselineEV_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbnbtn_BRIDEVIK_ImportBaselineEV.OnClick
        If Not CurrentInstance.IsActivated Then
            Call CheckActivation()
        End If
        ' Re-reads the flag after the check rather than using an Else, so one click both activates
        ' and opens the view when activation succeeds.
        If CurrentInstance.IsActivated Then
            ViewWindowManager.ShowOrFocusView(ViewManagerViews.ImportBaselineView, True)
        End If
    End Sub

    Private Sub rbnbtn_BRIDEVIK_ExportStatus_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbnbtn_BRIDEVIK_ExportStatus.OnClick
        If Not CurrentInstance.IsActivated Then
            Call CheckActivation()
        End If
        If CurrentInstance.IsActivated Then
            ViewWindowManager.ShowOrFocusView(ViewManagerViews.ExportStatusView, False)
        End If
    End Sub

    Private Sub rbnbtn_BRIDEVIK_ImportStatus_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbnbtn_BRIDEVIK_ImportStatus.OnClick
        If Not CurrentInstance.IsActivated Then
            Call CheckActivation()
        End If
        If CurrentInstance.IsActivated Then
            ViewWindowManager.ShowOrFocusView(ViewManagerViews.ImportStatusView, True)
        End If
    End Sub

    Private Sub rbnbtn_BRIDEVIK_Settings_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbnbtn_BRIDEVIK_Settings.OnClick
        If Not CurrentInstance.IsActivated Then
            Call CheckActivation()
        End If
        If CurrentInstance.IsActivated Then
            ViewWindowManager.ShowOrFocusView(ViewManagerViews.SettingsView, True)
        End If
    End Sub

    Private Sub rbnbtn_BRIDEVIK_ExportBCR_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbnbtn_BRIDEVIK_ExportBCR.OnClick
        If Not CurrentInstance.IsActivated Then
            Call CheckActivation()
        End If
        If CurrentInstance.IsActivated Then
            ViewWindowManager.ShowOrFocusView(ViewManagerViews.ExportBcrView, False)
        End If
    End Sub

    Private Sub rbnbtn_About_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbnbtn_About.OnClick
        If Not CurrentInstance.IsActivated Then
            Call CheckActivation()
        End If
        If CurrentInstance.IsActivated Then
            ViewWindowManager.ShowOrFocusView(ViewManagerViews.AboutView, True)
        End If
    End Sub

    Private Sub rbnbtn_BRIDEVIK_MLtoPNG_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbnbtn_BRIDEVIK_MLtoPNG.OnClick
        If Not CurrentInstance.IsActivated Then
            Call CheckActivation()
        End If
        If CurrentInstance.IsActivated Then
            ViewWindowManager.ShowOrFocusView(ViewManagerViews.MilesToPngView, True)
        End If
    End Sub

    ''' <summary>
    ''' Runs whenever a Project window becomes active and reads the task count of the now-active
    ''' project, so button states follow whichever project is in front.
    ''' </summary>
    Private Sub adxProjectEvents_WindowActivate(ByVal sender As Object, ByVal hostObj As Object) Handles adxProjectEvents.WindowActivate
        Dim bTasksExist As Boolean = False
        bTasksExist = (HostApplication.ActiveProject.Tasks.Count > 0)
        ' Disable or enable BRIDEVIK feature buttons based on whether tasks exist in the project
        rbnbtn_BRIDEVIK_MLtoPNG.Enabled = bTasksExist
        rbnbtn_BRIDEVIK_ImportStatus.Enabled = bTasksExist
        rbnbtn_BRIDEVIK_ExportStatus.Enabled = bTasksExist
        rbnbtn_BRIDEVIK_ImportBaselineEV.Enabled = bTasksExist
        rbnbtn_BRIDEVIK_ExportBCR.Enabled = bTasksExist
        rbnbtn_IPMDAR_Main.Enabled = bTasksExist

    End Sub

    ''' <summary>
    ''' The documentation server is stopped before the views are closed, so help cannot be
    ''' relaunched from a view during shutdown.
    ''' </summary>
    Private Sub adxProjectEvents_ApplicationBeforeClose(ByVal sender As Object, ByVal info As Object) Handles adxProjectEvents.ApplicationBeforeClose
        DocumentationManager.Instance.StopDocumentationServer()
        ViewWindowManager.CloseAllForms()

    End Sub

    ''' <summary>
    ''' Help skips the activation check and works before activation.
    ''' </summary>
    Private Sub rbnbtn_Help_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbnbtn_Help.OnClick
        LaunchHelp()
    End Sub

    Private Sub rbnbtn_IPMDAR_Main_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbnbtn_IPMDAR_Main.OnClick
        If Not CurrentInstance.IsActivated Then
            Call CheckActivation()
        End If
        If CurrentInstance.IsActivated Then
            ' Opens the IPMDAR home view with False, like the two export views.
            ViewWindowManager.ShowOrFocusView(ViewManagerViews.IpmdarHomeView, False)
        End If
    End Sub

    Private Sub rbnbtn_BRIDEVIK_RunCpliCpt_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbnbtn_BRIDEVIK_RunCpliCpt.OnClick
        If Not CurrentInstance.IsActivated Then
            Call CheckActivation()
        End If
        If CurrentInstance.IsActivated Then
            ' The checks change nothing until the user confirms; the result comes back on
            ' msgConfirm after Message.ShowMessage returns.
            Dim msgConfirm As New ShowMessageBoxArgs("Do you want to run the DCMA Critical Path Length Index and DCMA Critical Path Test checks on your schedule?", "BRIDEVIK Utilities", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
            Message.ShowMessage(msgConfirm, Nothing)
            ' Only an explicit No cancels; any other result, including one left unset by the
            ' message service, runs the checks.
            If msgConfirm.Result <> Windows.Forms.DialogResult.No Then
                Dim runCpliCpt As New MVVM.Model.RunCpliCpt
                ' The Finally restores the default cursor even if RunChecks throws, and the
                ' exception then leaves this handler.
                Try
                    Cursor.Current = Cursors.AppStarting
                    runCpliCpt.RunChecks()
                Finally
                    Cursor.Current = Cursors.Default
                End Try
            End If
        End If
    End Sub

End Class
