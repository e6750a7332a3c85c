' Shared helpers for a Microsoft Project add-in: normalising project names and file names, reading
' and writing custom document properties, applying filters, building spreadsheet column letters
' and walking the task outline tree. Some routines reach the host through
' AddinModule.CurrentInstance.HostApplication and its ActiveProject, while others work only on the
' Application or Task passed in. Apart from the public UpdatePage field, no state is kept between
' calls. SafeFilter and OLD_GetSummaryDetailTasks tag exceptions in Exception.Data with a
' procedure name before rethrowing them. The property routines show a message box instead when no
' project is active. CustomFieldInfo turns a column header into a task field name and field
' constant.
Imports System.Text.RegularExpressions

Namespace MVVM.Model

    Friend Module Common

        Public Const LEGACY_REGISTRY As String = "SharedFlds_BRIDEVIKUtils"
        Public Const REGISTRY_PROFILE As String = "BRIDEVIK Utilities User Settings"
        ''' <summary>
        ''' Pipe-separated list of allowed codes, kept as one string so callers can split or search
        ''' it.
        ''' </summary>
        Public Const ALLOWED_EVTs As String = "PP|0/100|10/90|25/75|40/60|50/50|60/40|75/25|90/10|PC|LOE|MW|BE|AE|MWPC"
        Public UpdatePage As String

        ''' <summary>
        ''' Reduces a project name, path or web address to a bare base name. For a web address, a
        ''' last path segment of "Plan%20A.mpp" is unescaped and stripped to "Plan A". A local path
        ''' with an extension loses both its folders and its extension. Anything else, including an
        ''' empty string, is returned unchanged.
        ''' </summary>
        Public Function GetSafeProjectBaseName(ByVal nameOrUrl As String) As String
            If IsHttpUrl(nameOrUrl) Then
                Dim projectUri As New Uri(nameOrUrl)
                Return System.IO.Path.GetFileNameWithoutExtension(Uri.UnescapeDataString(projectUri.Segments(projectUri.Segments.Length - 1)))
            End If

            If System.IO.Path.HasExtension(nameOrUrl) Then
                Return System.IO.Path.GetFileNameWithoutExtension(nameOrUrl)
            End If

            Return nameOrUrl
        End Function

        ''' <summary>
        ''' Null, blank, relative or non-http(s) values all give False, so GetSafeProjectBaseName
        ''' only parses a Uri when the scheme is http or https.
        ''' </summary>
        Public Function IsHttpUrl(ByVal value As String) As Boolean
            If String.IsNullOrWhiteSpace(value) Then Return False

            Dim parsedUri As Uri = Nothing
            If Uri.TryCreate(value, UriKind.Absolute, parsedUri) Then
                Return parsedUri.Scheme = Uri.UriSchemeHttp OrElse parsedUri.Scheme = Uri.UriSchemeHttps
            End If

            Return False
        End Function

        ''' <summary>
        ''' Returns True only when SelectRow raises an exception, for example while a cell is being
        ''' edited. Note that a successful call also moves the selection to row 0 as a side effect.
        ''' </summary>
        Public Function InEditMode(ByVal ProjectApp As Microsoft.Office.Interop.MSProject.Application) As Boolean
            Try
                ProjectApp.SelectRow(0)
                Return False
            Catch ex As Exception
                Return True
            End Try
        End Function

        Public Function SplitCamelCase(input As String) As String
            ' Splits only a lowercase letter followed by an uppercase one, so "BRIDEVIK" stays
            ' as it is.
            Return Regex.Replace(input, "([a-z])([A-Z])", "$1 $2")
        End Function

        ''' <summary>
        ''' Writes the value to an existing custom property, or creates the property when it does
        ''' not yet exist.
        ''' </summary>
        Public Sub SetCustomDocumentProperty(ByVal strPropertyName As String,
                                             ByVal varValue As Object,
                                             ByVal docType As Microsoft.Office.Core.MsoDocProperties
                                             )
            Dim project As Microsoft.Office.Interop.MSProject.Project = Nothing

            Try
                ' With no active project, project is Nothing and the next line raises
                ' NullReferenceException, which is reported to the user.
                project = AddinModule.CurrentInstance.HostApplication.ActiveProject

                project.CustomDocumentProperties(strPropertyName).Value = varValue

            Catch ex As NullReferenceException
                MessageBox.Show("Cannot set custom document property because there is no active project. Please contact OBTEREL for assistance.",
                                 "BRIDEVIK Utilities",
                                 MessageBoxButtons.OK,
                                 MessageBoxIcon.Error
                                 )
            Catch exP As ArgumentException
                ' Indexing a name that is not in CustomDocumentProperties raises
                ' ArgumentException, so this branch creates the property with the given type and
                ' value. LinkToContent is False, so the value is stored directly.
                project.CustomDocumentProperties.Add(Name:=strPropertyName,
                                                     LinkToContent:=False,
                                                     Type:=docType,
                                                     Value:=varValue
                                                     )
            Finally
                project = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Scans the custom properties linearly and returns the value of the first one whose name
        ''' matches exactly. It returns "" when no property matches or when no project is active.
        ''' </summary>
        Public Function GetCustomDocumentProperty(ByVal propName As String) As Object
            Dim project As Microsoft.Office.Interop.MSProject.Project = Nothing

            Try
                project = AddinModule.CurrentInstance.HostApplication.ActiveProject

                GetCustomDocumentProperty = "" ' default value

                For Each localProperty As Microsoft.Office.Core.DocumentProperty In project.CustomDocumentProperties
                    If localProperty.Name = propName Then
                        GetCustomDocumentProperty = localProperty.Value
                        Exit For
                    End If
                Next localProperty

            Catch ex As NullReferenceException
                MessageBox.Show("Cannot get custom document property because there is no active project. Please contact OBTEREL for assistance.",
                                 "BRIDEVIK Utilities",
                                 MessageBoxButtons.OK,
                                 MessageBoxIcon.Error
                                 )
                GetCustomDocumentProperty = ""
            Finally
                project = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Applies a named filter, falling back to "All Tasks" when the name is empty or omitted.
        ''' </summary>
        Public Sub SafeFilter(Optional ByVal sFilterName As String = "All Tasks")
            Dim ProjectApp As Microsoft.Office.Interop.MSProject.Application

            ProjectApp = AddinModule.CurrentInstance.HostApplication

            Try
                If sFilterName = "" Then sFilterName = "All Tasks"

                ' This forces the window to the Gantt if the filter type
                ' is being changed from table. This prevents the error with the
                ' Tracking Table and the Improvement Table
                If ProjectApp.ActiveWindow.TopPane.View.Screen = Microsoft.Office.Interop.MSProject.PjViewScreen.pjTaskSheet Or _
                   ProjectApp.ActiveWindow.TopPane.View.Screen = Microsoft.Office.Interop.MSProject.PjViewScreen.pjGantt Then
                    ' Activates the current window with its top pane active before the filter is
                    ' applied. SelectRow(0) then moves the selection to row 0.
                    ProjectApp.WindowActivate(, , True)

                    ProjectApp.SelectRow(0)
                End If

                ProjectApp.FilterApply(sFilterName)

            Catch ex As Exception
                ' Records the procedure name and Err.Erl in the exception before rethrowing it, so
                ' an outer handler can report where it failed.
                ex.Data.Add("Procedure", "SafeFilter")
                ex.Data.Add("ERL", Err.Erl.ToString)
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Converts a 1-based column number to spreadsheet letters in bijective base 26. For 28:
        ''' (27 Mod 26) = 1 gives "B" and the number becomes 27 \ 26 = 1, then (0 Mod 26) = 0 gives
        ''' "A", so the result is "AB". Zero or negative input returns an empty string.
        ''' </summary>
        Public Function ColumnLetter(columnIndex As Integer) As String
            Dim columnName As String = String.Empty

            While columnIndex > 0
                Dim modulo As Integer = (columnIndex - 1) Mod 26
                columnName = Chr(Asc("A"c) + modulo) & columnName
                columnIndex = (columnIndex - 1) \ 26
            End While

            Return columnName
        End Function

        Public Function SplitPascalCase(ByVal input As String, Optional ByVal delim As Char = " "c)
            ' Also splits after digits and before the last capital of an acronym. For example,
            ' "QuasaVia" gives "Quasa Via" and "Task2Name" gives "Task2 Name".
            Dim regExp As String = "(?<=[a-z0-9])(?=[A-Z])|(?<=[A-Z0-9])(?=[A-Z][a-z])"
            ' The Char delim is widened to a string for the replacement, and each zero-width match
            ' inserts one delimiter.
            Return Text.RegularExpressions.Regex.Replace(input, regExp, delim)
        End Function

        Public ReadOnly Property AppDataBasePath As String
            Get
                ' Per-user local application data folder with two fixed subfolders appended. The
                ' path is not created here.
                Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "OBTEREL Tools", "BRIDEVIK Utilities")
            End Get
        End Property

        ''' <summary>
        ''' Returns the custom field's name wrapped as " (Name)", with a leading space so it can be
        ''' appended to a field label. A field named Cost Code gives " (Cost Code)". It returns ""
        ''' when the name is Nothing or the lookup throws.
        ''' </summary>
        Public Function GetFieldDisplayText(ByVal objProject As Microsoft.Office.Interop.MSProject.Application, ByVal lFieldID As Long) As String

            Dim strCustomFieldName As String = ""

            Try
                Dim fieldName As String = objProject.CustomFieldGetName(CType(lFieldID, Microsoft.Office.Interop.MSProject.PjCustomField))
                If fieldName IsNot Nothing Then strCustomFieldName = " (" + fieldName + ")"
            Catch ex As Exception
                strCustomFieldName = ""
            End Try

            Return strCustomFieldName
        End Function

        ''' <summary>
        ''' Returns the path unchanged if no such file exists. Otherwise it tries "name (1).ext",
        ''' "name (2).ext" and so on in the same folder until a free name is found. For example,
        ''' existing "report.xlsx" and "report (1).xlsx" give "report (2).xlsx".
        ''' </summary>
        Public Function EnsureUniqueFilename(ByVal fullFileName As String)
            If System.IO.File.Exists(fullFileName) Then
                Dim fileDetails As System.IO.FileInfo = New System.IO.FileInfo(fullFileName)
                Dim folderPath As String = fileDetails.DirectoryName
                Dim extension As String = fileDetails.Extension
                ' For example, "report.xlsx" gives "report" and "report.xlsx.xlsx" gives "report.xlsx".
                Dim nameNoExt As String = System.IO.Path.GetFileNameWithoutExtension(fileDetails.Name)
                Dim CopyName As String = fullFileName

                Dim CopyCount As Integer = 1
                Do While IO.File.Exists(CopyName)
                    ' The candidate is rebuilt from the base name each pass, so the counters never
                    ' stack up as "(1) (2)".
                    CopyName = System.IO.Path.Combine(folderPath, nameNoExt)
                    CopyName = String.Format("{0} ({1}){2}", CopyName, CopyCount.ToString, extension)
                    CopyCount += 1
                Loop

                Return CopyName
            Else
                Return fullFileName
            End If
        End Function

        ''' <summary>
        ''' Returns True when either path call throws, for example on Nothing or on invalid
        ''' characters, and False otherwise.
        ''' </summary>
        Public Function IsInvalidFullFileName(ByVal sFullFileName As String) As Boolean
            ' If GetFullPath succeeds but GetFileName fails, this is probably a 
            ' fragment / partial path and should be treated as invalid.
            Try
                System.IO.Path.GetFullPath(sFullFileName)
            Catch ex As Exception
                Return True
            End Try

            Try
                System.IO.Path.GetFileName(sFullFileName)
            Catch ex As Exception
                Return True
            End Try

            Return False

        End Function

        ''' <summary>
        ''' Walks up the outline from taskStart and collects ancestors by the value of the given
        ''' field. Each pass tests the parent of pt, and the loop stops once pt itself has UniqueID
        ''' 0. A top-level task therefore still tests its parent, the project summary task, which
        ''' can be added to the list.
        ''' </summary>
        Public Function SearchTaskParentsForVal(ByRef taskStart As Microsoft.Office.Interop.MSProject.Task, _
                                                ByVal searchValue As String, _
                                                ByVal searchFieldID As Long) As List(Of Microsoft.Office.Interop.MSProject.Task)

            Dim pt As Microsoft.Office.Interop.MSProject.Task
            Dim flags As New List(Of Microsoft.Office.Interop.MSProject.Task)

            If taskStart Is Nothing Then Return flags

            pt = taskStart ' parent task
            Do While pt.UniqueID <> 0 ' a UniqueID of 0 is the project summary task
                Dim strVal As String = pt.OutlineParent.GetField(searchFieldID)
                Select Case searchValue
                    ' An empty search value collects ancestors whose field is empty, and "*"
                    ' collects ancestors with any value.
                    Case Nothing, String.Empty
                        If String.IsNullOrEmpty(strVal) Then flags.Add(pt.OutlineParent)
                    Case "*"
                        If Not String.IsNullOrEmpty(strVal) Then flags.Add(pt.OutlineParent)
                    Case Else
                        ' Any other search value collects ancestors whose field text differs from
                        ' it under String.Compare, which is case-sensitive and culture-aware.
                        If String.Compare(searchValue, strVal) <> 0 Then flags.Add(pt.OutlineParent)
                End Select
                pt = pt.OutlineParent
            Loop

            Return flags
        End Function

        ''' <summary>
        ''' Collects the tasks that follow the summary task by ID for as long as their outline
        ''' number contains the summary's number plus a dot. With summary "2" and following rows
        ''' "2.1", "2.1.3" and "3", the first two are returned. It returns Nothing when the summary
        ''' is the last row or the next row is not under it.
        ''' </summary>
        Public Function OLD_GetSummaryDetailTasks(ByVal oSummaryTask As Microsoft.Office.Interop.MSProject.Task) As List(Of Microsoft.Office.Interop.MSProject.Task)
            ' Purpose:    This function returns a collection containing all the tasks below (a lower level than) a given input row.

            Dim vParent As Object
            Dim oTask As Microsoft.Office.Interop.MSProject.Task
            Dim lThisTask As Long
            Dim sSummaryTaskOutlineNumber As String
            Dim sThisTaskOutlineNumber As String
            Dim col As New List(Of Microsoft.Office.Interop.MSProject.Task)


            Try

                ' Parent is held late-bound as Object, so the Tasks calls below are resolved at
                ' run time.
                vParent = oSummaryTask.Parent

                lThisTask = oSummaryTask.ID + 1  ' start with the task below the summary task

                sSummaryTaskOutlineNumber = oSummaryTask.OutlineNumber & "."
                sThisTaskOutlineNumber = sSummaryTaskOutlineNumber

                If lThisTask > vParent.Tasks.Count Then
                    ' if this row is the last row in the project then the selected row ain't no summary task
                    OLD_GetSummaryDetailTasks = Nothing
                    Exit Function
                ElseIf Not vParent.tasks(lThisTask) Is Nothing Then
                    ' if the next row does not have a valid outline number then the selected row ain't no summary task
                    sThisTaskOutlineNumber = vParent.Tasks(lThisTask).OutlineNumber

                    If InStr(sThisTaskOutlineNumber, sSummaryTaskOutlineNumber) = 0 Then
                        OLD_GetSummaryDetailTasks = Nothing
                        Exit Function
                    End If
                End If

                '  create the collection of tasks belonging to this Summary task
                Do
                    ' Tasks(i) can be Nothing for a blank row. Such a row is skipped, and it keeps
                    ' the previous outline number, so it does not end the loop.
                    oTask = vParent.Tasks(lThisTask)

                    If Not oTask Is Nothing Then
                        col.Add(oTask)
                    End If

                    lThisTask = lThisTask + 1

                    If lThisTask <= vParent.Tasks.Count Then

                        If Not vParent.tasks(lThisTask) Is Nothing Then
                            sThisTaskOutlineNumber = vParent.Tasks(lThisTask).OutlineNumber
                        End If
                    End If

                Loop While (lThisTask <= vParent.Tasks.Count) And (InStr(sThisTaskOutlineNumber, sSummaryTaskOutlineNumber) > 0)

                OLD_GetSummaryDetailTasks = col

                Exit Function
            Catch exP As Exception
                ' Tags the exception only if an inner procedure has not already done so.
                If Not exP.Data.Contains("Procedure") Then
                    exP.Data.Add("Procedure", "GetSummaryDetailTasks")
                    exP.Data.Add("ERL", Err.Erl.ToString)
                End If
                Throw exP
            End Try
        End Function

        ''' <summary>
        ''' Expands every ancestor needed to make findTask visible, working from the top-level
        ''' ancestor down. The task's own subtasks are not expanded unless it is top-level.
        ''' </summary>
        Public Sub ExpandToTask(ByVal findTask As Microsoft.Office.Interop.MSProject.Task)
            Try
                If findTask Is Nothing Then Exit Sub
                ' For a top-level task (its parent is the project summary task), its own
                ' subtasks are shown and nothing above it can hide it.
                If findTask.OutlineParent Is Nothing OrElse findTask.OutlineParent.UniqueID = 0 Then
                    findTask.OutlineShowSubTasks()
                    Exit Sub
                End If

                Dim parentTasks As New List(Of Microsoft.Office.Interop.MSProject.Task)

                Dim evalTask = findTask.OutlineParent
                ' Acts as a one-time check: when the parent is top-level, only that parent needs
                ' expanding.
                Do While evalTask.OutlineParent.UniqueID = 0
                    evalTask.OutlineShowSubTasks()
                    Exit Sub
                Loop

                ' Collects ancestors from the nearest one upward, then the top-level one, which is
                ' expanded itself.
                Do While evalTask.OutlineParent.UniqueID > 0
                    parentTasks.Add(evalTask)
                    evalTask = evalTask.OutlineParent
                Loop
                parentTasks.Add(evalTask)
                evalTask.OutlineShowSubTasks()

                Dim targetParentLocation = findTask.OutlineNumber
                For Each parentTask In parentTasks
                    For Each child As Microsoft.Office.Interop.MSProject.Task In parentTask.OutlineChildren
                        If targetParentLocation.IndexOf(child.OutlineNumber & ".") >= 0 Then
                            child.OutlineShowSubTasks()
                        End If
                    Next
                Next

            Catch ex As Exception
                Throw ex
            End Try
        End Sub

    End Module

    ''' <summary>
    ''' Describes a column header as a task field. The header text is always kept, and the name and
    ''' constant are resolved only for headers outside the placeholder list.
    ''' </summary>
    Public Class CustomFieldInfo
        Private Shared ReadOnly Property NullOrNAValues() As List(Of String)
            Get
                ' Builds a new list on each access, so callers cannot change the shared
                ' placeholder set.
                Return New List(Of String)({"Field1", "Field2", "Field3", "Field4", "Field5"})
            End Get
        End Property

        Public Shared ReadOnly Property IsNullOrNAValue(headerText As String) As Boolean
            Get
                Return NullOrNAValues.Contains(headerText)
            End Get
        End Property
        Public Sub New(headerText As String, objProject As Microsoft.Office.Interop.MSProject.Application)
            Me.HeaderText = headerText
            If Not NullOrNAValues.Contains(headerText) Then
                ' Takes the first space-separated word as the field name, so "Text1 (Owner)" gives
                ' "Text1".
                Me.FieldName = Split(headerText, " ")(0)
                ' Resolved as a task field. For placeholder headers FieldID stays 0 and FieldName
                ' stays Nothing.
                Me.FieldID = objProject.FieldNameToFieldConstant(FieldName, Microsoft.Office.Interop.MSProject.PjFieldType.pjTask)
            End If
        End Sub
        Public Property HeaderText As String
        Public Property FieldID As Long
        Public Property FieldName As String
    End Class

End Namespace
