Imports QuasaVia.Core

Namespace MVVM.Model
    ''' <summary>
    ''' Represents the data needed for a single Milestones Professional file, including 
    ''' whether or not it is selected for export by the user. 
    ''' </summary>
    Public Class MilestoneFileData
        Inherits ObservableObject

#Region "Private Variables"
        ''' <summary>
        ''' Date and size are kept as preformatted display strings, so sorting or comparing them
        ''' works on text, not on dates or byte counts.
        ''' </summary>
        Private _selected As Boolean
        Private _name As String
        Private _directory As String
        Private _dateModified As String
        Private _size As String
#End Region

#Region "Properties"
        ''' <summary>
        ''' Boolean value representing whether or not the file is selected for export
        ''' </summary>
        Public Property Selected() As Boolean
            Get
                ' Selected starts as True for every file the search finds, so files are opted in
                ' to export until the user clears them.
                Return _selected
            End Get
            Set(ByVal value As Boolean)
                _selected = value
                ' Notifies after storing the value, so bound listeners read the new state. It also
                ' fires when the value is unchanged.
                OnPropertyChanged("Selected")
            End Set
        End Property

        ''' <summary>
        ''' Name of this Milestones Professional file
        ''' </summary>
        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
                OnPropertyChanged("Name")
            End Set
        End Property

        ''' <summary>
        ''' Directory containing this Milestones Professional file
        ''' </summary>
        Public Property Directory() As String
            Get
                Return _directory
            End Get
            Set(ByVal value As String)
                _directory = value
                OnPropertyChanged("Directory")
            End Set
        End Property

        ''' <summary>
        ''' Date this Milestones Professional file was last modified
        ''' </summary>
        Public Property DateModified() As String
            Get
                Return _dateModified
            End Get
            Set(ByVal value As String)
                _dateModified = value
                OnPropertyChanged("DateModified")
            End Set
        End Property

        ''' <summary>
        ''' Size (in KB) of this Milestones Professional file
        ''' </summary>
        Public Property Size() As String
            Get
                Return _size
            End Get
            Set(ByVal value As String)
                _size = value
                OnPropertyChanged("Size")
            End Set
        End Property
#End Region
    End Class
End Namespace
