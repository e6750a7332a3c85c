' Keeps the user's mapping of schedule roles to Microsoft Project task field constants, stored as
' custom document properties of the active project. Construction reads the mapping from the
' project; if only the legacy profile property exists, the old registry profile is converted,
' written back under the new property names, then read like any other. Stored property names are
' derived by reflection from this class's public properties, so renaming a property changes the
' document property it maps to. WriteToSchedule persists every value and IsValid checks the IDs
' against Project before they are used.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.MSProject
Imports QuasaVia.MVVM.Model.Common

Public Class SettingsProfile
    ''' <summary>
    ''' Document property whose value names a legacy registry profile; its presence without any
    ''' new-style property triggers conversion.
    ''' </summary>
    Public Const LEGACY_PROFILE_PROPERTY As String = "BRIDEVIK_Profile"
    Public Const LEGACY_REGISTRY_DIR As String = "SharedFlds_BRIDEVIKUtils"
    Public Const PROPERTY_PREFIX As String = "IPMU-"
    Property EVTFieldID As Long
    Property WpFieldID As Long
    Property MlsIdFieldID As Long
    Property MlsWeightFieldID As Long
    Property BaseWbsFieldID As Long
    Property ExemptionsFieldID As Long
    Property CamPcFieldID As Long
    Property CostContractFieldID As Long
    Property BcrNumberFieldID As Long
    Property CaFieldID As Long
    Property MajorEventFieldID As Long
    Property RiskIdFieldID As Long
    Property UseCustomLocations As Boolean

    Public Sub New()
        ReadFromSchedule()
    End Sub

    Sub ReadFromSchedule()
        Dim proj As Microsoft.Office.Interop.MSProject.Project = AddinModule.CurrentInstance.HostApplication.ActiveProject
        ' With no open project every ID stays 0, which IsValid rejects.
        If (proj Is Nothing) Then Return

        Dim docProperties As DocumentProperties = proj.CustomDocumentProperties
        Dim tp As Type = Me.GetType()
        Dim properties As Reflection.PropertyInfo() = tp.GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)

        Dim hasOldProfile As Boolean = False
        Dim hasNewProfile As Boolean = False

        For Each prp As DocumentProperty In docProperties
            If prp.Name = LEGACY_PROFILE_PROPERTY Then hasOldProfile = True
            ' Properties starting IPMU-IS share the prefix but do not count as a saved profile
            ' here.
            If prp.Name.StartsWith(PROPERTY_PREFIX) AndAlso Not prp.Name.StartsWith("IPMU-IS") Then hasNewProfile = True
        Next
        ' Conversion runs before the read loop so that the values it writes are picked up below.
        If hasOldProfile AndAlso Not hasNewProfile Then
            ConvertOldProfile(docProperties(LEGACY_PROFILE_PROPERTY).Value)
        End If

        For Each PropertyInfo As Reflection.PropertyInfo In properties

            ' E.g. MlsWeightFieldID maps to IPMU-MlsWeight, while UseCustomLocations keeps its
            ' full name.
            Dim FieldName As String = PROPERTY_PREFIX + PropertyInfo.Name.Replace("FieldID", "")

            ' A missing property or an unconvertible value is ignored, leaving the property at its
            ' current value.
            Try
                Dim DocProperty As Object = docProperties(FieldName).Value
                If DocProperty IsNot Nothing Then
                    If PropertyInfo.Name = "UseCustomLocations" Then
                        PropertyInfo.SetValue(Me, CType(DocProperty, Boolean))
                    Else
                        PropertyInfo.SetValue(Me, CType(DocProperty, Long))
                    End If

                End If
            Catch ex As Exception
                'do nothing
            End Try
        Next

    End Sub

    Sub WriteToSchedule()
        Dim tp As Type = Me.GetType()
        Dim properties As Reflection.PropertyInfo() = tp.GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)

        For Each PropertyInfo As Reflection.PropertyInfo In properties

            Dim FieldName As String = PROPERTY_PREFIX + PropertyInfo.Name.Replace("FieldID", "")
            Dim FieldValue As Object = PropertyInfo.GetValue(Me)

            Try
                ' Every value, Boolean included, is stored as a string property; ReadFromSchedule
                ' converts it back with CType.
                SetCustomDocumentProperty(FieldName, FieldValue, MsoDocProperties.msoPropertyTypeString)
            Catch ex As Exception
                Throw ex

            End Try
        Next
    End Sub

    Sub ConvertOldProfile(profileName As String)
        Dim regValue As String
        Dim FieldName As String
        Dim FieldConstant As String

        Dim myApp As MSProject.Application = AddinModule.CurrentInstance.HostApplication

        ' Registry keys of the legacy profile; the index of each key selects the target property
        ' in the Select Case below.
        Dim regVals As String() = {"cbBaseWBS", "cbCA", "cbCAMPC", "cbChangeCtrl", "cbCONTGRPING", "cbEVT", "cbExemptions",
            "cbMileID", "cbMileWgt", "cbMjrEvents", "cbRiskID", "cbTag", "cbWorkPackage"}

        For i As Integer = 0 To regVals.GetUpperBound(0)

            ' A missing key reads as an empty string.
            regValue = GetSetting(LEGACY_REGISTRY_DIR, profileName, regVals(i), "")
            ' Values are a field name, optionally followed by " (" and a label, so "Text5
            ' (Milestone ID)" yields "Text5"; "Not Applicable" marks the role as undefined.
            If regValue.Contains("Not Applicable") Then
                FieldName = "NA"
            ElseIf regValue.Contains(" (") Then
                FieldName = regValue.Substring(0, regValue.IndexOf(" ("))
            Else
                FieldName = regValue
            End If

            If FieldName <> "NA" Then
                Try
                    ' A name Project does not accept as a task field skips this key, so the
                    ' property keeps its prior value.
                    FieldConstant = myApp.FieldNameToFieldConstant(FieldName, PjFieldType.pjTask)
                Catch ex As Exception
                    Continue For
                End Try
            Else
                ' -1 is the undefined marker that IsValid allows for the Risk, BaseWbs and
                ' CostContract IDs only.
                FieldConstant = "-1"
            End If

            Select Case i
                Case 0 : BaseWbsFieldID = FieldConstant
                Case 1 : CaFieldID = FieldConstant
                Case 2 : CamPcFieldID = FieldConstant
                Case 3 : BcrNumberFieldID = FieldConstant
                Case 4 : CostContractFieldID = FieldConstant
                Case 5 : EVTFieldID = FieldConstant
                Case 6 : ExemptionsFieldID = FieldConstant
                Case 7 : MlsIdFieldID = FieldConstant
                Case 8 : MlsWeightFieldID = FieldConstant
                Case 9 : MajorEventFieldID = FieldConstant
                Case 10 : RiskIdFieldID = FieldConstant
                Case 12 : WpFieldID = FieldConstant
                ' Index 11 (cbTag) has no matching property and is skipped.
                Case Else : Continue For
            End Select
        Next

        regValue = GetSetting(LEGACY_REGISTRY_DIR, profileName, "chkExportCustomLoc", "")
        If Not String.IsNullOrEmpty(regValue) Then
            ' CBool accepts text such as "True" or "False"; an absent key means False.
            UseCustomLocations = CBool(regValue)
        Else
            UseCustomLocations = False
        End If

        ' Saving under the new prefix means the next read finds a new profile and skips
        ' conversion.
        WriteToSchedule()

    End Sub

    ''' <summary>
    ''' Every *FieldID must be nonzero; -1 (undefined) is accepted only for the Risk, BaseWbs and
    ''' CostContract IDs, and every other value must be a constant Project accepts.
    ''' </summary>
    Function IsValid() As Boolean

        Dim tp As Type = Me.GetType()

        Dim properties As Reflection.PropertyInfo() = tp.GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
        Dim result As Boolean = True

        Dim ProjApp As Application = AddinModule.CurrentInstance.HostApplication

        For Each PropertyInfo As Reflection.PropertyInfo In properties

            ' Only the *FieldID properties are checked; UseCustomLocations is not.
            If PropertyInfo.Name.EndsWith("FieldID") Then

                Dim FieldID As Long = PropertyInfo.GetValue(Me)
                If Not Long.TryParse(PropertyInfo.GetValue(Me), FieldID) Then 'NOTE1: Value will be set to zero upon failed parsing!
                    result = False
                    Return result
                End If                   'so we need the form to provide an integer or nothing
                If FieldID = 0 Then      'or "-1" to specify that the user intended for the value
                    result = False       'to remain undefined.
                    Return result
                End If
                ' Names are matched case-insensitively by substring, so RiskIdFieldID,
                ' BaseWbsFieldID and CostContractFieldID may be -1, while EVTFieldID = -1 makes
                ' the profile invalid.
                If FieldID < 0 Then
                    If PropertyInfo.Name.ToLower.Contains("risk") OrElse PropertyInfo.Name.ToLower.Contains("base") OrElse
                       PropertyInfo.Name.ToLower.Contains("costcontract") Then 'fields that MAY be undefined
                        Continue For 'an undefined field has no Project constant to check
                    Else
                        result = False
                        Return result
                    End If
                End If
                Try
                    ProjApp.FieldConstantToFieldName(FieldID)
                    'project will kick error if not valid field constant
                Catch ex As Exception
                    result = False
                    Return result
                End Try
            End If

        Next

        ' Reached only when every field ID passed; any failure has already returned False.
        Return result
    End Function

End Class
