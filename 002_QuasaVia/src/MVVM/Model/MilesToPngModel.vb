Imports System.IO
Imports Microsoft.Win32
Imports QuasaVia.Core
Imports QuasaVia.MVVM.View
Imports QuasaVia.MVVM.ViewModel

Namespace MVVM.Model
    ''' <summary>
    ''' Represents the Model of the MVVM pattern, pulling/setting data as
    ''' needed to both create the view model and the view.
    ''' </summary>
    Public Class MilesToPngModel

        Private Const TITLE As String = "Export Milestones Professional Files as PNG"
        ''' <summary>
        ''' Search pattern for the file scan. It matches any extension beginning with ".ml".
        ''' </summary>
        Private Const MLKEY As String = "*.ml*"
        Private Const IMAGE_SCALE_FACTOR As Double = 3.5


#Region "Properties"
        ''' <summary>
        ''' Viewmodel created by this model
        ''' </summary>
        Public Property ViewModel() As MilesToPngViewModel

        ''' <summary>
        ''' View controlled by this model
        ''' </summary>
        Public Property ViewWindow() As MilesToPngView
#End Region

#Region "Constructor"
        ''' <summary>
        ''' Creates a new model for the given viewmodel
        ''' </summary>
        Public Sub New(viewModel As MilesToPngViewModel)
            Me.ViewModel = viewModel
        End Sub
#End Region

