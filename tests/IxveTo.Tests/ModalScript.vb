''' <summary>
''' Drives modal windows: each window that opens after creation gets the next step (the rest are
''' closed), and every window's title is recorded in order.
''' </summary>
Public Class ModalScript
    Implements IDisposable

    Public ReadOnly Titles As New List(Of String)
    Private ReadOnly _steps As Queue(Of Action(Of Form))
    Private ReadOnly _seen As New HashSet(Of Form)
    Private WithEvents _timer As New Timer With {.Interval = 50}

    Public Sub New(ParamArray steps() As Action(Of Form))
        _steps = New Queue(Of Action(Of Form))(steps)
        For Each f As Form In Application.OpenForms
            _seen.Add(f)
        Next
        _timer.Start()
    End Sub

    Private Sub OnTick(sender As Object, e As EventArgs) Handles _timer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If f.Visible AndAlso _seen.Add(f) Then
                Titles.Add(f.Text)
                'posted, so that a step that opens another modal window does not hold up this timer
                f.BeginInvoke(If(_steps.Count > 0, _steps.Dequeue(), Sub(x As Form) x.Close()), f)
                Return
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Stop()
    End Sub

End Class
