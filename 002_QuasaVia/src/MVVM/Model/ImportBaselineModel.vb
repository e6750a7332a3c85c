' Reads baseline earned-value data from an Excel workbook the user picks and writes it into task
' fields of the active Microsoft Project project, matching each worksheet row to a task by Unique
' ID. The constructor captures the Project application, its active project, the view and the view
' model. ImportBaseline then drives Excel through COM, writes each cell into a task field whose ID
' comes from a SettingsProfile, and colors cells that could not be applied. Progress goes through
' SetStatus, which advances a step counter measured against a total computed from the row count.
' Project's calculation mode and alerts are changed during the import and restored in the Finally
' block, where Excel is also closed unless it was left open for review.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports QuasaVia.Core
Imports QuasaVia.MVVM.View
Imports QuasaVia.MVVM.ViewModel
Imports Microsoft.Office.Interop

Namespace MVVM.Model
    Public Class ImportBaselineModel

#Region "Properties"

        ''' <summary>
        ''' Caption for every message box this class shows.
        ''' </summary>
        Private Const TITLE As String = "Import Baseline EV Data"

        ''' <summary>
        ''' One-based worksheet column indexes for the imported values; the "A..:G.." range strings
        ''' below assume these seven columns sit in A to G.
        ''' </summary>
        Private Const COL_UID As Integer = 1
        Private Const COL_WBS As Integer = 2
        Private Const COL_EVT As Integer = 3
        Private Const COL_MILEID As Integer = 4
        Private Const COL_MILEWEIGHT As Integer = 5
        Private Const COL_BASEWBS As Integer = 6
        Private Const COL_EXEMPT As Integer = 7
        ''' <summary>
        ''' First data row; row 1 is never read.
        ''' </summary>
        Private Const START_ROW As Integer = 2

        Public Property ProjectApp As MSProject.Application
        Public Property ViewWindow As ImportBaselineView
        Public Property ViewModel As ImportBaselineViewModel
        Public Property ThisProject As MSProject.Project
        ''' <summary>
        ''' Starts at -1 so the first SetStatus call, which increments before reporting, reports
        ''' step 0.
        ''' </summary>
        Private _currentStep As Integer = -1
        ''' <summary>
        ''' Holds 1 only until ImportBaseline computes the real total from the worksheet row count.
        ''' </summary>
        Private _totalSteps As Integer = 1
        ''' <summary>
        ''' Supplies the Project field IDs each column is written to, plus the IsValid check run
        ''' before Excel is opened.
        ''' </summary>
        Private _settingsProfile As New SettingsProfile

#End Region ' Properties

#Region "Methods"

        ''' <summary>
        ''' The active project is taken here, so the import targets whichever project was active
        ''' when the model was built.
        ''' </summary>
        Public Sub New(projApp As MSProject.Application, view As ImportBaselineView, viewModel As ImportBaselineViewModel)
            Me.ProjectApp = projApp
            Me.ThisProject = Me.ProjectApp.ActiveProject
            Me.ViewWindow = view
            Me.ViewModel = viewModel
        End Sub

#Region "Methods"

        Public Sub ImportBaseline()
            ' Declared without a type, so the Excel members used below bind at run time; it stays
            ' Nothing until Excel is created, which the Finally block checks.
            Dim objApp = Nothing
            ' Cleared when Excel is left visible for the user; the Finally block closes Excel only
            ' while this is True.
            Dim bCloseExcel As Boolean = True

            Const msg As String = "Please select the BRIDEVIK Baseline EV Data Export file"
            Const extensions As String = "Excel Worksheets|*.xls*"

            Dim sImportFile As String
            Dim lRowIndex As Integer
            Dim lRowCt As Integer
            Dim bTaskError As Boolean = False
            Dim bErrors As Boolean = False
            ' Saves the Project calculation mode so Finally can restore it after it is forced to
            ' manual.
            Dim lCalcPriorState As Long

            lCalcPriorState = Me.ProjectApp.Calculation

            ' The import is skipped entirely when the returned path is empty or the file does not
            ' exist.
            sImportFile = Core.Message.GetUserFile(Me.ViewWindow, msg, extensions, 1, Me.ThisProject.Path)

            If String.IsNullOrEmpty(sImportFile) = False AndAlso IO.File.Exists(sImportFile) = True Then
                ' Checked after the file choice but before Excel starts, so an invalid profile
                ' exits with nothing to clean up.
                If Not _settingsProfile.IsValid Then
                    Core.Message.ShowMessage(New ShowMessageBoxArgs("The settings profile is not valid. Please check your settings.", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error), Me.ViewWindow)
                    Exit Sub
                End If

                Try
                    ' Counts as the first of the three non-row steps in _totalSteps.
                    SetStatus("Opening Excel...")
                    ' Get a new instance of Excel.
                    objApp = CType(CreateObject("Excel.Application"), Excel.Application)
                    With objApp
                        .Workbooks.Open(Filename:=sImportFile)
                        .Application.DisplayAlerts = False
                    End With

                    ' The row of the cell returned by SpecialCells(11) on the active sheet is
                    ' taken as the last row to import.
                    lRowCt = objApp.ActiveSheet.Cells.SpecialCells(11).Row
                    ' Manual mode stops Project from recalculating after every SetField; one
                    ' CalculateProject runs after the loop instead.
                    Me.ProjectApp.Calculation = MSProject.PjCalculation.pjManual
                    Me.ProjectApp.DisplayAlerts = False
                    ' Sets the interior pattern of columns A to G, from row 2 to the last row,
                    ' before any cell is marked.
                    objApp.Range("A2:G" & CStr(lRowCt)).Interior.Pattern = -4142

                    ' Example: for rows 2 to 11 (lRowCt = 11), the total is 11 - 2 + 3 = 12 steps,
                    ' ten rows plus opening Excel, calculating and closing.
                    _totalSteps = lRowCt - START_ROW + 3 ' One for each row and 3 more for opening Excel, Calculating and Closing Excel

                    ' Rows are independent: a failed field marks its cell and sets bErrors, and
                    ' the loop goes on to the next row.
                    For lRowIndex = START_ROW To lRowCt
                        SetStatus("Updating baseline data...")

                        Dim objRecord = Nothing

                        ' get the pointer
                        Try
                            ' Any exception from the lookup is swallowed and leaves objRecord as
                            ' Nothing, which is handled as an unknown ID.
                            objRecord = Me.ThisProject.Tasks.UniqueID(objApp.Cells(lRowIndex, COL_UID).Value)
                        Catch
                        End Try

                        If objRecord Is Nothing Then
                            ' The whole row gets color 49407, the orange named in the user
                            ' messages, and bTaskError later keeps Excel open.
                            objApp.Range("A" & CStr(lRowIndex) & ":G" & CStr(lRowIndex)).Interior.Color = 49407
                            bErrors = True
                            bTaskError = True
                        Else
                            Try
                                ' Each field write has its own Try, so one bad value marks only
                                ' its own cell; only COMException is caught, so any other
                                ' exception leaves the loop for the outer Catch.
                                objRecord.SetField(_settingsProfile.WpFieldID, objApp.Cells(lRowIndex, COL_WBS).Value)
                            Catch ex As COMException
                                objApp.Cells(lRowIndex, COL_WBS).Interior.Color = 49407
                                bErrors = True
                            End Try

                            Try
                                objRecord.SetField(_settingsProfile.EVTFieldID, objApp.Cells(lRowIndex, COL_EVT).Value)
                            Catch ex As COMException
                                objApp.Cells(lRowIndex, COL_EVT).Interior.Color = 49407
                                bErrors = True
                            End Try

                            Try
                                objRecord.SetField(_settingsProfile.MlsIdFieldID, objApp.Cells(lRowIndex, COL_MILEID).Value)
                            Catch ex As COMException
                                objApp.Cells(lRowIndex, COL_MILEID).Interior.Color = 49407
                                bErrors = True
                            End Try

                            Try
                                objRecord.SetField(_settingsProfile.MlsWeightFieldID, objApp.Cells(lRowIndex, COL_MILEWEIGHT).Value)
                            Catch ex As COMException
                                objApp.Cells(lRowIndex, COL_MILEWEIGHT).Interior.Color = 49407
                                bErrors = True
                            End Try

                            ' The base WBS column is optional and is written only when the profile
                            ' gives a field ID above zero.
                            If _settingsProfile.BaseWbsFieldID > 0 Then
                                Try
                                    objRecord.SetField(_settingsProfile.BaseWbsFieldID, objApp.Cells(lRowIndex, COL_BASEWBS).Value)
                                Catch ex As COMException
                                    objApp.Cells(lRowIndex, COL_BASEWBS).Interior.Color = 49407
                                    bErrors = True
                                End Try
                            End If

                            ' Chooses handling by the exemptions field's name: a name starting
                            ' with "NUMBER" in any case gets numeric handling, and any other field
                            ' takes the Else branch.
                            If UCase(Left(Me.ProjectApp.FieldConstantToFieldName(_settingsProfile.ExemptionsFieldID), 6)) = "NUMBER" Then
                                ' A blank exemptions cell is set to 0 both in the sheet and in the
                                ' task, so the numeric check below passes.
                                If CStr(objApp.Cells(lRowIndex, COL_EXEMPT).Value) = "" Then
                                    objApp.Cells(lRowIndex, COL_EXEMPT).Value = 0
                                    Try
                                        objRecord.SetField(_settingsProfile.ExemptionsFieldID, 0)
                                    Catch ex As COMException
                                        objApp.Cells(lRowIndex, COL_EXEMPT).Interior.Color = 49407
                                        bErrors = True
                                    End Try
                                End If

                                ' A non-numeric value writes 0 to the task, and Continue For skips
                                ' the plain write below.
                                If Not IsNumeric(objApp.Cells(lRowIndex, COL_EXEMPT).Value) Then
                                    Try
                                        objRecord.SetField(_settingsProfile.ExemptionsFieldID, 0)
                                        Continue For
                                    Catch ex As COMException
                                        objApp.Cells(lRowIndex, COL_EXEMPT).Interior.Color = 49407
                                        bErrors = True
                                        Continue For
                                    End Try
                                End If

                                ' Reached only for numeric values; a cell holding 3 sets the field
                                ' to 3. Nothing follows in the loop body, so Continue For ends the
                                ' row either way.
                                Try
                                    objRecord.SetField(_settingsProfile.ExemptionsFieldID, objApp.Cells(lRowIndex, COL_EXEMPT).Value)
                                    Continue For
                                Catch ex As COMException
                                    objApp.Cells(lRowIndex, COL_EXEMPT).Interior.Color = 49407
                                    bErrors = True
                                    Continue For
                                End Try

                            Else
                                ' Fields not named "NUMBER..." receive the cell value unchanged,
                                ' blanks included.
                                Try
                                    objRecord.SetField(_settingsProfile.ExemptionsFieldID, objApp.Cells(lRowIndex, COL_EXEMPT).Value)
                                Catch ex As COMException
                                    objApp.Cells(lRowIndex, COL_EXEMPT).Interior.Color = 49407
                                    bErrors = True
                                End Try
                            End If
                        End If
                    Next lRowIndex

                    ' Force calculations to run
                    SetStatus("Calculating...")

                    ' Runs once for all rows because calculation was switched to manual before the
                    ' loop.
                    Me.ProjectApp.CalculateProject()

                    ' Reset the display alerts to previous state if necessary.
                    Me.ProjectApp.DisplayAlerts = True

                    ' A missing task shows its own message and makes Excel visible; since every
                    ' missing task also sets bErrors, the second message below follows as well.
                    If bTaskError Then
                        Core.Message.ShowMessage(New ShowMessageBoxArgs("Some task Unique ID values in the import file " &
                            "were not found in the active project. All orange " &
                            "highlighted Unique ID values in the spreadsheet " &
                            "were ignored.", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error), Me.ViewWindow)

                        objApp.Visible = True
                        bCloseExcel = False
                    End If

                    ' On errors Excel is shown with the workbook unsaved, and clearing
                    ' bCloseExcel stops the Finally block from closing it before the user can
                    ' review it.
                    If bErrors Then
                        Core.Message.ShowMessage(New ShowMessageBoxArgs("Issues were encountered while importing the Baseline EV Data. Some EV Data could not be set." & vbCrLf &
                            "Please review the spreadsheet and the orange highlighted cells that were not updated.",
                            TITLE, MessageBoxButtons.OK, MessageBoxIcon.Exclamation), Me.ViewWindow)

                        objApp.Visible = True
                        bCloseExcel = False
                    Else
                        SetStatus("Closing Excel")

                        ' Closes without saving, so any blanks changed to 0 in the exemptions
                        ' column are not saved to the file.
                        objApp.ActiveWindow.Close(False)
                        objApp.Application.DisplayAlerts = True
                        objApp.Quit()
                        ' Clean up references to Excel.
                        Marshal.ReleaseComObject(objApp)

                        SetStatus("", False)

                        Core.Message.ShowMessage(New ShowMessageBoxArgs("Import Complete!", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Information), Me.ViewWindow)
                    End If

                    SetStatus("", False)

                    ' Cleared on every path that gets here, so Finally has no reference left to
                    ' close; on the review paths Excel keeps running, visible to the user.
                    objApp = Nothing
                Catch ex As Exception

                    ' Log the exception.
                    Dim logger As New ErrorLogger(Me.ViewWindow)
                    ' The exception is logged, not rethrown, so the caller returns normally even
                    ' when the import failed.
                    logger.LogException(ex, False)

                Finally
                    ' Reset the display alerts to previous state if necessary.
                    Me.ProjectApp.DisplayAlerts = True

                    ' Restores the calculation mode saved before any change, whether the import
                    ' succeeded or failed.
                    Me.ProjectApp.Calculation = lCalcPriorState

                    SetStatus("", False)

                    ' Holds a live reference only when an exception left the Try after Excel was
                    ' created; Excel is then closed without saving.
                    If bCloseExcel = True Then
                        If objApp IsNot Nothing Then
                            objApp.DisplayAlerts = True
                            If objApp.ActiveWorkbook IsNot Nothing Then
                                objApp.ActiveWorkbook.Close(False)
                            End If
                            objApp.Quit()
                            ' Clean up references to Excel.
                            Marshal.ReleaseComObject(objApp)
                            objApp = Nothing
                        End If
                    End If
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Increments the shared step counter unless updateStep is False, then sends step, total
        ''' and text to the view model; the False calls only change or clear the text. Example: with
        ''' _totalSteps = 12, the first call reports 0 of 12 and the first row reports 1 of 12.
        ''' </summary>
        Private Sub SetStatus(text As String, Optional updateStep As Boolean = True)
            If updateStep Then
                _currentStep += 1
            End If

            Me.ViewModel.UpdateProgress(_currentStep, _totalSteps, text)
        End Sub

#End Region ' Methods

#End Region ' Methods

    End Class
End Namespace
