' Collects Project task fields into lists keyed by name patterns. The caller builds the
' pattern-to-list map and passes it in with the application. GetDisplayNames then fills and sorts
' those lists in place.
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Interop

Namespace Core
Public Class ProjFieldDataList

    Private _PatternsAndStorage As Dictionary(Of Regex, List(Of ProjFieldData))

    Private _projectApp As MSProject.Application

    Public Sub GetDisplayNames()
        Dim searchString As String = "pjTask"

        Dim fieldCollection As Array = System.Enum.GetValues(GetType(MSProject.PjField))
        Dim names() As String = [Enum].GetNames(GetType(MSProject.PjField))

        ' GetValues and GetNames both order by underlying value, so index i refers to the same
        ' field in both arrays.
        For i As Integer = LBound(fieldCollection) To UBound(fieldCollection)

            If names(i).Substring(0, searchString.Length) = searchString Then
                Dim fieldName = names(i)
                Dim fieldID = CLng(fieldCollection(i))

                Dim shortFieldName As String = fieldName.Substring(searchString.Length, fieldName.Length - searchString.Length)

                ' Each pattern that matches the full enum name gets its own ProjFieldData, so one
                ' field can land in several lists. The display name appends the text that Common
                ' returns for that field ID.
                For Each keyValuePair In PatternsAndStorage
                    If keyValuePair.Key.Match(fieldName).Success Then
                        shortFieldName = CStr(MVVM.Model.Common.SplitPascalCase(shortFieldName, " "c))
                        Dim fieldData As New ProjFieldData(fieldID, shortFieldName, shortFieldName + MVVM.Model.Common.GetFieldDisplayText(Me._projectApp, fieldID))
                        keyValuePair.Value.Add(fieldData)
                    End If
                Next

            End If
        Next

        ' Distinct sorts each list once even when several patterns share one list instance; the
        ' ordering uses SortID from ProjFieldData.SortMap.
        For Each Item In PatternsAndStorage.Values.Distinct
            Item.Sort(Function(t1, t2) t1.SortID.CompareTo(t2.SortID))
        Next
    End Sub
    Public Property PatternsAndStorage() As Dictionary(Of Regex, List(Of ProjFieldData))
        Get
            Return _PatternsAndStorage
        End Get
        Set(ByVal value As Dictionary(Of Regex, List(Of ProjFieldData)))
            _PatternsAndStorage = value
        End Set
    End Property

    Public Sub New(projectApp As MSProject.Application, patternsAndStorage As Dictionary(Of Regex, List(Of ProjFieldData)))
        ' If either argument is Nothing, neither one is stored.
        If projectApp IsNot Nothing AndAlso patternsAndStorage IsNot Nothing Then
            Try
                _projectApp = projectApp
                Me.PatternsAndStorage = patternsAndStorage
            Catch err As InvalidCastException
                Throw err
            End Try

        End If
    End Sub

End Class
End Namespace
