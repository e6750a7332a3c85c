' Sits between the home view and the export model. It creates one IpmdarModel for its lifetime and
' forwards export, settings and error requests to it. The view passed to the constructor becomes
' the owner of the error dialog. ValidationErrors exposes the model's master error list directly,
' not a copy.
Imports QuasaVia.MVVM.Model
Imports QuasaVia.MVVM.View
Imports Microsoft.Office

Namespace MVVM.Model
    Public Class IpmdarHomeModel
        Inherits Core.ObservableObject

        Private _viewWindow As IpmdarHomeView
        Private _ipmdarModel As IpmdarModel

        Public Sub New(viewWindow As IpmdarHomeView)
            _ipmdarModel = New IpmdarModel()
            _viewWindow = viewWindow
        End Sub

        Public Sub ShowErrors()
            ' A dialog opens only when the master list exists and is non-empty; otherwise nothing
            ' is shown.
            If _ipmdarModel.MasterErrorList IsNot Nothing AndAlso _ipmdarModel.MasterErrorList.Count <> 0 Then
                'Using New Sub Window for Errors
                Dim errView As New ErrorView(_ipmdarModel.MasterErrorList) With {.Owner = _viewWindow}
                errView.ShowDialog()
            End If
        End Sub

        Public Function PerformExport(settings As IpmdarSettings, reportingEndDate As Date, showDurationInDays As Boolean, useCustomExportLocation As Boolean, Optional customPath As String = "", Optional skipReportDateWarning As Boolean = False) As String
            Return _ipmdarModel.ExportAll(settings, reportingEndDate, showDurationInDays, useCustomExportLocation, customPath, skipReportDateWarning)
        End Function

        Public ReadOnly Property ValidationErrors As List(Of IpmdarError)
            Get
                Return _ipmdarModel.MasterErrorList
            End Get
        End Property

        Public Function LoadSettings(profileName As String) As IpmdarSettings
            Dim settings As New IpmdarSettings(profileName)

            Try
                ' Any failure while reading settings from the schedule is caught and replaced by
                ' default values, so callers always receive a settings object.
                settings.LoadSettingsFromSchedule(AddinModule.CurrentInstance.HostApplication)

            Catch ex As Exception
                settings.InitializeDefaultValues()
            End Try

            Return (settings)
        End Function

        Public Sub SaveSettings(settings As IpmdarSettings)
            Try
                ' Any failure from saving is thrown on to the caller.
                settings.SaveSettingsToSchedule()
            Catch ex As Exception
                Throw ex
            End Try
        End Sub
    End Class
End Namespace
