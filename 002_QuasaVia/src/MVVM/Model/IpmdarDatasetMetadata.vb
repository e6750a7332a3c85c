' Carries the report's dataset-level metadata for export: marking, dates, contractor, point of
' contact, contract, program and EVMS acceptance. Gather copies these values from an
' IpmdarSettings object, normalizes the dates with FormatDate and finishes with TrimAllProperties.
' The error list is created empty in the constructor and handed out by reference.
Imports QuasaVia.MVVM.Model
Imports Newtonsoft.Json

Namespace MVVM.Model
    Public Class IpmdarDatasetMetadata
#Region "PrivateAssets"
        Const myFileName As String = JSONFileNames.DATASETMETADATA
        Private ErrorList As List(Of IpmdarError)
#End Region
        Public Property SecurityMarking As String
        Public Property DistributionStatement As String
        Public Property ReportingPeriodEndDate As String
        Public Property ContractorName As String

        Public Property ContractorIDCodeTypeID As String

        Public Property ContractorIDCode As String

        Public Property ContractorAddress_Street As String

        Public Property ContractorAddress_City As String

        Public Property ContractorAddress_State As String
        Public Property ContractorAddress_Country As String

        Public Property ContractorAddress_ZipCode As String

        Public Property PointOfContactName As String

        Public Property PointOfContactTitle As String

        Public Property PointOfContactTelephone As String

        Public Property PointOfContactEmail As String

        Public Property ContractName As String

        Public Property ContractNumber As String

        Public Property ContractType As String

        Public Property ContractTaskOrEffortName As String

        Public Property ProgramName As String

        Public Property ProgramPhase As String

        Public Property EVMSAccepted As Boolean

        Public Property EVMSAcceptanceDate As String

        Public Sub New()
            ErrorList = New List(Of IpmdarError)()
        End Sub

        Public Sub Gather(settings As IpmdarSettings)
            SecurityMarking = settings.SecurityMarking
            DistributionStatement = settings.DistributionStatement
            ' An unparsable end date becomes Nothing rather than stopping the gather.
            ReportingPeriodEndDate = FormatDate(settings.ReportingEndDate)
            ContractorName = settings.ContractorName
            ' The contractor ID pair is copied only when the type is set and isn't the literal
            ' "None". Otherwise both keep their previous values, which are Nothing on a fresh
            ' instance.
            If settings.ContractorIdType <> "None" And Not String.IsNullOrEmpty(settings.ContractorIdType) Then
                ContractorIDCodeTypeID = settings.ContractorIdType
                ContractorIDCode = settings.ContractorIdCode
            End If
            ContractorAddress_Street = settings.ContractorStreet
            ContractorAddress_City = settings.ContractorCity
            ContractorAddress_State = settings.ContractorState
            ContractorAddress_Country = settings.ContractorCountry
            ContractorAddress_ZipCode = settings.ContractorZip
            PointOfContactName = settings.PocName
            PointOfContactTitle = settings.PocTitle
            PointOfContactTelephone = settings.PocPhone
            PointOfContactEmail = settings.PocEmail
            ContractName = settings.ContractName
            ContractNumber = settings.ContractNumber
            ContractType = settings.ContractType
            ContractTaskOrEffortName = settings.TaskEffortName
            ProgramName = settings.ProgramName
            ProgramPhase = settings.ProgramPhase
            EVMSAccepted = settings.EvmsAccepted
            ' The acceptance date is filled only when EVMS is accepted; otherwise it keeps its
            ' previous value.
            If settings.EvmsAccepted Then EVMSAcceptanceDate = FormatDate(settings.EvmsDate)
            ' Cleanup runs last. ContractorIDCodeTypeID and ContractorIDCode contain ID in their
            ' names, so they also lose any character outside printable ASCII.
            TrimAllProperties(Me)
        End Sub

        ''' <summary>
        ''' Returns the list itself, not a copy, so items a caller adds are seen by every other
        ''' holder of the list.
        ''' </summary>
        Public Function GetErrorList() As List(Of IpmdarError)
            Return ErrorList
        End Function
    End Class
End Namespace
