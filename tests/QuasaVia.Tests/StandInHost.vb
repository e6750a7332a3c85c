Imports System.Reflection
Imports System.Runtime.Serialization

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Hands the stand-in Project to the add-in the way Add-in Express does: AddinModule.CurrentInstance
''' with HostApplication set. The module is made without its constructor, which needs WPF.
''' </summary>
Public Module StandInHost

    Public Function NewSchedule(ByRef app As Application) As Project
        app = New Application
        Dim prj As Project = app.Projects.Add("Plan.mpp")
        prj.ProjectStart = #3/2/2026 8:00:00 AM#
        Dim host As AddinModule = FormatterServices.GetUninitializedObject(GetType(AddinModule))
        host.HostApplication = app
        GetType(AddinExpress.MSO.ADXAddinModule).GetField("_currentInstance", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, host)
        Return prj
    End Function

    ''' <summary>Runs IpmdarModel.GatherAllTaskData and returns its records by export file name.</summary>
    Public Function GatherTasks(model As IpmdarModel, settings As IpmdarSettings, prj As Project, msTasks As Tasks) As Dictionary(Of String, Object)
        ' As ExportAll resets the export lists before gathering.
        ReDim model._exportNames(0)
        ReDim model._exportObjects(0)
        GetType(IpmdarModel).GetMethod("GatherAllTaskData", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(model, {settings, prj, msTasks})
        Dim records As New Dictionary(Of String, Object)
        For i As Integer = 0 To UBound(model._exportNames)
            records.Add(model._exportNames(i), model._exportObjects(i))
        Next
        Return records
    End Function

    ''' <summary>One line per record: the given properties joined by "|", records joined by ";".</summary>
    Public Function Rows(records As IEnumerable, ParamArray names() As String) As String
        Dim lines As New List(Of String)
        For Each record As Object In records
            lines.Add(String.Join("|", names.Select(Function(n) If(CallByName(record, n, CallType.Get), "-").ToString())))
        Next
        Return String.Join(";", lines)
    End Function
End Module
