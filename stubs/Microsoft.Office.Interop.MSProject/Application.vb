' Stand-in for Microsoft Project's Application object (also seen through its _MSProject interface) with the window,
' selection and cell it hands out: it keeps the open projects, the active one, what is selected and the settings the
' add-in reads and writes. Views, filters and sorting draw nothing here: a filter applied is recorded as the project's
' current filter, and selecting the sheet selects every row. Date arithmetic works in working minutes over a calendar.
Imports System.Globalization
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.MSProject

    Public Class Selection
        Public Property Tasks As Tasks
    End Class

    Public Class Cell
        Public Property Task As Task
    End Class

    Public Class View
        Public Property Screen As PjViewScreen = PjViewScreen.pjGantt
    End Class

    Public Class Pane
        Public ReadOnly Property View As New View
    End Class

    Public Class Window
        Public ReadOnly Property TopPane As New Pane
    End Class

    Public Class _MSProject
        Private _activeProject As Project
        Friend ReadOnly Filters As New Dictionary(Of String, List(Of Object()))
        Friend SortKeys As Object()

        Public Property Name As String = "Microsoft Project"
        Public Property Version As String = "16.0"
        Public Property Edition As PjEditionType = PjEditionType.pjEditionProfessional
        Public Property AutomationSecurity As MsoAutomationSecurity = MsoAutomationSecurity.msoAutomationSecurityLow
        Public Property Calculation As PjCalculation = PjCalculation.pjAutomatic
        Public Property DisplayAlerts As Boolean = True
        Public Property ScreenUpdating As Boolean = True
        Public Property Top As Double
        Public Property Left As Double
        Public Property Height As Double = 600
        Public Property Width As Double = 800
        Public ReadOnly Property ActiveWindow As New Window
        Public ReadOnly Property ActiveSelection As New Selection
        Public ReadOnly Property ActiveCell As New Cell
        Public ReadOnly Property Projects As Projects

        Public Sub New()
            Projects = New Projects(Me)
        End Sub

        ''' <summary>Setting it (to a project not yet open, it is opened) clears the selection.</summary>
        Public Property ActiveProject As Project
            Get
                Return _activeProject
            End Get
            Set(value As Project)
                If value IsNot Nothing AndAlso Not Projects.Items.Contains(value) Then Projects.Items.Add(value)
                _activeProject = value
                ActiveSelection.Tasks = If(value Is Nothing, Nothing, New Tasks(value, New List(Of Task)))
                ActiveCell.Task = Nothing
            End Set
        End Property

        Private Function Calendar(given As Object) As Calendar
            If TypeOf given Is Calendar Then Return given
            Return ActiveProject.Calendar
        End Function

        Private ReadOnly Property HoursPerDay As Double
            Get
                Return If(ActiveProject Is Nothing, 8, ActiveProject.HoursPerDay)
            End Get
        End Property

#Region "Files"
        ''' <summary>Makes the project of that file active, opening it (as an empty project named after the file) when
        ''' it is not open yet.</summary>
        Public Function FileOpenEx(Optional Name As Object = Nothing, Optional [ReadOnly] As Object = False, Optional Merge As Object = Nothing,
                                   Optional TaskInformation As Object = Nothing, Optional Table As Object = Nothing, Optional Sheet As Object = Nothing,
                                   Optional NoAuto As Object = Nothing, Optional UserID As Object = Nothing, Optional DatabasePassWord As Object = Nothing,
                                   Optional FormatID As Object = Nothing, Optional Map As Object = Nothing, Optional openPool As Object = Nothing,
                                   Optional Password As Object = Nothing, Optional WriteResPassword As Object = Nothing, Optional IgnoreReadOnlyRecommended As Object = Nothing,
                                   Optional XMLName As Object = Nothing, Optional DoNotLoadFromEnterprise As Object = Nothing) As Boolean
            Dim file As String = CStr(Name)
            Dim opened As Project = Projects.Items.FirstOrDefault(Function(p) String.Equals(p.FullName, file, StringComparison.OrdinalIgnoreCase))
            If opened Is Nothing Then opened = New Project(IO.Path.GetFileName(file)) With {.Path = IO.Path.GetDirectoryName(file)}
            opened.ReadOnly = CBool([ReadOnly])
            ActiveProject = opened
            Return True
        End Function
#End Region

#Region "Selection, views and filters"
        ''' <summary>Recalculates; there is no scheduling engine, so nothing changes.</summary>
        Public Function CalculateProject() As Boolean
            Return ActiveProject IsNot Nothing
        End Function

        Private Sub SelectTasks(rows As List(Of Task))
            ActiveSelection.Tasks = New Tasks(ActiveProject, rows)
            ActiveCell.Task = rows.FirstOrDefault()
        End Sub

        ''' <summary>Selects every row of the active project that the applied filter shows.</summary>
        Public Function SelectSheet() As Boolean
            SelectTasks(ActiveProject.Rows.Where(AddressOf Shown).ToList())
            Return True
        End Function

        ''' <summary>Whether the applied filter shows a task: its "equals" and "does not equal" lines must all hold.</summary>
        Private Function Shown(row As Task) As Boolean
            Dim lines As List(Of Object()) = Nothing
            If row Is Nothing OrElse Not Filters.TryGetValue(ActiveProject.CurrentFilter, lines) Then Return True
            For Each line As Object() In lines
                Dim text As String = row.GetField(FieldNameToFieldConstant(If(CStr(line(0)) = "", CStr(line(1)), CStr(line(0)))))
                If CStr(line(2)) = "equals" AndAlso text <> CStr(line(3)) Then Return False
                If CStr(line(2)) = "does not equal" AndAlso text = CStr(line(3)) Then Return False
            Next
            Return True
        End Function

        ''' <summary>Selects the first row.</summary>
        Public Function SelectBeginning(Optional Extend As Object = False) As Boolean
            SelectTasks(ActiveProject.Rows.Take(1).ToList())
            Return True
        End Function

        ''' <summary>Selects a row: Row rows below the active cell, or row number Row when RowRelative is False.</summary>
        Public Function SelectRow(Optional Row As Object = 0, Optional RowRelative As Object = True, Optional Height As Object = Nothing,
                                  Optional Extend As Object = Nothing, Optional Add As Object = Nothing) As Boolean
            Dim rows As List(Of Task) = ActiveProject.Rows
            Dim current As Integer = If(ActiveCell.Task Is Nothing, 0, Math.Max(0, rows.IndexOf(ActiveCell.Task)))
            Dim target As Integer = If(CBool(RowRelative), current + CInt(Row), CInt(Row) - 1)
            If rows.Count = 0 Then Return True
            If target < 0 OrElse target >= rows.Count Then Throw New ArgumentException("The argument value is not valid: no row " & (target + 1) & ".")
            SelectTasks(New List(Of Task) From {rows(target)})
            Return True
        End Function

        ''' <summary>Moves the active cell to the first task, from the active cell down, whose field equals Value.</summary>
        Public Function Find(Optional Field As Object = Nothing, Optional Test As Object = "equals", Optional Value As Object = Nothing,
                             Optional [Next] As Object = True, Optional MatchCase As Object = False) As Boolean
            If Not String.Equals(CStr(Test), "equals", StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("Find supports the test 'equals' only.")
            Dim fieldID As PjField = FieldNames.FieldConstant(CStr(Field))
            Dim rows As List(Of Task) = ActiveProject.Rows
            For i As Integer = Math.Max(0, If(ActiveCell.Task Is Nothing, 0, rows.IndexOf(ActiveCell.Task))) To rows.Count - 1
                If rows(i) Is Nothing Then Continue For
                Dim comparison As StringComparison = If(CBool(MatchCase), StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
                If String.Equals(rows(i).GetField(fieldID), CStr(Value), comparison) Then
                    SelectTasks(New List(Of Task) From {rows(i)})
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>Records the filter as the active project's current filter.</summary>
        Public Function FilterApply(Optional Name As Object = Nothing, Optional Highlight As Object = Nothing, Optional Value1 As Object = Nothing,
                                    Optional Value2 As Object = Nothing) As Boolean
            ActiveProject.CurrentFilter = CStr(Name)
            Return True
        End Function

        ''' <summary>Records a filter's definition line by line (Create starts it anew).</summary>
        Public Function FilterEdit(Name As Object, TaskFilter As Object, Optional Create As Object = False, Optional OverwriteExisting As Object = False,
                                   Optional Parenthesis As Object = Nothing, Optional NewName As Object = Nothing, Optional FieldName As Object = Nothing,
                                   Optional NewFieldName As Object = Nothing, Optional Test As Object = Nothing, Optional Value As Object = Nothing,
                                   Optional Operation As Object = Nothing, Optional ShowInMenu As Object = Nothing,
                                   Optional ShowSummaryTasks As Object = Nothing) As Boolean
            Dim key As String = CStr(Name)
            If CBool(Create) OrElse Not Filters.ContainsKey(key) Then Filters(key) = New List(Of Object())
            Filters(key).Add({FieldName, NewFieldName, Test, Value, Operation, ShowSummaryTasks})
            Return True
        End Function

        ''' <summary>Records the sort keys; rows keep their order.</summary>
        Public Function Sort(Optional Key1 As Object = Nothing, Optional Key1Ascending As Object = True, Optional Key2 As Object = Nothing,
                             Optional Key2Ascending As Object = True, Optional Key3 As Object = Nothing, Optional Key3Ascending As Object = True,
                             Optional Renumber As Object = False, Optional Outline As Object = True) As Boolean
            SortKeys = {Key1, Key2, Key3}
            Return True
        End Function

        Public Function WindowActivate(Optional WindowName As Object = Nothing, Optional DialogID As Object = Nothing, Optional TopPane As Object = Nothing) As Boolean
            Return True
        End Function
#End Region

#Region "Dates and durations"
        ''' <summary>The moment Duration working minutes after StartDate on the calendar (the project's by default).</summary>
        Public Function DateAdd(StartDate As Object, Duration As Object, Optional Calendar As Object = Nothing) As Object
            Return Me.Calendar(Calendar).AddWorkMinutes(CDate(StartDate), CDbl(Duration))
        End Function

        ''' <summary>Working minutes from StartDate to FinishDate on the calendar (the project's by default).</summary>
        Public Function DateDifference(StartDate As Object, FinishDate As Object, Optional Calendar As Object = Nothing) As Integer
            Return Me.Calendar(Calendar).WorkMinutes(CDate(StartDate), CDate(FinishDate))
        End Function

        ''' <summary>Date text; format 20 is the date alone as month/day/year.</summary>
        Public Function DateFormat(DayDate As Object, Optional Format As Object = Nothing) As String
            If Not IsDate(DayDate) Then Return "NA"
            If Format IsNot Nothing AndAlso CInt(Format) = 20 Then Return CDate(DayDate).ToString("M/d/yyyy", CultureInfo.InvariantCulture)
            Return CStr(CDate(DayDate))
        End Function

        ''' <summary>Working minutes as days text ("1 day", "2.5 days").</summary>
        Public Function DurationFormat(Duration As Object, Optional Units As Object = Nothing) As String
            Return FieldNames.FormatDuration(CDbl(Duration), HoursPerDay)
        End Function
#End Region

#Region "Fields"
        Public Function FieldNameToFieldConstant(FieldName As String, Optional FieldType As PjFieldType = PjFieldType.pjTask) As Integer
            If FieldType <> PjFieldType.pjTask Then Throw New ArgumentException("Only task fields are known here.")
            Return FieldNames.FieldConstant(FieldName)
        End Function

        Public Function FieldConstantToFieldName(Field As Integer) As String
            Return FieldNames.FieldName(CType(Field, PjField))
        End Function

        ''' <summary>The name given to a custom field in the active project; Nothing when it has none.</summary>
        Public Function CustomFieldGetName(FieldID As PjCustomField) As String
            Dim found As String = Nothing
            ActiveProject.CustomFieldNames.TryGetValue(CInt(FieldID), found)
            Return found
        End Function

        ''' <summary>Adds an entry to a custom field's value list in the active project.</summary>
        Public Function CustomFieldValueListAdd(FieldID As PjCustomField, Value As Object, Optional Description As Object = Nothing) As Boolean
            Dim key As Integer = CInt(FieldID)
            If Not ActiveProject.ValueLists.ContainsKey(key) Then ActiveProject.ValueLists(key) = New List(Of String())
            ActiveProject.ValueLists(key).Add({CStr(Value), If(Description Is Nothing, "", CStr(Description))})
            Return True
        End Function

        ''' <summary>Entry Index (1-based) of a custom field's value list; throws when the field has no such entry.</summary>
        Public Function CustomFieldValueListGetItem(FieldID As PjCustomField, Item As PjValueListItem, Index As Integer) As String
            Dim list As List(Of String()) = Nothing
            If Not ActiveProject.ValueLists.TryGetValue(CInt(FieldID), list) OrElse Index < 1 OrElse Index > list.Count Then
                Throw New ArgumentException("The field has no value list entry " & Index & ".")
            End If
            Return list(Index - 1)(If(Item = PjValueListItem.pjValueListDescription, 1, 0))
        End Function
#End Region

    End Class

    Public Class Application
        Inherits _MSProject
    End Class

End Namespace
