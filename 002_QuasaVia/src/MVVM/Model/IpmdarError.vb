' Describes one validation or export problem for display, with a severity, a description and the
' file it relates to. Each setter raises a property-changed notification carrying the property's
' name, so bound views update.
Namespace MVVM.Model
    Public Class IpmdarError
        Inherits Core.ObservableObject
        Private _severity As String
        Private _description As String
        Private _relatedFileName As String

        Public Property Severity As String
            Get
                Return _severity
            End Get
            Set(value As String)
                _severity = value
                OnPropertyChanged("Severity")
            End Set
        End Property

        Public Property Description As String
            Get
                Return _description
            End Get
            Set(value As String)
                _description = value
                OnPropertyChanged("Description")
            End Set
        End Property

        Public Property RelatedFileName As String
            Get
                Return _relatedFileName
            End Get
            Set(value As String)
                _relatedFileName = value
                OnPropertyChanged("RelatedFileName")
            End Set
        End Property

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Assigns through the properties rather than the fields, so each value passes through its
        ''' setter and raises its change notification.
        ''' </summary>
        Public Sub New(sSeverity As String, sDesc As String, sFName As String)
            Me.Severity = sSeverity
            Me.Description = sDesc
            Me.RelatedFileName = sFName
        End Sub


    End Class
End Namespace
