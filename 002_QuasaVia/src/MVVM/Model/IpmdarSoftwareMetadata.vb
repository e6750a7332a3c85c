' Records which software produced the schedule data and which software exported it. Gather takes
' the exporter's name, version and company from the running assembly's info. It takes the data
' side from the Project application's name and version, and stores the given project file name as
' the comment.
Imports QuasaVia.MVVM.Model
Imports Microsoft.Office.Interop


Namespace MVVM.Model
    Public Class IpmdarSoftwareMetadata
        Public Property Data_SoftwareName As String

        Public Property Data_SoftwareVersion As String

        Public Property Data_SoftwareCompanyName As String

        Public Property Data_SoftwareComments As String

        Public Property Export_SoftwareName As String

        Public Property Export_SoftwareVersion As String

        Public Property Export_SoftwareCompanyName As String

        Public Property Export_SoftwareComments As String

        Public Sub Gather(objProject As Microsoft.Office.Interop.MSProject.Application, sProjectFilename As String)
            Export_SoftwareCompanyName = My.Application.Info.CompanyName
            Export_SoftwareName = My.Application.Info.ProductName
            Export_SoftwareVersion = My.Application.Info.Version.ToString
            Data_SoftwareName = objProject.Name
            Data_SoftwareCompanyName = "Microsoft"
            Data_SoftwareVersion = objProject.Version
            Data_SoftwareComments = sProjectFilename
            ' No property name here contains ID, so cleanup only removes control characters,
            ' collapses whitespace and turns empty values into Nothing.
            TrimAllProperties(Me)
        End Sub

    End Class
End Namespace
