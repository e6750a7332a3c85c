' Applies a status workbook to the active Microsoft Project schedule and builds an Excel report of
' the outcome. The public ImportStatus copies the chosen workbook and opens the copy in a new
' Excel instance. It mirrors the copy's first sheet into a new sheet starting at column 9, then
' runs, in order, header creation, FindCriticalIssues, the private ImportStatus overload that
' writes actuals and forecasts into tasks, CreateResultsReport and FormatResultsReport. The
' column-index fields are shared state: every step addresses the report through them, and
' FormatResultsReport shifts most of them by one after inserting a Task ID column. sIDArr carries
' row and task ID pairs from CreateResultsReport to FormatResultsReport, and _hasOgData carries a
' finding of FindCriticalIssues to ClearIssueDataColumns.
Imports System.IO
Imports System.Windows
Imports QuasaVia.Core
Imports QuasaVia.MVVM.View
Imports QuasaVia.MVVM.ViewModel
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.Excel.XlPasteType
Imports Microsoft.Office.Interop.Excel.XlPasteSpecialOperation
Imports Microsoft.Office.Interop.MSProject
Imports Microsoft.VisualBasic.FileIO
Imports Application = Microsoft.Office.Interop.Excel.Application
Imports MSProj = Microsoft.Office.Interop.MSProject
Imports OpenFileDialog = Microsoft.Win32.OpenFileDialog
Imports MessageBoxButtons = System.Windows.Forms.MessageBoxButtons
Imports MessageBoxIcon = System.Windows.Forms.MessageBoxIcon

