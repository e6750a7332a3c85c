' Holds one Microsoft Project calendar's identifier, name and comments for export. Gather fills it
' from an interop Calendar and then runs the shared string cleanup over it.
Imports QuasaVia.MVVM.Model
Imports Microsoft.Office.Interop.MSProject
Namespace MVVM.Model
    Public Class IpmdarCalendar
        Private _id As String
        Private _name As String
        Private _comments As String

        Public Property ID As String
            Get
                Return (_id)
            End Get
            Set(value As String)
                _id = value
            End Set
        End Property

        Public Property Name As String
            Get
                Return (_name)
            End Get
            Set(value As String)
                _name = value
            End Set
        End Property

        Public Property Comments As String
            Get
                Return (_comments)
            End Get
            Set(value As String)
                _comments = value
            End Set
        End Property

        ''' <summary>
        ''' ID and Name both come from the calendar name, but the cleanup is stricter on ID. A name
        ''' with a non-ASCII letter keeps that letter in Name and loses it in ID. Comments isn't set
        ''' here.
        ''' </summary>
        Public Sub Gather(msCal As Calendar)
            Me.ID = msCal.Name
            Me.Name = msCal.Name
            TrimAllProperties(Me)
        End Sub
    End Class
End Namespace