#Region "Functions"
        ''' <summary>
        ''' Returns the save directory according to the registry
        ''' </summary>
        Public Function GetCriticalPathSaveLocation() As String
            Try
                'Get active profile
                Dim ProfileName As String = ""
                Dim Version As String = ""
                ' Product keys are tried in a fixed order and the first one that exists wins; the
                ' older keys are read only when the newer ones are absent.
                Dim RK As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\OPDEC\CriticalPath\Options", False)
                If RK Is Nothing Then
                    RK = My.Computer.Registry.CurrentUser.OpenSubKey("Software\OPDEC\CriticalPath2013\Options", False)
                    If RK Is Nothing Then
                        RK = My.Computer.Registry.CurrentUser.OpenSubKey("Software\OPDEC\CriticalPath2011\Options", False)
                        If RK Is Nothing Then
                            'Unable to determine which product is installed. 
                        Else
                            Version = "CriticalPath2011"
                            ' If DefaultProfile is missing, this is Nothing, and the profile
                            ' lookup below is skipped, giving "".
                            ProfileName = RK.GetValue("DefaultProfile")
                            RK.Close()
                            RK = Nothing
                        End If
                    Else
                        Version = "CriticalPath2013"
                        ProfileName = RK.GetValue("DefaultProfile")
                        RK.Close()
                    End If
                Else
                    Version = "CriticalPath"
                    ProfileName = RK.GetValue("DefaultProfile")
                    RK.Close()
                End If

                ' Both parts are needed to build the profile path, e.g. "CriticalPath2013" and
                ' "Default" give Software\OPDEC\CriticalPath2013\Profiles\Default.
                If Not String.IsNullOrEmpty(Version) AndAlso Not String.IsNullOrEmpty(ProfileName) Then
                    RK = My.Computer.Registry.CurrentUser.OpenSubKey($"Software\OPDEC\{Version}\Profiles\{ProfileName}")
                    If Not RK Is Nothing Then
                        ' A profile key without fldSaveLoc returns Nothing here rather than "", so
                        ' callers must handle both.
                        Dim SaveLoc As String = RK.GetValue("fldSaveLoc")
                        RK.Close()
                        Return SaveLoc
                    End If
                End If

                Return ""

            Catch ex As Exception
                ' Any registry failure is reported the same way as "not found": an empty string.
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Returns a boolean value of whether Milestones is installed on the user's system
        ''' </summary>
        Public Function IsMilesInstalled() As Boolean
            Try
                ' If Software\Classes cannot be opened, HK is Nothing and the loop throws; the
                ' catch turns that into False.
                Dim HK As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Classes")
                Dim sMilesExtension As String = "NA"
                Dim bMilesClassFound As Boolean = False
                ' "Milestones" must match exactly, including case. The extension check ignores
                ' case.
                For Each SN As String In HK.GetSubKeyNames
                    If SN = "Milestones" Then bMilesClassFound = True
                    Select Case SN.ToLower
                        Case ".mlj" 'Milestones Professional
                            sMilesExtension = SN.ToLower
                        Case ".mlh"
                            sMilesExtension = SN.ToLower
                        Case ".mlg"
                            sMilesExtension = SN.ToLower
                        Case ".mlf"
                            sMilesExtension = SN.ToLower
                        Case ".mle"
                            sMilesExtension = SN.ToLower
                        Case ".mld"
                            sMilesExtension = SN.ToLower
                        Case ".mlb"
                            sMilesExtension = SN.ToLower
                    End Select
                Next
                HK.Close()
                ' Installed means both the "Milestones" class and at least one listed extension
                ' are registered. Either one alone gives False.
                If bMilesClassFound And sMilesExtension = "NA" Then Return False          'MILESTONES not installed
                Return bMilesClassFound
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Populate all Milestones Professional files found in a given directory. If requested, additional
        ''' files in subdirectories will be found as well.
        ''' </summary>
        ''' <param name="directory">The directory to search for Milestones Professional files in</param>
        ''' <param name="searchSubDirectories">Whether or not subdirectories should also be searched</param>
        ''' <param name="continueSearch">Whether or not the search for files should continue</param>
        Public Sub PopulateMilestoneFiles(directory As String, searchSubDirectories As Boolean, ByRef continueSearch As Boolean)
            PopulateMilestoneFilesRecursive(directory, searchSubDirectories, continueSearch)
        End Sub


        ''' <summary>
        ''' continueSearch is checked before each file and each subfolder. Once it is False, the
        ''' walk stops and keeps the results already added.
        ''' </summary>
        Private Sub PopulateMilestoneFilesRecursive(directory As String, searchSubDirectories As Boolean, ByRef continueSearch As Boolean)
            If continueSearch Then

                Try

                    Dim dirInfo As New DirectoryInfo(directory)

                    If Not dirInfo.Exists Then
                        Return
                    End If

                    ' 0 of 1 is reported so the progress shows only the folder being scanned, not
                    ' a count.
                    ViewModel.UpdateSearchProgress(0, 1, $"Searching for files in {dirInfo.FullName}...")

                    'Capture files in this directory
                    Try

                        Dim foundFiles() As FileInfo = dirInfo.GetFiles(MLKEY, SearchOption.TopDirectoryOnly)
                        For Each fi As FileInfo In foundFiles

                            If continueSearch Then

                                Try
                                    ' Size uses 1000 bytes per KB, rounded half away from zero to
                                    ' one decimal, e.g. 1550 bytes gives "1.6 KB".
                                    Dim fileData As New MilestoneFileData With {
                                        .Selected = True,
                                        .Name = fi.Name,
                                        .Directory = fi.DirectoryName,
                                        .DateModified = fi.LastWriteTime.ToString("MM/dd/yyyy HH:mm"),
                                        .Size = $"{Math.Round(CDec(fi.Length / 1000), 1, MidpointRounding.AwayFromZero)} KB"
                                    }

                                    ViewModel.AddFoundFile(fileData)

                                Catch ex As Exception
                                    ' A failure on one file is recorded, and the loop moves on to
                                    ' the next file.
                                    ViewModel.SetErrorFindFiles()
                                End Try

                            Else
                                ' Leaving here also skips this folder's subfolders.
                                Exit Sub
                            End If

                        Next


                    Catch ex As Exception
                        ViewModel.SetErrorFindFiles()
                    End Try

                    'Capture files in subdirectories (recursively) if requested
                    If searchSubDirectories Then
                        If continueSearch Then

                            Try

                                ' Recursion depth follows folder depth. Each call has its own
                                ' handler, so an unreadable subfolder does not stop its siblings.
                                Dim subDirs() As String = IO.Directory.GetDirectories(directory)
                                For Each subDir In subDirs
                                    If continueSearch Then
                                        PopulateMilestoneFilesRecursive(subDir, searchSubDirectories, continueSearch)
                                    Else
                                        Exit Sub
                                    End If
                                Next

                            Catch ex As Exception
                                ViewModel.SetErrorFindFiles()
                            End Try

                        End If
                    End If

                Catch ex As UnauthorizedAccessException
                    ' Folder-level failures are all recorded the same way, and only this folder's
                    ' branch is abandoned.
                    ViewModel.SetErrorFindFiles()
                Catch ex As PathTooLongException
                    ViewModel.SetErrorFindFiles()
                Catch ex As DirectoryNotFoundException
                    ViewModel.SetErrorFindFiles()
                Catch ex As Exception
                    ViewModel.SetErrorFindFiles()
                End Try


            End If
        End Sub


        ''' <summary>
        ''' Export all .ml* files in the selectedFiles list to PNG format in the specified exportLocation.
        ''' PNG files will have the same filename as the Milestones files they come from, with .png as the only
        ''' extension, and " - Page n" before it when the file has more than one page. An existing PNG is overwritten.
        ''' </summary>
        ''' <param name="selectedFiles">List of files to be converted to PNG format</param>
        ''' <param name="exportLocation">Location to export PNG files to</param>
        Public Sub ExportSelectedFiles(selectedFiles As List(Of MilestoneFileData), exportLocation As String)

            Try

                Dim ml As Object = Nothing

                Dim currentFile As Integer = 0
                ' totalFiles fixes the progress denominator, including files later skipped as
                ' missing or unreadable.
                Dim totalFiles As Integer = selectedFiles.Count

                For Each fileData In selectedFiles

                    currentFile += 1
                    Dim filePath As String = Path.Combine(fileData.Directory, fileData.Name)

                    ViewModel.UpdateExportProgress(currentFile, totalFiles, $"Exporting file ""{Path.GetFileName(filePath)}""...")

                    'If the file for any reason doesn't exist anymore, stop processing and warn the user
                    If Not File.Exists(filePath) Then
                        ' A missing file is reported and skipped. The remaining files are still
                        ' exported.
                        Message.ShowMessage(New ShowMessageBoxArgs($"The file ""{filePath}"" no longer exists. This file will be skipped.", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error), Nothing)
                        Continue For
                    End If

                    'Try to load the file using automation, and handle if the file cannot be loaded
                    Try
                        ' GetObject opens the file through the application registered for its
                        ' extension. Every later ml call is late bound.
                        ml = GetObject(filePath)
                    Catch ex As Exception
                        Message.ShowMessage(New ShowMessageBoxArgs($"The file ""{filePath}"" was not recognized as a Milestones Professional file. Please ensure you have Milestones Professional installed and that this file is valid. The file will be skipped; please contact Contoso Support for assistance.", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error), Nothing)
                        Continue For
                    End Try

                    'Set export options to export to PNG with the same scale as the view (with a few tweaks to improve visibility; these settings can be tuned later if needed)
                    ml.SetInternetPublishingOptions(2, "", 1, 1,
                        1, 1, "", 70, 3,
                        1, 1, 1, 1, IMAGE_SCALE_FACTOR, 1, 1)

                    'Loop through each page of the file and export it as PNG
                    Dim pageCount As Integer = ml.GetNumberOfPages()
                    ' Pages are numbered from 1.
                    For pageno As Integer = 1 To pageCount

                        ViewModel.UpdateExportProgress(currentFile, totalFiles, $"Exporting file ""{Path.GetFileName(filePath)}"" - Page {pageno} of {pageCount}")


                        ml.SetCurrentPage(pageno)
                        ' Only the last extension is swapped, e.g. "Plan.mlj" gives "Plan.PNG", and page 2
                        ' of a longer chart gives "Plan - Page 2.PNG".
                        Dim fileName As String = Path.Combine(exportLocation, Path.GetFileNameWithoutExtension(filePath) & If(pageCount > 1, " - Page " & pageno, "") & ".PNG")
                        Try
                            ' A save failure closes the file and abandons its remaining pages.
                            ml.SaveBitmap(fileName)
                        Catch ex As Exception
                            Message.ShowMessage(New ShowMessageBoxArgs($"Milestones Professional could not save the file ""{fileName}"" as a PNG image. This file will be skipped; please contact Contoso Support for assistance.", TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error), Nothing)
                            ml.Close("NoSave")        'No need to keep this container open
                            Exit For
                        End Try
                    Next

                    'Close the file once this export is complete
                    ml.Close("NoSave")
                Next

                'Release the automation object
                If ml IsNot Nothing Then ml = Nothing

                'Progress done
                ViewModel.UpdateExportProgress(0, 1, "")

            Catch ex As Exception
                Throw ex
            End Try

        End Sub
#End Region
    End Class
End Namespace
