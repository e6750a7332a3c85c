' Shared helpers for the export model: the string cleanup each Gather runs, date formatting, task
' keys, lookups in the registry and in the host application, and conversion of calendar shifts to
' hours. TrimAllProperties works by reflection, so it fits any model object and chooses how strict
' to be from each property's name. GetWeekdayWorkhours and GetPeriodWorkhours apply one shared
' summing rule, and MinsToHrs does the minute-to-hour division.
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Interop.MSProject
Imports Microsoft.Win32

Namespace MVVM.Model
    Public Module IpmdarConstants
        ''' <summary>
        ''' Joined to SETTINGS_SUBKEY, this names the HKEY_CURRENT_USER key that ProfExists
        ''' searches. That base path is where the classic VB SaveSetting function stores its values.
        ''' </summary>
        Public Const LEGACY_DARSETTINGS_SAVE As String = "IPMDAR_Settings"
        Public Const SETTINGS_SUBKEY As String = "Software\VB and VBA Program Settings\"
        Public Const CBNAVAL As String = "(Not Applicable)"
        Public Const STARTTEXT_PROJ_NAME As String = "Project Field Name"
        Public Const STARTTEXT_PROJ_VALUE As String = "Project Field Value"
        Public Const STARTTEXT_PROJ_COMMENTS As String = "Project Field Comments"
        Public Const STARTTEXT_TASK_NAME As String = "Task Field Name"
        Public Const STARTTEXT_TASK_COMMENTS As String = "Task Field Comments"

        Private Const DATEFORMAT As String = "yyyy-MM-dd"
        Private Const PROFTAG As String = "Profile: "
        ''' <summary>
        ''' Cleans every public String property that isn't Nothing. First it removes control
        ''' characters other than tab, line feed and carriage return. For names containing ID it
        ''' also removes everything outside space to tilde. It then collapses whitespace runs to one
        ''' space and trims, and an empty result is stored as Nothing. Example: "  AB&lt;tab&gt;C
        ''' 12 " becomes "AB C 12" normally, but "ABC 12" for an ID property, because the tab is
        ''' stripped before the collapse.
        ''' </summary>
        Public Sub TrimAllProperties(ByRef oToTrim As Object)
            Dim properties() As PropertyInfo = oToTrim.GetType.GetProperties()

            Dim scrubProp As PropertyInfo
            Dim strTrimProp As String = ""
            Dim strCleanProp As String = ""
            Dim multipleSpaces As String = "\s+"
            Dim nonTypical As String = "[^\u0020-\u007E]+"
            Dim nonLegal As String = "[\u0000-\u0008\u000B-\u000C\u000E-\u001F\u007F]+"

            Dim rgxMultipleSpaces As New Regex(multipleSpaces)
            Dim rgxNonTypical As New Regex(nonTypical) 'Characters Between 32-126
            Dim rgxNonLegal As New Regex(nonLegal)  'Characters between 0-8, 11-12, 14-31 and 127 

            'loop through our properties only string types to trim and remove extra spaces
            For Each scrubProp In properties
                If scrubProp.PropertyType Is GetType(String) Then
                    If scrubProp.GetValue(oToTrim) IsNot Nothing Then 'we don't care about empty props
                        strTrimProp = CType(scrubProp.GetValue(oToTrim), String)
                        strCleanProp = rgxNonLegal.Replace(strTrimProp, String.Empty)
                        If IsStringIDProp(scrubProp.Name) Then 'if it is ID no spaces allowed only range of between 32-126 only
                            strCleanProp = rgxNonTypical.Replace(strCleanProp, String.Empty)
                        End If
                        strCleanProp = rgxMultipleSpaces.Replace(strCleanProp, " ").Trim()
                        If strCleanProp = "" Then strCleanProp = Nothing
                        scrubProp.SetValue(oToTrim, strCleanProp)
                    End If
                End If
            Next
        End Sub
        ''' <summary>
        ''' A plain substring test, so CalendarID and ContractorIDCodeTypeID both count, as would
        ''' any name that merely contains those two capitals.
        ''' </summary>
        Public Function IsStringIDProp(sPropName As String) As Boolean
            Return InStr(sPropName, "ID") <> 0
        End Function
        ''' <summary>
        ''' Reformats the value as year-month-day with zero-padded month and day when IsDate can
        ''' parse it, and IsDate parses by the current culture. Anything unparsable, including empty
        ''' input, returns Nothing instead of raising an error.
        ''' </summary>
        Public Function FormatDate(sValue As String) As String
            Dim returnDate As Date = Nothing
            If IsDate(sValue) Then
                returnDate = CType(sValue, Date)
                FormatDate = Format(returnDate, DATEFORMAT)
            Else
                FormatDate = Nothing
            End If
        End Function

        ''' <summary>
        ''' The key of a task in the export: its Guid when subprojects are exported, else its Unique ID.
        ''' </summary>
        Public Function TaskKey(ByVal msTask As Microsoft.Office.Interop.MSProject.Task, ByVal useGuid As Boolean) As String
            If useGuid Then Return CObj(msTask).Guid.ToString()
            Return msTask.UniqueID.ToString
        End Function

        ''' <summary>
        ''' True only if the legacy settings key exists and has a subkey named exactly "Profile: "
        ''' followed by the profile name. A missing key returns False, and the key is closed on both
        ''' the early return and the normal path.
        ''' </summary>
        Public Function ProfExists(sProfileName As String) As Boolean
            Dim bReturn As Boolean = False
            Dim sTempName As String
            Dim tmpKey As RegistryKey = Registry.CurrentUser.OpenSubKey(SETTINGS_SUBKEY & LEGACY_DARSETTINGS_SAVE)

            If Not tmpKey Is Nothing Then
                For Each sTempName In tmpKey.GetSubKeyNames
                    If PROFTAG & sProfileName = sTempName Then
                        bReturn = True
                        tmpKey.Close()
                        Return bReturn
                    End If
                Next
                tmpKey.Close()
            End If

            Return bReturn
        End Function
        ''' <summary>
        ''' Any exception from the lookup is read as "no such field". The lookup checks task fields
        ''' only.
        ''' </summary>
        Public Function ProjectFieldExists(ByVal objProject As Microsoft.Office.Interop.MSProject.Application, sFieldName As String) As Boolean
            Dim bExists As Boolean = True
            Try
                objProject.FieldNameToFieldConstant(sFieldName, PjFieldType.pjTask)
            Catch ex As Exception
                bExists = False
            End Try
            Return bExists
        End Function

        ''' <summary>
        ''' Decimal division keeps the fraction, so 90 minutes gives 1.5 hours.
        ''' </summary>
        Public Function MinsToHrs(lDuration As Long) As Decimal
            Return New Decimal(lDuration) / New Decimal(60)
        End Function

        ''' <summary>
        ''' Adds up Shift1 to Shift5, skipping any shift whose Start isn't a date. Each span is
        ''' converted to hours, and 24 is added when the result is zero or negative, so a shift past
        ''' midnight still counts. For example, 22:00 to 06:00 is −960 minutes, which is −16 hours,
        ''' which becomes 8. A shift with equal start and finish counts as 24 hours.
        ''' </summary>
        Public Function GetWeekdayWorkhours(msWeekday As WeekDay) As Decimal
            Dim msShift As Shift
            Dim dMinutes As Decimal
            Dim dHours As Decimal

            For i As Integer = 1 To 5
                Select Case i
                    Case 1
                        msShift = msWeekday.Shift1
                    Case 2
                        msShift = msWeekday.Shift2
                    Case 3
                        msShift = msWeekday.Shift3
                    Case 4
                        msShift = msWeekday.Shift4
                    Case 5
                        msShift = msWeekday.Shift5
                    Case Else
                        msShift = msWeekday.Shift1
                End Select
                If IsDate(msShift.Start) Then
                    ' The value held here is already in hours, because MinsToHrs divided by 60;
                    ' that is why the wrap amount is 24.
                    dMinutes = MinsToHrs(DateDiff(DateInterval.Minute, msShift.Start, msShift.Finish))
                    If (dMinutes <= 0) Then
                        dMinutes = dMinutes + 24
                    End If
                    dHours = dHours + dMinutes
                End If
            Next

            Return dHours

        End Function

        ''' <summary>
        ''' Same rule as GetWeekdayWorkhours, applied to a calendar Period. For example, one shift
        ''' of 09:00 to 13:30 gives 4.5 hours.
        ''' </summary>
        Public Function GetPeriodWorkhours(msPeriod As Period) As Decimal
            Dim msShift As Shift
            Dim dMinutes As Decimal
            Dim dHours As Decimal

            For i As Integer = 1 To 5
                Select Case i
                    Case 1
                        msShift = msPeriod.Shift1
                    Case 2
                        msShift = msPeriod.Shift2
                    Case 3
                        msShift = msPeriod.Shift3
                    Case 4
                        msShift = msPeriod.Shift4
                    Case 5
                        msShift = msPeriod.Shift5
                    Case Else
                        msShift = msPeriod.Shift1
                End Select
                If IsDate(msShift.Start) Then
                    dMinutes = MinsToHrs(DateDiff(DateInterval.Minute, msShift.Start, msShift.Finish))
                    If (dMinutes <= 0) Then
                        dMinutes = dMinutes + 24
                    End If
                    dHours = dHours + dMinutes
                End If
            Next

            Return dHours

        End Function
    End Module
End Namespace
