' File names of the JSON tables that make up an IPMDAR schedule performance dataset, one constant
' per table, plus the name and expected content of the file-type marker file.
Namespace MVVM.Model
Public Module JSONFileNames
    Public Const DATASETMETADATA As String = "DatasetMetadata.json"
    Public Const SOURCESOFTWAREMETADATA As String = "SourceSoftwareMetadata.json"
    Public Const PROJECTSCHEDULEDATA As String = "ProjectScheduleData.json"
    Public Const PROJECTCUSTOMFIELDDEFINITIONS As String = "ProjectCustomFieldDefinitions.json"
    Public Const PROJECTCUSTOMFIELDVALUES As String = "ProjectCustomFieldValues.json"
    Public Const CALENDARS As String = "Calendars.json"
    Public Const CALENDARWORKSHIFTS As String = "CalendarWorkshifts.json"
    Public Const CALENDAREXCEPTIONS As String = "CalendarExceptions.json"
    Public Const TASKS As String = "Tasks.json"
    Public Const TASKSCHEDULEDATA As String = "TaskScheduleData.json"
    Public Const TASKRELATIONSHIPS As String = "TaskRelationships.json"
    Public Const TASKOUTLINESTRUCTURE As String = "TaskOutlineStructure.json"
    Public Const TASKCONSTRAINTS As String = "TaskConstraints.json"
    Public Const TASKCUSTOMFIELDDEFINITIONS As String = "TaskCustomFieldDefinitions.json"
    Public Const TASKCUSTOMFIELDVALUES As String = "TaskCustomFieldValues.json"
    ''' <summary>
    ''' Name of the plain-text marker file; FILETYPE_TEXT below is its content, identifying the
    ''' dataset format and version.
    ''' </summary>
    Public Const FILETYPE_NAME As String = "FileType.txt"
    Public Const FILETYPE_TEXT As String = "IPMDAR_SCHEDULE_PERFORMANCE_DATASET/1.0"
End Module
End Namespace
