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
        prj.StatusDate = #3/6/2026 5:00:00 PM#
        Dim host As AddinModule = FormatterServices.GetUninitializedObject(GetType(AddinModule))
        host.HostApplication = app
        GetType(AddinExpress.MSO.ADXAddinModule).GetField("_currentInstance", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, host)
        Return prj
    End Function

    ''' <summary>A new, empty folder under the temporary folder.</summary>
    Public Function NewFolder() As String
        Return IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "QuasaVia" & Guid.NewGuid().ToString("N"))).FullName
    End Function

    ''' <summary>
    ''' Runs IpmdarModel.ExportAll as the export window runs it once the user has accepted the
    ''' warnings, into a new folder, and returns the records that it gathered by export file name.
    ''' </summary>
    Public Function Export(model As IpmdarModel, settings As IpmdarSettings) As Dictionary(Of String, Object)
        Dim folder As String = NewFolder()
        model.ExportAll(settings, #3/6/2026#, settings.DurationInDays, True, folder, True)
        IO.Directory.Delete(folder, True)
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