Namespace MVVM.Model
''' <summary>
''' Each instance is bound at construction to a view, its view model and a Project application. The
''' view model supplies the OverrideIssues and SetPhysPcToCamPc options and receives progress
''' through SetStatus.
''' </summary>
Public Class ImportStatusModel
    ''' <summary>
    ''' _currentStep counts the SetStatus calls made with updateStep True. A run that applies status
    ''' makes five such calls (opening Excel, initial calculation, headers, critical issue search,
    ''' formatting), matching _totalSteps. A run stopped by critical issues makes four.
    ''' </summary>
    Private _currentStep As Integer = 0
    Private _totalSteps As Integer = 5
    ''' <summary>
    ''' Supplies the Project field IDs for control account, work package and CAM percent complete;
    ''' ImportStatus stops before doing anything when IsValid reports false.
    ''' </summary>
    Private _settingsProfile As New SettingsProfile()

    Private Const TITLE As String = "Import Status"

    Public Property ViewWindow As ImportStatusView
    Public Property ViewModel As ImportStatusViewModel
    Public Property ProjectApp As MSProj.Application
    ''' <summary>
    ''' Captured once in the constructor from ActiveProject. FindCriticalIssues and
    ''' CreateResultsReport look tasks up here, while the private ImportStatus overload reads
    ''' ProjectApp.ActiveProject at call time.
    ''' </summary>
    Public Property ThisProject As MSProj.Project

#Region "Global Variables that define the necessary column numbers in the spreadsheet"

    ''' <summary>
    ''' Columns 1 to 8 hold task information written by CreateResultsReport: control account,
    ''' package, description and five optional custom fields. They lie left of the copied import
    ''' data.
    ''' </summary>
    Private iCACol As Long = 1
    Private iPkgCol As Long = 2
    Private iDescCol As Long = 3
    Private iField1Col As Long = 4
    Private iField2Col As Long = 5
    Private iField3Col As Long = 6
    Private iField4Col As Long = 7
    Private iField5Col As Long = 8
    ''' <summary>
    ''' Columns 9 to 15 hold the import sheet's first seven columns, because the copy is placed with
    ''' its first column at iUIDCol. Import column 1 (UID) lands in 9, column 2 (CAM PC) in 10, and
    ''' so on, with import column 7, read as duration, in 15.
    ''' </summary>
    Private iUIDCol As Long = 9
    Private iCAMPCCol As Long = 10
    Private iFSCol As Long = 11
    Private iFFCol As Long = 12
    Private iASCol As Long = 13
    Private iAFCol As Long = 14
    Private iDurCol As Long = 15


    ''' <summary>
    ''' Columns 16 to 23 receive the schedule's values after the update. Each of 16 to 22 sits
    ''' exactly seven columns right of its input counterpart, which FormatResultsReport relies on
    ''' through adjPC = 7 when it builds comparison formulas.
    ''' </summary>
    Private iUIDResCol As Long = 16
    Private iCAMPCResCol As Long = 17
    Private iFSResCol As Long = 18
    Private iFFResCol As Long = 19
    Private iASResCol As Long = 20
    Private iAFResCol As Long = 21
    Private iDurResCol As Long = 22
    Private iOosResCol As Long = 23

    ''' <summary>
    ''' Column 26 collects critical issue text, 27 and 28 echo the import's original values, and 29
    ''' and 30 hold the schedule's values before the update. Columns 24 and 25 (forecast deltas)
    ''' have no index field and are written by literal number.
    ''' </summary>
    Private iCriticalCol As Long = 26
    Private iASBridevikCol As Long = 27
    Private iPCBridevikCol As Long = 28
    Private iASImsCol As Long = 29
    Private iPCImsCol As Long = 30
    ''' <summary>
    ''' These read the import's 26th and 27th columns (34 - 9 + 1 and 35 - 9 + 1), which
    ''' FindCriticalIssues treats as the original actual start and CAM PC.
    ''' </summary>
    Private iOgASCol As Long = 34
    Private iOgPCCol As Long = 35

#End Region

    ''' <summary>
    ''' Data starts at row 3: row 1 holds the group titles inserted by CreateResultsReportHeaders
    ''' and row 2 the column headers.
    ''' </summary>
    Private Const iStartRow As Integer = 3
    ''' <summary>
    ''' Entry (0, n) holds the report row number and (1, n) the Project task ID of the n-th task
    ''' found. The second dimension starts with slots 0 to 100, and CreateResultsReport grows it in
    ''' steps of 100.
    ''' </summary>
    Private sIDArr(1, 100) As String
    Public Property CustomFields() As ProjFieldData()
    Public Property DisplayCustomFields As Boolean
    ''' <summary>
    ''' Set by FindCriticalIssues and read later by ClearIssueDataColumns, so FindCriticalIssues has
    ''' to run first for the value to be current.
    ''' </summary>
    Private _hasOgData As Boolean

    Private Const sOpenTest As String = "Please select the Excel status file"

    ''' <summary>
    ''' ActiveProject is read here, so a project must be open when the model is created, and
    ''' ThisProject keeps that project.
    ''' </summary>
    Public Sub New(view As ImportStatusView, vm As ImportStatusViewModel, projApp As Microsoft.Office.Interop.MSProject.Application)
        Me.ViewModel = vm
        Me.ViewWindow = view
        Me.ProjectApp = projApp
        Me.ThisProject = Me.ProjectApp.ActiveProject
    End Sub

    ''' <summary>
    ''' Runs the whole import. Failures inside the main block are logged rather than thrown. The
    ''' Finally block releases the COM objects and restores Project's alerts and calculation mode.
    ''' On success Excel stays open and visible with the saved report; the Excel instance is quit on
    ''' an error and on the early exits below.
    ''' </summary>
    Public Sub ImportStatus()
        Dim objExcel As Application = Nothing
        Dim objBooks As Workbooks = Nothing
        Dim objBook As Workbook = Nothing
        Dim wsImport As Worksheet = Nothing ' input from BRIDEVIK
        Dim wsResults As Worksheet = Nothing ' our results report
        Dim objRange As Range = Nothing
        Dim resultsHeaderRange As Range = Nothing
        Dim bError As Boolean = False
        Dim sStatusFile As String
        Dim lStatusCount As Long
        ' The calculation mode is captured before anything changes so both the success path and
        ' the Finally block can restore it.
        Dim calcSetting As Long = ProjectApp.Calculation
        ' A value of -1 means no task was recorded. CreateResultsReport returns the index of the
        ' last sIDArr entry it filled.
        Dim lResultsArrCount As Long = -1
        Dim bStatusApplied As Boolean = False
        ' Excel's XML spreadsheet value type transfers cell contents together with their
        ' formatting in one assignment.
        Const xlRangeValueXMLSpreadsheet As Integer = 11

        Try
            ' get the test file
            If Not _settingsProfile.IsValid() Then
                Dim messageArgs As New ShowMessageBoxArgs("The settings profile is not valid. Please check your settings.", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Message.ShowMessage(messageArgs, ViewWindow)
                Return
            End If

            Dim sMessage As String = "Please select an BRIDEVIK Status import file."
            Dim sFilter As String = "Excel Files (*.xls*|*.xls*"
            sStatusFile = Message.GetUserFile(ViewWindow, sMessage, sFilter, 1, ThisProject.Path)
            ' A path that does not name an existing file ends the run before any copy or Excel
            ' instance is made.
            If Not File.Exists(sStatusFile) OrElse String.IsNullOrEmpty(sStatusFile) Then
                Return
            End If

            ' Copy the original import file into the project folder
            Dim sImportOriginal As FileInfo = New FileInfo(sStatusFile)
            ' The working copy is written beside the selected file, named "Results Report ", then
            ' Now formatted as MMddyy hhmm, a hyphen and the original file name. hh is the 12-hour
            ' hour, so the stamp carries no AM/PM marker. The selected file itself is never
            ' opened; all edits and the final save go to this copy.
            Dim sImportTrack As String = Path.GetDirectoryName(sStatusFile) & Path.DirectorySeparatorChar & "Results Report " & Strings.Format(Now, "MMddyy hhmm") & "-" & sImportOriginal.Name
            sImportTrack = EnsureUniqueFilename(sImportTrack)
            sImportOriginal.CopyTo(sImportTrack)

            SetStatus("Opening Excel File", True)

            ' Open the excel status file
            objExcel = CreateObject("Excel.Application", "")
            ' With alerts off, Excel raises no prompts while the run edits and saves the workbook.
            ' They are turned back on just before the workbook is shown.
            objExcel.DisplayAlerts = False
            objBooks = objExcel.Workbooks
            objBook = objBooks.Open(sImportTrack)

            ' wsImport is captured before Sheets.Add, so it refers to the original first sheet
            ' wherever the new sheet is placed.
            wsImport = objBook.Sheets(1) ' sets the source worksheet as the first worksheet in the status import workbook
            wsResults = objBook.Sheets.Add()
            objRange = wsImport.UsedRange
            With wsResults
                ' The destination has the used range's size and starts at row 1, column iUIDCol. A
                ' header plus 10 data rows over 27 columns spans I1 through AI11 (9 + 27 - 1 =
                ' 35).
                resultsHeaderRange = .Range(.Cells(1, iUIDCol), .Cells(objRange.Rows.Count, iUIDCol + objRange.Columns.Count - 1))
            End With
            ' The import's values and formatting arrive in the results sheet in one step. After
            ' this, the import sheet is only read by IsValidFile.
            resultsHeaderRange.Value(xlRangeValueXMLSpreadsheet) = objRange.Value(xlRangeValueXMLSpreadsheet)

            ' Test that the excel file is the correct format
            If Not IsValidFile(wsImport) Then
                ' Validation checks row 1 of the import sheet itself. On failure the workbook
                ' closes unsaved and Excel quits before returning.
                SetStatus("", False)
                Dim messageArgs As New ShowMessageBoxArgs("The selected file is not a valid BRIDEVIK Status import file. Please select a valid file.", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Message.ShowMessage(messageArgs, Nothing)
                objBook.Close(False)
                objExcel.Quit()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(objExcel)
                Return
            End If

            ' File looks good ensure that it the correct file for importing status
            If wsResults.Cells(1, 1).Value = "Task ID" Then
                ' Deleting the whole first column shifts everything to its right one column left.
                wsResults.Columns(1).Delete()
            ElseIf wsResults.Cells(1, 1).Value = "Status Information From BRIDEVIK" Then
                ' A first cell holding the report's own title marks a results report, which is
                ' refused.
                SetStatus("", False)
                Dim messageArgs As New ShowMessageBoxArgs("You cannot import a Results Report. Please select an BRIDEVIK Status import file.", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Message.ShowMessage(messageArgs, Nothing)
                objBook.Close(False)
                objExcel.Quit()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(objExcel)
                Return
            End If
            Try
                ' Excel rejects a sheet name already used in the workbook. A saved results report
                ' already contains a sheet named "Import Results", so a failed rename is treated
                ' as a report being imported again.
                wsResults.Name = "Import Results"
            Catch ex As Exception
                SetStatus("", False)
                Dim messageArgs As New ShowMessageBoxArgs("You cannot import a Results Report. Please select an BRIDEVIK Status import file.", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Message.ShowMessage(messageArgs, Nothing)
                objBook.Close(False)
                objExcel.Quit()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(objExcel)
                Return
            End Try

            ' Manual calculation keeps Project from recalculating after each field write in the
            ' row loops. Instead CalculateProject is called explicitly: here, so
            ' FindCriticalIssues reads current values, and again at the start of
            ' CreateResultsReport.
            ProjectApp.Calculation = PjCalculation.pjManual
            SetStatus("Performing initial calculation before importing status...", True)
            ProjectApp.DisplayAlerts = False
            ProjectApp.CalculateProject()
            SetStatus("Creating results report headers", True)
            CreateResultsReportHeaders(wsResults)
            ' The last row holding a UID is found by jumping up from the sheet's bottom row. After
            ' the header row insert, a file with 10 data rows gives 12, so the loops cover rows 3
            ' to 12.
            lStatusCount = wsResults.Cells(wsResults.Rows.Count, iUIDCol).End(XlDirection.xlUp).row
            SetStatus("Searching for critical issues", True)
            ' Status is applied only when no critical issue was found or the user chose to
            ' override; otherwise only the issue notes are reported.
            If Not FindCriticalIssues(wsResults, lStatusCount) OrElse ViewModel.OverrideIssues = True Then
                ' This calls the private overload taking the sheet and last row, not this method.
                ImportStatus(wsResults, lStatusCount) ' Updates the actuals in the MPP file
                bStatusApplied = True
                lResultsArrCount = CreateResultsReport(wsResults, lStatusCount)
                FormatResultsReport(wsResults, lStatusCount, lResultsArrCount) ' formats the statused rows in the results work sheet
            End If

            ' Removes the original-value columns (and the one after them) that only
            ' FindCriticalIssues needed, while their indices still hold.
            wsResults.Range(wsResults.Cells(1, iOgASCol), wsResults.Cells(1, iOgPCCol + 1)).EntireColumn.Clear()
            ' ClearIssueDataColumns depends on _hasOgData and the critical notes, so it has to
            ' follow FindCriticalIssues.
            ClearIssueDataColumns(wsResults)
            With wsResults
                ' Alignment and widths use the current index fields, so they follow the shifted
                ' layout whenever FormatResultsReport has inserted its Task ID column.
                .Range(.Cells(3, 1), .Cells(lStatusCount, iUIDCol - 1)).HorizontalAlignment = XlHAlign.xlHAlignLeft
                .Range(.Cells(3, iUIDCol), .Cells(lStatusCount, iPCImsCol)).HorizontalAlignment = XlHAlign.xlHAlignRight
                .Range(.Cells(3, iCriticalCol), .Cells(lStatusCount, iCriticalCol)).HorizontalAlignment = XlHAlign.xlHAlignLeft
                .Range(.Cells(3, iOosResCol), .Cells(lStatusCount, iOosResCol)).HorizontalAlignment = XlHAlign.xlHAlignLeft
                ' AutoFit runs first and the four comparison columns are then fixed at width 16,
                ' so those widths do not follow their contents.
                .Columns.AutoFit()
                .Range(.Cells(1, iASBridevikCol), .Cells(1, iPCImsCol)).ColumnWidth = 16
                .Cells(1, 1).Select()
            End With

            SetStatus("", False)
            ' bStatusApplied is only set on the path that wrote status into the schedule, so the
            ' error message means no task was changed by this run.
            If bStatusApplied Then
                Dim messageArgs As New ShowMessageBoxArgs("Process complete! Please review the results report for possible issues.", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Message.ShowMessage(messageArgs, ViewWindow)
            Else
                Dim messageArgs As New ShowMessageBoxArgs("NO STATUS UPDATES APPLIED. Please review the critical issues found in the results report.", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Message.ShowMessage(messageArgs, ViewWindow)
            End If
            Try
                ' Freezing at SplitRow 2 keeps both header rows visible while scrolling. Failures
                ' here and in the save below are ignored, so the run still finishes after the
                ' message has been shown.
                With objExcel.ActiveWindow
                    .SplitColumn = 0
                    .SplitRow = 2
                    .FreezePanes = True
                End With
                ' Clearing CutCopyMode drops the copy selection left by the Copy in
                ' FormatResultsReport.
                objExcel.CutCopyMode = False
                ' set the following to see the spreadsheet
                objExcel.DisplayAlerts = True
                objExcel.Visible = True
            Catch
                ' Do nothing
            End Try
            Try
                ' The save writes to the working copy opened earlier, so that file keeps the
                ' results sheet.
                objBook.Save()
            Catch
                'Do nothing
            End Try

            ProjectApp.DisplayAlerts = True
            ProjectApp.Calculation = calcSetting
        Catch ex As Exception
            ' Exceptions from the helpers, including those carrying Procedure and ERL data
            ' entries, end here. bError then tells the Finally block to shut Excel down.
            Dim logger = New ErrorLogger(ViewWindow)
            logger.LogException(ex, False)
            bError = True
        Finally
            SetStatus("", False)
            ' Intermediate COM references are released whether the run finished, returned early or
            ' failed. objExcel is released here only on error, since on success the instance stays
            ' open for the user.
            If objBooks IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objBooks)
            If objRange IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objRange)
            If resultsHeaderRange IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(resultsHeaderRange)
            If wsResults IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(wsResults)
            If wsImport IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(wsImport)
            If objBook IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objBook)
            If bError AndAlso objExcel IsNot Nothing Then
                objExcel.DisplayAlerts = True
                ' Closing the workbook unsaved before Quit keeps a save prompt from blocking it.
                If objExcel.ActiveWorkbook IsNot Nothing Then objExcel.ActiveWorkbook.Close(False)
                objExcel.Quit()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(objExcel)
            End If
            ' Restores Project's alerts and calculation mode even after a failure; on success this
            ' repeats the restore already made.
            If ProjectApp IsNot Nothing Then
                ProjectApp.DisplayAlerts = True
                ProjectApp.Calculation = calcSetting
            End If
        End Try
    End Sub

    ''' <summary>
    ''' When there is no original data, or no row below the headers has a critical note, the four
    ''' comparison columns are deleted outright, shifting later columns left. Otherwise the
    ''' comparison cells are blanked on each row without a note, so only flagged rows show before
    ''' and after values.
    ''' </summary>
    Private Sub ClearIssueDataColumns(ByRef wsResults As Worksheet)
        Try
            Dim lLastRow As Long ' last Row of the spreadsheet
            Dim i As Long ' counter
            ' start from the end as depending on the options we cllear the specific columns
            With wsResults
                ' Read from the import's UID column, which every data row fills.
                lLastRow = .Cells(.Rows.Count, iUIDCol).End(XlDirection.xlUp).Row
                ' The critical column's last filled row is 2 or less when only its header is
                ' present, meaning no row was flagged.
                If Not _hasOgData Or .Cells(.Rows.Count, iCriticalCol).End(XlDirection.xlUp).Row <= 2 Then
                    .Range(.Cells(1, iASBridevikCol), .Cells(1, iPCImsCol)).EntireColumn.Delete()
                Else
                    For i = 3 To lLastRow
                        If String.IsNullOrEmpty(.Cells(i, iCriticalCol).Value) Then
                            .Range(.Cells(i, iASBridevikCol), .Cells(i, iPCImsCol)).ClearContents()
                        End If
                    Next i
                End If
            End With
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Fills each found task's row with task information and post-update schedule values, adds
    ''' forecast deltas, split-task notes and out-of-sequence notes, and records row and task ID
    ''' pairs in sIDArr. It returns the index of the last recorded pair, or -1 when no UID matched a
    ''' task.
    ''' </summary>
    Private Function CreateResultsReport(ByRef wsResults As Worksheet, ByVal lLastRow As Long) As Long
        Try
            Dim i As Long
            Dim oTask As MSProj.Task = Nothing
            Dim lLinkType As Integer
            Dim lResultsArrCount As Long = -1

            ' Recalculating first makes the Start, Finish and Duration read below reflect the
            ' actuals and forecasts just written under manual calculation.
            ProjectApp.CalculateProject()
            ProjectApp.DisplayAlerts = True
            With wsResults
                For i = 3 To lLastRow
                    ' The numbers shown are the sheet row minus one, so rows 3 to 12 display "Row
                    ' 2 of 11" through "Row 11 of 11".
                    SetStatus("Row " & i - 1 & " of " & lLastRow - 1, False)
                    oTask = Nothing
                    Try
                        ' A lookup that throws leaves oTask Nothing and the row is skipped without
                        ' a sIDArr entry.
                        oTask = ThisProject.Tasks.UniqueID(.Cells(i, iUIDCol).Value)
                    Catch
                        If oTask Is Nothing Then Continue For
                    End Try

                    lResultsArrCount = lResultsArrCount + 1
                    ' sIDArr starts with slots 0 to 100. When the count reaches a multiple of 100
                    ' the bound grows to count + 100, so entry 100 triggers a resize to 200 before
                    ' it is written. A count of 0 also matches and resizes to 100, leaving the
                    ' size unchanged.
                    If lResultsArrCount Mod 100 = 0 Then ReDim Preserve sIDArr(1, lResultsArrCount + 100)
                    sIDArr(0, lResultsArrCount) = i.ToString
                    sIDArr(1, lResultsArrCount) = oTask.ID.ToString
                    ' Columns 1 to 3 come from the profile's field IDs and the task name, so they
                    ' show the schedule's values rather than anything from the import.
                    .Cells(i, iCACol).Value = oTask.GetField(_settingsProfile.CaFieldID) ' Control Account
                    .Cells(i, iPkgCol).Value = oTask.GetField(_settingsProfile.WpFieldID) ' Package Id
                    .Cells(i, iDescCol).Value = oTask.Name ' Description


                    ' Only the first five CustomFields entries are used. An entry that is missing
                    ' or has a FieldID that is not positive leaves its column empty.
                    If (DisplayCustomFields) Then
                        Dim iSrcColsArr() As Long = {iField1Col, iField2Col, iField3Col,
                                       iField4Col, iField5Col}
                        Dim idx As Integer
                        For idx = 0 To UBound(iSrcColsArr)
                            If idx <= UBound(CustomFields) AndAlso CustomFields(idx) IsNot Nothing AndAlso CustomFields(idx).FieldID > 0 Then
                                .Cells(i, iSrcColsArr(idx)).Value = oTask.GetField(CustomFields(idx).FieldID)
                            End If
                        Next
                    End If
                    .Cells(i, iUIDResCol).Value = oTask.UniqueID 'Unique ID
                    .Cells(i, iCAMPCResCol).Value = oTask.GetField(_settingsProfile.CamPcFieldID) ' enter the new CAMPC
                    ' Forecast results are filled only where the import row gave a date in the
                    ' matching input column.
                    If IsDate(.Cells(i, iFSCol).Value) Then .Cells(i, iFSResCol).Value = oTask.Start ' Forecast Start
                    If IsDate(.Cells(i, iFFCol).Value) Then .Cells(i, iFFResCol).Value = oTask.Finish
                    ' Project reports an unset actual date as the text NA; replacing it leaves the
                    ' cell empty.
                    .Cells(i, iASResCol).Value = Replace(oTask.ActualStart, "NA", "") ' enter the Actual Start
                    .Cells(i, iAFResCol).Value = Replace(oTask.ActualFinish, "NA", "") ' enter the Actual Finish

                    ' Forecast Start Date Delta
                    If IsDate(.Cells(i, iFSCol).Value) And IsDate(.Cells(i, iFSResCol).Value) Then
                        ' The working-time difference in minutes is taken from the earlier date to
                        ' the later one, divided by 60 times HoursPerDay and rounded. With 8 hours
                        ' per day, 960 minutes give 2, written "2d" when the schedule date is on
                        ' or after the imported one and "-2d" when it is earlier. Zero never gets
                        ' a minus sign. Math.Round rounds a midpoint to the even number, so 2.5
                        ' shows as "2d".
                        Dim dFromDate As Date
                        Dim dToDate As Date
                        Dim sDaysDelay As Single
                        Dim sFsDelta As String
                        dFromDate = .Cells(i, iFSCol).value
                        dToDate = .Cells(i, iFSResCol).value
                        If dFromDate > dToDate Then
                            sDaysDelay = ProjectApp.DateDifference(dToDate, dFromDate)
                        Else
                            sDaysDelay = ProjectApp.DateDifference(dFromDate, dToDate)
                        End If
                        sDaysDelay = sDaysDelay / (60 * ProjectApp.ActiveProject.HoursPerDay)
                        sDaysDelay = Math.Round(sDaysDelay, 0)
                        If dFromDate > dToDate And sDaysDelay.ToString <> "0" Then
                            sFsDelta = "-" & sDaysDelay.ToString & "d"
                        Else
                            sFsDelta = sDaysDelay.ToString & "d"
                        End If
                        .Cells(i, 24).value = sFsDelta
                    End If

                    ' Forecast Finish Date Delta
                    If IsDate(.Cells(i, iFFCol).value) And IsDate(.Cells(i, iFFResCol).value) Then
                        ' This repeats the start delta calculation for the forecast finish pair
                        ' and writes to column 25.
                        Dim dFromDate As Date
                        Dim dToDate As Date
                        Dim sDaysDelay As Single
                        Dim sFfDelta As String
                        dFromDate = .Cells(i, iFFCol).value
                        dToDate = .Cells(i, iFFResCol).value
                        If dFromDate > dToDate Then
                            sDaysDelay = ProjectApp.DateDifference(dToDate, dFromDate)
                        Else
                            sDaysDelay = ProjectApp.DateDifference(dFromDate, dToDate)
                        End If
                        sDaysDelay = sDaysDelay / (60 * ProjectApp.ActiveProject.HoursPerDay)
                        sDaysDelay = Math.Round(sDaysDelay, 0)
                        If dFromDate > dToDate And sDaysDelay.ToString <> "0" Then
                            sFfDelta = "-" & sDaysDelay.ToString & "d"
                        Else
                            sFfDelta = sDaysDelay.ToString & "d"
                        End If
                        .Cells(i, 25).value = sFfDelta
                    End If


                    ' do out of sequence checks prior to calling find parent
                    If IsSplitTask(oTask) Then
                        ' The split note is appended after any text FindCriticalIssues already put
                        ' in the row, separated by a comma.
                        If String.IsNullOrWhiteSpace(.Cells(i, iCriticalCol).Value) Then
                            .Cells(i, iCriticalCol).Value = "Split Task Identified"
                        Else
                            .Cells(i, iCriticalCol).Value = .Cells(i, iCriticalCol).Value & ", Split Task Identified"
                        End If
                    End If

                    ' Only dependencies where this task is the successor are checked, since the
                    ' predecessor's ID must differ from the task's own. FF and SF flag a finished
                    ' task whose predecessor has not finished or started; FS and SS flag a started
                    ' task whose predecessor has not finished or started. Each offending
                    ' predecessor's ID is appended to column 23, as in "12, 15".
                    For Each oDep As Object In oTask.TaskDependencies
                        lLinkType = oDep.Type
                        Select Case lLinkType
                            Case PjTaskLinkType.pjFinishToFinish
                                If oDep.From.ID <> oTask.ID Then
                                    If Not IsDate(oDep.From.ActualFinish) And IsDate(oTask.ActualFinish) Then
                                        If CStr(.Cells(i, iOosResCol).value) <> "" Then
                                            .Cells(i, iOosResCol).Value = .Cells(i, iOosResCol).Value & ", " & oDep.From.ID
                                        Else
                                            .Cells(i, iOosResCol).Value = oDep.From.ID
                                        End If
                                    End If
                                End If
                            Case PjTaskLinkType.pjFinishToStart
                                If oDep.From.ID <> oTask.ID Then
                                    If Not IsDate(oDep.From.ActualFinish) And IsDate(oTask.ActualStart) Then
                                        If CStr(.Cells(i, iOosResCol).value) <> "" Then
                                            .Cells(i, iOosResCol).Value = .Cells(i, iOosResCol).Value & ", " & oDep.From.ID
                                        Else
                                            .Cells(i, iOosResCol).Value = oDep.From.ID
                                        End If
                                    End If
                                End If
                            Case PjTaskLinkType.pjStartToFinish
                                If oDep.From.ID <> oTask.ID Then
                                    If Not IsDate(oDep.From.ActualStart) And IsDate(oTask.ActualFinish) Then
                                        If CStr(.Cells(i, iOosResCol).value) <> "" Then
                                            .Cells(i, iOosResCol).Value = .Cells(i, iOosResCol).Value & ", " & oDep.From.ID
                                        Else
                                            .Cells(i, iOosResCol).Value = oDep.From.ID
                                        End If
                                    End If
                                End If
                            Case PjTaskLinkType.pjStartToStart
                                If oDep.From.ID <> oTask.ID Then
                                    If Not IsDate(oDep.From.ActualStart) And IsDate(oTask.ActualStart) Then
                                        If CStr(.Cells(i, iOosResCol).value) <> "" Then
                                            .Cells(i, iOosResCol).Value = .Cells(i, iOosResCol).Value & ", " & oDep.From.ID
                                        Else
                                            .Cells(i, iOosResCol).Value = oDep.From.ID
                                        End If
                                    End If
                                End If
                        End Select
                    Next oDep
                    ' The result duration is written only where the duration column holds
                    ' something, including a value the private ImportStatus wrote after
                    ' recomputing a duration.
                    If Not String.IsNullOrEmpty(.Cells(i, iDurCol).Value) Then
                        .Cells(i, iDurResCol).Value = ProjectApp.DurationFormat(oTask.Duration)
                    End If
                Next i
            End With
            CreateResultsReport = lResultsArrCount
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Returns True if any row gets a critical note. Rows whose UID finds no task, or finds an
    ''' inactive or summary task, are always flagged. Field comparisons run only when the import
    ''' carries original values, and they also copy those values and the schedule's current ones
    ''' into columns 27 to 30. It runs before any status is written, so the schedule values it reads
    ''' are the pre-import ones.
    ''' </summary>
    Private Function FindCriticalIssues(ByRef wsResults As Worksheet, ByVal lLastRow As Long) As Boolean
        Try
            FindCriticalIssues = False
            Dim oTask As MSProj.Task
            Dim arrFieldsMess As New List(Of String)
            Dim tmpString As String = ""

            With wsResults
                ' for each row in the spreadsheet starting at row 3
                _hasOgData = .Cells(.Rows.Count, iOgPCCol).End(XlDirection.xlUp).Row > 1
                For i = 3 To lLastRow

                    ' analyze issues
                    tmpString = ""
                    arrFieldsMess.Clear()
                    Try
                        oTask = ThisProject.Tasks.UniqueID(.Cells(i, iUIDCol).Value)

                    Catch ex As Exception
                        ' Any exception from UniqueID becomes Nothing and the row is flagged
                        ' below.
                        oTask = Nothing
                    End Try
                    If oTask Is Nothing Then 'can't find due to UID change, new task or hidden e.g. : put this as user defined information
                        ' Each of these three checks writes the issue cell and moves to the next
                        ' row, so at most one of them is recorded and no field comparison runs for
                        ' that row.
                        .Cells(i, iCriticalCol).Value = "UID Not Found"
                        FindCriticalIssues = True
                        Continue For
                    End If
                    If Not CObj(oTask).Active Then
                        .Cells(i, iCriticalCol).Value = "Task is now Inactive"
                        FindCriticalIssues = True
                        Continue For
                    End If
                    If oTask.Summary Then
                        .Cells(i, iCriticalCol).Value = "Task is now a Summary"
                        FindCriticalIssues = True
                        Continue For
                    End If
                    If _hasOgData Then
                        ' set the Orig further analysis columns to avoid possible date conxersion problems with forecast finish > data date
                        .Cells(i, iASBridevikCol).Value = .Cells(i, iOgASCol).Value ' Orig Actual Start
                        .Cells(i, iPCBridevikCol).Value = .Cells(i, iOgPCCol).Value ' Orig CAM PC
                        .Cells(i, iASImsCol).Value = oTask.ActualStart ' IMS Actual Start Current
                        .Cells(i, iPCImsCol).Value = oTask.GetField(_settingsProfile.CamPcFieldID) ' IMS CAMPC

                        ' Start setting issues
                        If CStr(.Cells(i, iOgPCCol).Value) <> oTask.GetField(_settingsProfile.CamPcFieldID).ToString Then
                            ' The original CAM PC is compared as text with the field's current
                            ' text, so the two must match character for character.
                            arrFieldsMess.Add("Starting CAM %C")
                        End If
                        ' Actual Start is flagged when exactly one side has a date and, in the
                        ' next test, when both have dates that differ; the two tests cannot both
                        ' fire for one row.
                        If Not IsDate(oTask.ActualStart) And IsDate(.Cells(i, iOgASCol).value) Or (IsDate(oTask.ActualStart) And Not IsDate(.Cells(i, iOgASCol).Value)) Then arrFieldsMess.Add("Actual Start")
                        'Critical if Actual Start changed
                        If IsDate(oTask.ActualStart) And IsDate(.Cells(i, iOgASCol).value) Then
                            If oTask.ActualStart <> .Cells(i, iOgASCol).value Then arrFieldsMess.Add("Actual Start")
                        End If
                        ' Forecast and actual done only to define issues - we ignore Remaining Duration for the moment- changes are not specified in the results report
                        If IsDate(.Cells(i, iFSCol).Value) And IsDate(oTask.ActualStart) Then arrFieldsMess.Add("Forecast Start")
                        ' A forecast given for a date the schedule already has as an actual is
                        ' flagged: a forecast start on a started task, and a forecast finish
                        ' (listed as Actual Finish) on a finished one. When the actual finish also
                        ' differs, the row lists Actual Finish twice.
                        If IsDate(.Cells(i, iFFCol).value) And IsDate(oTask.ActualFinish) Then arrFieldsMess.Add("Actual Finish")
                        If IsDate(.Cells(i, iAFCol).value) And IsDate(oTask.ActualFinish) Then
                            If .Cells(i, iAFCol).value <> oTask.ActualFinish Then arrFieldsMess.Add("Actual Finish")
                        End If

                        ' load the issues
                        If arrFieldsMess.Count > 0 Then
                            FindCriticalIssues = True
                            For c = 0 To arrFieldsMess.Count - 1
                                tmpString = tmpString & arrFieldsMess(c) & ", "
                            Next
                            ' Cutting the last two characters removes the trailing ", ", so
                            ' ["Starting CAM %C", "Actual Start"] becomes "Starting CAM %C, Actual
                            ' Start".
                            tmpString = Left(tmpString, Len(tmpString) - 2)
                            .Cells(i, iCriticalCol).Value = tmpString
                        End If

                    End If
                Next i
            End With
        Catch ex As Exception
            ' Only the first handler to see the exception adds the Procedure and ERL entries, so
            ' the innermost procedure's name reaches the caller.
            If Not ex.Data.Contains("Procedure") Then
                ex.Data.Add("Procedure", "FindCriticalIssues")
                ex.Data.Add("ERL", "0")
            End If
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Writes each row's actuals, forecast dates, recomputed duration and CAM PC into its task,
    ''' skipping rows whose UID finds no task or finds a summary or inactive task. Dates are first
    ''' written back into the sheet as formatted text plus a time of day and then assigned to the
    ''' task from that cell, so the report shows exactly what was applied.
    ''' </summary>
    Private Sub ImportStatus(wsResults As Worksheet, ByVal lLastRow As Long)
        Try
            Dim sStartTime As String
            Dim sFinishTime As String

            Dim oTask As MSProj.Task
            Dim iCnt As Long
            Dim calSched As MSProj.Calendar = Nothing
            Dim iNewDur As Integer = -1
            Dim bIsElapsed As Boolean

            Dim dFFDate As Date, dFSDate As Date

            With wsResults
                ' for each row in the spreadsheet starting at row 3
                For iCnt = 3 To lLastRow

                    SetStatus("Updating status item " & iCnt & " of " & lLastRow, False)
                    oTask = Nothing
                    Try
                        oTask = ProjectApp.ActiveProject.Tasks.UniqueID(.Cells(iCnt, iUIDCol).Value)

                    Catch
                        'Do nothing - could be missing from UID or something
                    End Try
                    If oTask IsNot Nothing Then
                        If oTask.Summary Then
                            Continue For
                        End If
                        If Not CObj(oTask).Active Then
                            Continue For
                        End If
                        ' Zero-duration tasks get the default finish time on both dates, so their
                        ' start and finish fall at the same time of day.
                        If oTask.Duration = 0 Then ' this is a zero duration task 
                            sStartTime = " " & ProjectApp.ActiveProject.DefaultFinishTime ' then use the fiunish time for the start time
                            sFinishTime = " " & ProjectApp.ActiveProject.DefaultFinishTime
                        Else
                            sStartTime = " " & ProjectApp.ActiveProject.DefaultStartTime
                            sFinishTime = " " & ProjectApp.ActiveProject.DefaultFinishTime
                        End If

                        iNewDur = -1
                        ' Elapsed durations keep the task's current times of day through TimeValue
                        ' and are later measured in plain minutes with DateDiff. Other durations
                        ' use the task's calendar, or the project calendar when the task has
                        ' "None", so the new duration counts working minutes only.
                        If IsElapsedDuration(oTask.GetField(PjField.pjTaskDuration)) Then
                            bIsElapsed = True
                            sStartTime = " " & TimeValue(CStr(oTask.Start))
                            sFinishTime = " " & TimeValue(CStr(oTask.Finish))
                        Else
                            bIsElapsed = False
                            If oTask.Calendar = "None" Then
                                calSched = ProjectApp.ActiveProject.Calendar
                            Else
                                calSched = ProjectApp.ActiveProject.BaseCalendars.Item(oTask.Calendar)
                            End If
                        End If

                        ' Set Actual Start in MPP File
                        If IsDate(.Cells(iCnt, iASCol).Value) And Not IsDate(oTask.ActualStart) Then
                            ' An actual start is applied only when the task has none yet; an
                            ' existing actual is left as it is.
                            .Cells(iCnt, iASCol).Value = ProjectApp.DateFormat(.Cells(iCnt, iASCol).Value, 20) & sStartTime
                            oTask.ActualStart = .Cells(iCnt, iASCol).Value
                        End If

                        ' Set Actual Finish in MPP File
                        If IsDate(.Cells(iCnt, iAFCol).Value) And Not IsDate(oTask.ActualFinish) Then
                            .Cells(iCnt, iAFCol).Value = ProjectApp.DateFormat(.Cells(iCnt, iAFCol).Value, 20) & sFinishTime
                            ' Setting an actual finish also resets the task's constraint to As
                            ' Soon As Possible.
                            oTask.ActualFinish = .Cells(iCnt, iAFCol).Value
                            oTask.ConstraintType = MSProj.PjConstraint.pjASAP
                        End If

                        ' Set the start date in MPP File to be the later of the Forecast Start or Actual Start
                        If IsDate(.Cells(iCnt, iFSCol).Value) Then
                            .Cells(iCnt, iFSCol).Value = ProjectApp.DateFormat(.Cells(iCnt, iFSCol).Value, 20) & sStartTime
                            oTask.Start = .Cells(iCnt, iFSCol).Value
                        End If

                        ' Set the finish date in the MPP File
                        If IsDate(.Cells(iCnt, iFFCol).Value) Then
                            .Cells(iCnt, iFFCol).Value = ProjectApp.DateFormat(.Cells(iCnt, iFFCol).Value, 20) & sFinishTime
                            ' The new duration runs to the forecast finish from the actual start
                            ' when the task has one (including one set above), else from the
                            ' forecast start, else from the current start. An elapsed task from
                            ' 08:00 to 17:00 the same day gives 540 minutes; a non-elapsed task
                            ' gets the calendar's working minutes between the same times.
                            dFFDate = .Cells(iCnt, iFFCol).Value
                            If IsDate(oTask.ActualStart) Then
                                dFSDate = oTask.ActualStart
                            ElseIf IsDate(.Cells(iCnt, iFSCol).Value) Then
                                dFSDate = .Cells(iCnt, iFSCol).Value
                            Else
                                dFSDate = oTask.Start
                            End If
                            ' Set the duration in the MPP File
                            If bIsElapsed Then
                                iNewDur = DateDiff("n", dFSDate, dFFDate)
                            Else
                                iNewDur = ProjectApp.DateDifference(dFSDate, dFFDate, calSched)
                            End If
                            If Not oTask.Duration = iNewDur Then
                                oTask.Duration = iNewDur
                            End If
                        End If
                        ' iNewDur is reset to -1 for every row, so the duration cell is rewritten
                        ' only for rows whose duration was recomputed to a positive value.
                        If iNewDur > 0 Then
                            .Cells(iCnt, iDurCol).Value = ProjectApp.DurationFormat(iNewDur)
                        End If
                        ' CAM PC is written to the custom field, and to physical % complete when
                        ' that option is set, only when the cell is numeric.
                        If IsNumeric(.Cells(iCnt, iCAMPCCol).Value) Then
                            oTask.SetField(_settingsProfile.CamPcFieldID, .Cells(iCnt, iCAMPCCol).Value)
                        End If
                        If ViewModel.SetPhysPcToCamPc AndAlso IsNumeric(.Cells(iCnt, iCAMPCCol).Value) Then
                            oTask.PhysicalPercentComplete = .Cells(iCnt, iCAMPCCol).Value
                        End If

                    End If
                Next iCnt
            End With
        Catch ex As Exception
            If Not ex.Data.Contains("Procedure") Then
                ex.Data.Add("Procedure", "ImportStatus")
                ex.Data.Add("ERL", "0")
            End If
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a row above the copied header, pushing the data to row 3. It then writes group
    ''' titles in row 1 and column headers in row 2, merges each title across its group and shades
    ''' each group's header rows. Columns 9 to 14 keep the headers copied from the import. When
    ''' DisplayCustomFields is false, columns 4 to 8 are hidden instead of labelled.
    ''' </summary>
    Private Sub CreateResultsReportHeaders(wsResults As Worksheet)
        Try
            Dim i As Integer
            With wsResults
                .Rows(1).Insert()
                Dim rgOutMainHead As Range = .Range(.Cells(1, 1), .Cells(1, 8))
                Dim rgOutResultsHead As Range = .Range(.Cells(1, 9), .Cells(1, 15))
                Dim rgOutForecastHead As Range = .Range(.Cells(1, 16), .Cells(1, 23))
                Dim rgOutDeltaHead As Range = .Range(.Cells(1, 24), .Cells(1, 25))
                ' This range covers rows 1 and 2 so the Critical Issues title merges over both
                ' header rows. Merge keeps only the top-left value, which is why row 2 of that
                ' column is emptied first.
                Dim rgOutCritFlags As Range = .Range(.Cells(1, 26), .Cells(2, 26))
                Dim rgOutNewActualHead As Range = .Range(.Cells(1, 27), .Cells(1, 28))
                Dim rgOutImsBeforeHead As Range = .Range(.Cells(1, 29), .Cells(1, 30))
                Dim rgColTypeHeader As Range = .Range(.Cells(1, 1), .Cells(2, 8))
                Dim rgColDtHeader As Range = .Range(.Cells(1, 9), .Cells(2, 15))
                Dim rgColForecastDtHeader As Range = .Range(.Cells(1, 16), .Cells(2, 23))
                Dim rgColDeltaHeader As Range = .Range(.Cells(1, 24), .Cells(2, 25))
                Dim rgColParentageHeader As Range = .Range(.Cells(1, 26), .Cells(2, 30))
                Dim arrRanges() As Range = {rgOutMainHead, rgOutResultsHead, rgOutForecastHead, rgOutDeltaHead, rgOutCritFlags, rgOutNewActualHead, rgOutImsBeforeHead}
                Dim arrColType() As Range = {rgColTypeHeader, rgColDtHeader, rgColForecastDtHeader, rgColDeltaHeader, rgColParentageHeader}
                Dim idx As Integer
                .Cells(1, 1).Value = "Task Info"
                .Cells(1, 9).Value = "Status Updates From BRIDEVIK"
                .Cells(1, 16).Value = "IMS Result After BRIDEVIK Status Updates"
                .Cells(1, 24).value = "Forecast Date Deltas"
                .Cells(1, 26).Value = "Critical Issues"
                .Cells(1, 27).Value = "IMS Info as Provided to BRIDEVIK"
                .Cells(1, 29).Value = "IMS Info Before Status Update"
                .Cells(2, 1).Value = "Control Account"
                .Cells(2, 2).Value = "Package ID"
                .Cells(2, 3).Value = "Task Description"
                Dim arrCustomHeaders As New List(Of String)()
                ' Five names are collected even when they will not be shown, falling back to
                ' "Field 1" through "Field 5" where CustomFields has no entry or an empty display
                ' name.
                For i = 0 To 4
                    If i <= UBound(CustomFields) AndAlso CustomFields(i) IsNot Nothing AndAlso Not String.IsNullOrEmpty(CustomFields(i).FieldDisplayName) Then
                        arrCustomHeaders.Add(CustomFields(i).FieldDisplayName)
                    Else
                        arrCustomHeaders.Add("Field " & (i + 1).ToString())
                    End If
                Next
                If DisplayCustomFields Then
                    .Cells(2, 4).Value = arrCustomHeaders(0)
                    .Cells(2, 5).Value = arrCustomHeaders(1)
                    .Cells(2, 6).Value = arrCustomHeaders(2)
                    .Cells(2, 7).Value = arrCustomHeaders(3)
                    .Cells(2, 8).Value = arrCustomHeaders(4)
                Else
                    .Range(.Cells(1, 4), .Cells(1, 8)).EntireColumn.Hidden = True
                End If
                .Cells(2, 15).Value = "Duration"

                '' Result Fields
                .Cells(2, 16).Value = "UID"
                .Cells(2, 17).Value = "CAM PC"
                .Cells(2, 18).Value = "Forecast Start"
                .Cells(2, 19).Value = "Forecast Finish"
                .Cells(2, 20).Value = "Actual Start"
                .Cells(2, 21).Value = "Actual Finish"
                .Cells(2, 22).Value = "Duration"
                .Cells(2, 23).Value = "Out of Sequence ID"

                '' Delta Fields
                .Cells(2, 24).Value = "Forecast Start Date Delta"
                .Cells(2, 25).Value = "Forecast Finish Date Delta"

                .Cells(2, 26).Value = ""
                ' Agency Reporting Fields
                .Cells(2, 27).Value = "Actual Start"
                .Cells(2, 28).Value = "CAM PC"
                ' MS Project Reporting Fields
                .Cells(2, 29).Value = "Actual Start"
                .Cells(2, 30).Value = "CAM PC"
                For Each oRange As Range In arrRanges
                    oRange.Merge()
                    oRange.HorizontalAlignment = XlHAlign.xlHAlignCenter
                    oRange.VerticalAlignment = XlVAlign.xlVAlignCenter
                Next
                For Each oRange As Range In arrColType
                    oRange.HorizontalAlignment = XlHAlign.xlHAlignCenter
                Next
                ' Each of the five header blocks gets its own fill, bold text and thin continuous
                ' borders at Borders indices 7 through 12.
                For idx = 0 To 4
                    With arrColType(idx)
                        .Interior.Pattern = XlPattern.xlPatternSolid
                        .Interior.PatternColorIndex = XlColorIndex.xlColorIndexAutomatic
                        Select Case idx
                            Case 0
                                .Interior.Color = 65535
                                CObj(.Interior).TintAndShade = 0
                                CObj(.Interior).PatternTintAndShade = 0
                            Case 1
                                CObj(.Interior).ThemeColor = 1
                                CObj(.Interior).TintAndShade = -0.0499893185216834
                                CObj(.Interior).PatternTintAndShade = 0
                            Case 2
                                CObj(.Interior).ThemeColor = 10
                                CObj(.Interior).TintAndShade = 0.599993896298105
                                CObj(.Interior).PatternTintAndShade = 0
                            Case 3
                                .Interior.Color = 65535
                                CObj(.Interior).TintAndShade = 0
                                CObj(.Interior).PatternTintAndShade = 0
                            Case 4
                                .Interior.Color = 49407
                                CObj(.Interior).TintAndShade = 0
                                CObj(.Interior).PatternTintAndShade = 0
                        End Select
                        .Font.Bold = True
                        For i = 7 To 12
                            .Borders(i).LineStyle = XlLineStyle.xlContinuous
                            .Borders(i).Weight = XlBorderWeight.xlThin
                        Next
                    End With
                Next
            End With
        Catch ex As Exception
            If Not ex.Data.Contains("Procedure") Then
                ex.Data.Add("Procedure", "CreateResultsReportHeaders")
                ex.Data.Add("ERL", "0")
            End If
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Highlights results that differ from their inputs, adds borders and date formats, then
    ''' inserts a Task ID column after the UID and shifts the index fields. Formats are built on row
    ''' 3 only and copied down to lLastRow with a format-only PasteSpecial. The row parts of the
    ''' formula references are relative, so they move with each row.
    ''' </summary>
    Private Sub FormatResultsReport(ByRef wsResults As Worksheet, ByVal lLastRow As Long, ByVal lArrCount As Long)
        Dim rgWs As Range = Nothing
        Const xlColorIndexRed As Integer = 3
        Const xlColorIndexWhite As Integer = 2
        Try
            ' Add Imported Status Formatting

            SetStatus("Applying report format conditions and layout", True)
            With wsResults

                ' for columns UID up to and Includeing Agency ACtual Start Date.... add conditional formatting
                Dim strFormula As String
                Dim i As Long
                Dim rgCFDeltas As Range
                Dim strColumn, strPColumn As String
                Dim xlCF As FormatCondition
                Dim adjPC As Long = 7

                ' Each result column from 16 to 22 is compared with the column seven to its left.
                ' For column 18 (R) against column 11 (K) the formula is =AND($K3<>"",
                ' DAY($K3)&MONTH($K3)&YEAR($K3)<>DAY($R3)&MONTH($R3)&YEAR($R3)). Dates compare by
                ' day, month and year only, so a changed time of day is not highlighted; only the
                ' actual finish formula lacks the blank-input test.
                For i = iUIDResCol To iDurResCol
                    rgCFDeltas = .Range(ColumnLetter(i) & "3")
                    rgCFDeltas.FormatConditions.Delete()
                    strColumn = ColumnLetter(i)
                    strPColumn = ColumnLetter(i - adjPC)
                    If i = iUIDResCol Or i = iCAMPCResCol Or i = iDurResCol Then
                        strFormula = "=($" & strPColumn & "3<>$" & strColumn & "3)"
                        rgCFDeltas.FormatConditions.Add(Type:=XlFormatConditionType.xlExpression, Formula1:=strFormula)
                    ElseIf i = iASResCol Or i = iFSResCol Or i = iFFResCol Then
                        strFormula = "=AND($" & strPColumn & "3<>"""", DAY($" & strPColumn & "3)&MONTH($" & strPColumn & "3)&YEAR($" & strPColumn & "3)<>DAY($" & strColumn & "3)&MONTH($" & strColumn & "3)&YEAR($" & strColumn & "3))"
                        rgCFDeltas.FormatConditions.Add(Type:=XlFormatConditionType.xlExpression, Formula1:=strFormula)
                    ElseIf i = iAFResCol Then
                        strFormula = "=DAY(" & strPColumn & "3)&MONTH(" & strPColumn & "3)&YEAR(" & strPColumn & "3)<>DAY(" & strColumn & "3)&MONTH(" & strColumn & "3)&YEAR(" & strColumn & "3)"
                        rgCFDeltas.FormatConditions.Add(Type:=XlFormatConditionType.xlExpression, Formula1:=strFormula)
                    End If

                    ' Index 1 is the condition just added, because the cell's conditions were
                    ' deleted first and every column from 16 to 22 takes exactly one branch.
                    xlCF = rgCFDeltas.FormatConditions(1)
                    With xlCF.Font
                        .Bold = True
                        .Italic = True
                        .ColorIndex = xlColorIndexWhite
                    End With
                    xlCF.Interior.ColorIndex = xlColorIndexRed

                    rgCFDeltas = Nothing
                Next

                ' Borders cover the data rows from the first result column to the last comparison
                ' column.
                rgWs = .Range(.Cells(3, iUIDResCol), .Cells(lLastRow, iPCImsCol))
                For i = 7 To 12
                    With rgWs.Borders(i)
                        .LineStyle = XlLineStyle.xlContinuous
                        .Weight = XlBorderWeight.xlThin
                        .ColorIndex = XlColorIndex.xlColorIndexAutomatic
                    End With
                Next

                ' Set date format for AF/Finish/AF/IF Date
                .Range(ColumnLetter(iFSResCol) & "3:" & ColumnLetter(iAFResCol) & "3").NumberFormat = "m/d/yyyy h:mm"

                ' The number format is set on row 3 before this copy so the format-only paste
                ' spreads it, together with the conditions, to every data row.
                .Range(ColumnLetter(iUIDResCol) & "3:" & ColumnLetter(iDurResCol) & "3").Copy()
                .Range(ColumnLetter(iUIDResCol) & "3:" & ColumnLetter(iDurResCol) & lLastRow).PasteSpecial(xlPasteFormats, xlPasteSpecialOperationNone, False, False)

                ' Insert TaskID column
                .Columns(iUIDCol + 1).Insert(Shift:=-4161)
                .Cells(2, iUIDCol + 1).Value = "Task ID"
                ' ReDim Preserve trims sIDArr to entries 0 to lArrCount; each pair then writes its
                ' task ID into the new column on the row it recorded.
                ReDim Preserve sIDArr(1, lArrCount)
                ' lArrCount is reused as the loop variable once the array has been trimmed to it.
                For lArrCount = LBound(sIDArr, 2) To UBound(sIDArr, 2) Step 1
                    .Cells(CInt(sIDArr(0, lArrCount)), iUIDCol + 1).value = sIDArr(1, lArrCount)
                Next


                ' Since we inserted a column, we need to readjust each of the column indexes
                iUIDCol += 1
                ' These increments keep the index fields pointing at the same data for later code,
                ' such as the alignment step and ClearIssueDataColumns. The indices for columns 1
                ' to 8 stay as they are.
                iCAMPCCol += 1
                iFSCol += 1
                iFFCol += 1
                iASCol += 1
                iAFCol += 1
                iDurCol += 1

                iUIDResCol += 1
                iCAMPCResCol += 1
                iFSResCol += 1
                iFFResCol += 1
                iASResCol += 1
                iAFResCol += 1
                iDurResCol += 1
                iOosResCol += 1

                iCriticalCol += 1
                iASBridevikCol += 1
                iPCBridevikCol += 1
                iASImsCol += 1
                iPCImsCol += 1
                iOgASCol += 1
                iOgPCCol += 1
            End With
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Accepts the import sheet only when row 1 begins with the headers UID, CAM PC, Forecast
    ''' Start, Forecast Finish, Actual Start and Actual Finish in that order; later columns are not
    ''' checked. VB's And evaluates all six comparisons.
    ''' </summary>
    Private Function IsValidFile(ByRef wsImport As Worksheet) As Boolean
        With wsImport
            IsValidFile = .Cells(1, 1).Value = "UID" And
                          .Cells(1, 2).value = "CAM PC" And
                          .Cells(1, 3).Value = "Forecast Start" And .Cells(1, 4).value = "Forecast Finish" And
                          .Cells(1, 5).Value = "Actual Start" And
                          .Cells(1, 6).value = "Actual Finish"
        End With
    End Function

    ''' <summary>
    ''' A task counts as split when it has more than one split part, or one part whose start or
    ''' finish differs from the task's own. SplitParts is indexed from 1.
    ''' </summary>
    Private Function IsSplitTask(ByRef oTask As MSProj.Task) As Boolean
        Return oTask.SplitParts.Count > 1 Or
                (oTask.SplitParts.Count > 0 AndAlso
                (oTask.SplitParts(1).Start <> oTask.Start Or
                oTask.SplitParts(1).Finish <> oTask.Finish))
    End Function

    ''' <summary>
    ''' Returns True only for an exact match with one of the listed codes; any other text, including
    ''' an empty string, gives False.
    ''' </summary>
    Private Function RequiresStartStopMilestones(ByVal sEVT As String) As Boolean
        Select Case sEVT
            Case "0/100", "10/90", "25/75", "40/60", "50/50", "90/10", "75/25",
                "60/40", "PP", "LOE", "BE", "PC", "ES", "AE", "AP"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Reads duration text such as "5 edays", strips the number and reports whether the remaining
    ''' unit starts with e: "5 edays" gives True and "5 days" gives False.
    ''' </summary>
    Private Function IsElapsedDuration(ByVal strDuration As String) As Boolean
        Try
            If InStr(Me.StripLeadingNumber(strDuration), "e") = 1 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            If Not ex.Data.Contains("Procedure") Then
                ex.Data.Add("Procedure", "IsElapsedDuration")
                ex.Data.Add("ERL", "0")
            End If
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Scans back from the last character until it finds one that IsNumeric accepts, then returns
    ''' the text after it with leading spaces trimmed. For "5 edays" the scan stops at position 1,
    ''' leaving " edays", which is returned as "edays". Text with no digit drives the index to zero,
    ''' where Mid raises an error that IsElapsedDuration tags and rethrows.
    ''' </summary>
    Private Function StripLeadingNumber(ByVal strDuration As String) As String
        Dim i As Integer
        Dim sTemp As String
        i = Len(strDuration)
        sTemp = ""
        Do While Not IsNumeric(sTemp)
            sTemp = Mid(strDuration, i, 1)
            i = i - 1
        Loop
        StripLeadingNumber = LTrim(Right(strDuration, Len(strDuration) - i - 1))
    End Function

    ''' <summary>
    ''' Returns the task itself when its outline parent has Index 0, or when its CAM PC field reads
    ''' MW or MWPC. Otherwise it takes the parent, recursing when that parent is a summary, so the
    ''' result is the first ancestor that passes one of those tests or is not a summary.
    ''' </summary>
    Private Function FindHighestMilestoneParent(ByVal task As MSProject.Task) As MSProject.Task
        If task.OutlineParent.Index = 0 Or task.GetField(CType(_settingsProfile.CamPcFieldID, PjField)) = "MW" Or task.GetField(CType(_settingsProfile.CamPcFieldID, PjField)) = "MWPC" Then
            Return task
        End If
        Dim parentTask = task.OutlineParent
        If task.OutlineParent.Summary Then parentTask = FindHighestMilestoneParent(task.OutlineParent)
        Return parentTask
    End Function

    ''' <summary>
    ''' Resets every index that FormatResultsReport shifts to the value its field starts with. The
    ''' indices for columns 1 to 8 are not touched because the shift never changes them.
    ''' </summary>
    Private Sub InitializeColumnVariables()

        iUIDCol = 9
        iCAMPCCol = 10
        iFSCol = 11
        iFFCol = 12
        iASCol = 13
        iAFCol = 14
        iDurCol = 15


        iUIDResCol = 16
        iCAMPCResCol = 17
        iFSResCol = 18
        iFFResCol = 19
        iASResCol = 20
        iAFResCol = 21
        iDurResCol = 22
        iOosResCol = 23

        iCriticalCol = 26
        iASBridevikCol = 27
        iPCBridevikCol = 28
        iASImsCol = 29
        iPCImsCol = 30
        iOgASCol = 34
        iOgPCCol = 35

    End Sub

    ''' <summary>
    ''' Passes the step count and text to the view model. Calls with updateStep False, used for
    ''' row-by-row messages and for clearing with empty text, report without advancing the step.
    ''' </summary>
    Private Sub SetStatus(text As String, Optional updateStep As Boolean = True)
        If updateStep Then
            _currentStep += 1
        End If

        ViewModel.UpdateProgress(_currentStep, _totalSteps, text)
    End Sub
End Class
End Namespace
