' Stand-in for Microsoft Project's project objects (Project, Projects, Subprojects, Subproject, BaseCalendars): a
' project keeps its rows of tasks, links, calendars, document properties, custom field names and value lists, and the
' dates set on it. Project-level baseline and actual dates are those of the project summary task (ID 0).
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.MSProject

    Public Class Project
        Friend ReadOnly Rows As New List(Of Task)
        Friend ReadOnly Dependencies As New List(Of TaskDependency)
        Friend ReadOnly CustomFieldNames As New Dictionary(Of Integer, String)
        Friend ReadOnly ValueLists As New Dictionary(Of Integer, List(Of String()))
        Private _lastUniqueID As Integer
        Private _statusDate As Object = "NA"

        Public Property Name As String
        ''' <summary>The folder the project file is in; "" before it is saved.</summary>
        Public Property Path As String = ""
        Public Property [ReadOnly] As Boolean
        Public Property HoursPerDay As Double = 8
        Public Property DefaultStartTime As Object = #8:00:00 AM#
        Public Property DefaultFinishTime As Object = #5:00:00 PM#
        Public Property CurrentFilter As String = "All Tasks"
        Public Property ProjectStart As Object = Date.Today.AddHours(8)
        Public Property Calendar As Calendar
        Public ReadOnly Property BaseCalendars As New BaseCalendars
        Public ReadOnly Property Subprojects As New Subprojects
        Public ReadOnly Property CustomDocumentProperties As New DocumentProperties
        Public ReadOnly Property BuiltinDocumentProperties As New DocumentProperties
        Public ReadOnly Property ProjectSummaryTask As Task
        Public ReadOnly Property Tasks As Tasks

        Public Sub New(Optional name As String = "Project1")
            Me.Name = name
            Tasks = New Tasks(Me, Rows)
            ProjectSummaryTask = New Task(Me, 0, True) With {.Name = IO.Path.GetFileNameWithoutExtension(name)}
            Calendar = BaseCalendars.Add("Standard")
            For Each builtin As String In {"Title", "Subject", "Author", "Manager", "Company", "Category", "Keywords", "Comments"}
                BuiltinDocumentProperties.Add(builtin, False, MsoDocProperties.msoPropertyTypeString, "")
            Next
        End Sub

        Friend Function NextUniqueID() As Integer
            _lastUniqueID += 1
            Return _lastUniqueID
        End Function

        Public ReadOnly Property FullName As String
            Get
                Return If(Path = "", Name, IO.Path.Combine(Path, Name))
            End Get
        End Property

        ''' <summary>A date, or "NA" when not set.</summary>
        Public Property StatusDate As Object
            Get
                Return _statusDate
            End Get
            Set(value As Object)
                _statusDate = If(value IsNot Nothing AndAlso IsDate(value), CObj(CDate(value)), "NA")
            End Set
        End Property

        ''' <summary>The latest finish of the tasks; the project start while there are none.</summary>
        Public ReadOnly Property ProjectFinish As Object
            Get
                If ProjectSummaryTask.Summary Then Return ProjectSummaryTask.Finish
                Return ProjectStart
            End Get
        End Property

        Public ReadOnly Property BaselineStart As Object
            Get
                Return ProjectSummaryTask.BaselineStart
            End Get
        End Property

        Public ReadOnly Property BaselineFinish As Object
            Get
                Return ProjectSummaryTask.BaselineFinish
            End Get
        End Property

        Public ReadOnly Property ActualStart As Object
            Get
                Return ProjectSummaryTask.ActualStart
            End Get
        End Property

        Public ReadOnly Property ActualFinish As Object
            Get
                Return ProjectSummaryTask.ActualFinish
            End Get
        End Property
    End Class

    Public Class Projects
        Friend ReadOnly Items As New List(Of Project)
        Private ReadOnly _application As _MSProject

        Friend Sub New(application As _MSProject)
            _application = application
        End Sub

        ''' <summary>By full name or name (case-insensitive).</summary>
        Default Public ReadOnly Property Item(Index As Object) As Project
            Get
                ' The index is always compared as text against FullName or Name. A number such as
                ' 1 therefore throws here, whereas Project also accepts a numeric position into
                ' Projects.
                For Each p As Project In Items
                    If String.Equals(p.FullName, CStr(Index), StringComparison.OrdinalIgnoreCase) OrElse
                       String.Equals(p.Name, CStr(Index), StringComparison.OrdinalIgnoreCase) Then Return p
                Next
                Throw New ArgumentException("The argument value is not valid: no open project '" & CStr(Index) & "'.")
            End Get
        End Property

        ''' <summary>Opens a new, empty project and makes it the active one.</summary>
        Public Function Add(Optional Name As String = Nothing) As Project
            ' The only parameter here is a name. Project's Projects.Add takes DisplayProjectInfo,
            ' Template and FileNewDialog instead, so its first argument is not a name there.
            Dim added As New Project(If(Name, "Project" & (Items.Count + 1)))
            Items.Add(added)
            _application.ActiveProject = added
            Return added
        End Function
    End Class

    Public Class Subproject
        ''' <summary>The inserted project; Nothing when its file cannot be reached.</summary>
        Public Property SourceProject As Project
    End Class

    Public Class Subprojects
        Implements IEnumerable
        Friend ReadOnly Items As New List(Of Subproject)

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        ''' <summary>Inserts a project as a subproject.</summary>
        Public Function Add(SourceProject As Project) As Subproject
            ' This stub takes an open Project and only records it; no task row is added to the
            ' host project. Project's Subprojects.Add takes a file name and inserts the subproject
            ' as a task.
            Dim added As New Subproject With {.SourceProject = SourceProject}
            Items.Add(added)
            Return added
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    Public Class BaseCalendars
        Implements IEnumerable
        Friend ReadOnly Items As New List(Of Calendar)

        ''' <summary>By name; throws for a name it lacks.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Calendar
            Get
                ' As with Projects, the index is always compared as a name, so a numeric position
                ' throws in this stub. Project also accepts a number here.
                For Each c As Calendar In Items
                    If String.Equals(c.Name, CStr(Index), StringComparison.OrdinalIgnoreCase) Then Return c
                Next
                Throw New ArgumentException("The argument value is not valid: no calendar '" & CStr(Index) & "'.")
            End Get
        End Property

        ''' <summary>Creates a base calendar with the standard working week.</summary>
        Public Function Add(Name As String) As Calendar
            Dim added As New Calendar(Name)
            Items.Add(added)
            Return added
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

End Namespace
