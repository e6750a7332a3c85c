' Stand-in for the operating system's COM file monikers that VB's GetObject(path) uses to open a Milestones
' Professional chart: in the add-in's root namespace, so MilesToPngModel's unqualified GetObject(filePath) binds
' here before Microsoft.VisualBasic.Interaction.GetObject. A chart file (an existing file whose extension
' begins with ".ml", as MilesToPngModel's search pattern "*.ml*") opens as a ChartDocument; anything else goes
' on to Interaction.GetObject.
Imports System.IO

Namespace QuasaVia

    Public Module ChartFileMoniker

        Public Function GetObject(Optional PathName As String = Nothing, Optional [Class] As String = Nothing) As Object
            If [Class] Is Nothing AndAlso Not String.IsNullOrEmpty(PathName) AndAlso File.Exists(PathName) AndAlso
               Path.GetExtension(PathName).StartsWith(".ml", StringComparison.OrdinalIgnoreCase) Then
                Return New Milestones.ChartDocument()
            End If
            Return Interaction.GetObject(PathName, [Class])
        End Function

    End Module

End Namespace
