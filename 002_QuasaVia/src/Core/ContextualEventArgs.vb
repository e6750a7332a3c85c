' Event data that carries the original EventArgs together with an extra context object, so a
' handler receives both the event and a value supplied by the caller.
Namespace Core
Public Class ContextualEventArgs
    Inherits EventArgs

    Public Property Context() As Object
        Set(ByVal value As Object)
            _Context = value
        End Set
        Get
            Return _Context
        End Get
    End Property
    Private _Context As Object

    Public Property OriginalEventArgs() As EventArgs
        Set(ByVal value As EventArgs)
            _OriginalEventArgs = value
        End Set
        Get
            Return _OriginalEventArgs
        End Get
    End Property
    Private _OriginalEventArgs As EventArgs

    ''' <summary>
    ''' Both values are stored exactly as given, and either one may be Nothing.
    ''' </summary>
    Public Sub New(original As EventArgs, context As Object)
        Me.OriginalEventArgs = original
        Me.Context = context
    End Sub

End Class


End Namespace
