' Stand-in for Microsoft Project's calendar objects (Calendar, WeekDays, WeekDay, Period, Shift): a calendar keeps its
' working week and the dates whose working time was changed, and hands them back as Project does. Shift times are
' times of day; an unused shift reads "NA".
Namespace Microsoft.Office.Interop.MSProject

    Public Class Shift
        Private _start As Object = "NA"
        Private _finish As Object = "NA"
        Friend Changed As Action

        Public Property Start As Object
            Get
                Return _start
            End Get
            Set(value As Object)
                _start = AsTime(value)
                If Changed IsNot Nothing Then Changed()
            End Set
        End Property

        Public Property Finish As Object
            Get
                Return _finish
            End Get
            Set(value As Object)
                _finish = AsTime(value)
                If Changed IsNot Nothing Then Changed()
            End Set
        End Property

        Private Shared Function AsTime(value As Object) As Object
            If value Is Nothing OrElse Not IsDate(value) Then Return "NA"
            Return New Date(CDate(value).TimeOfDay.Ticks)
        End Function

        Friend Sub CopyFrom(other As Shift)
            _start = other._start
            _finish = other._finish
        End Sub
    End Class

    ''' <summary>Working time of one day: Working and up to five shifts.</summary>
    Public Class WorkingTime
        Private _working As Boolean
        Friend Changed As Action
        Public ReadOnly Property Shift1 As New Shift
        Public ReadOnly Property Shift2 As New Shift
        Public ReadOnly Property Shift3 As New Shift
        Public ReadOnly Property Shift4 As New Shift
        Public ReadOnly Property Shift5 As New Shift

        Public Property Working As Boolean
            Get
                Return _working
            End Get
            Set(value As Boolean)
                _working = value
                If Changed IsNot Nothing Then Changed()
            End Set
        End Property

        Friend ReadOnly Property Shifts As Shift()
            Get
                Return {Shift1, Shift2, Shift3, Shift4, Shift5}
            End Get
        End Property

        Friend Sub Watch(onChange As Action)
            Changed = onChange
            For Each s As Shift In Shifts
                s.Changed = onChange
            Next
        End Sub

        Friend Sub CopyFrom(other As WorkingTime)
            _working = other._working
            For i As Integer = 0 To 4
                Shifts(i).CopyFrom(other.Shifts(i))
            Next
        End Sub

        ''' <summary>The working intervals of the given date, in order.</summary>
        Friend Function Intervals(day As Date) As List(Of Tuple(Of Date, Date))
            Dim result As New List(Of Tuple(Of Date, Date))
            If Not _working Then Return result
            For Each s As Shift In Shifts
                If IsDate(s.Start) AndAlso IsDate(s.Finish) Then
                    Dim fromTime As Date = day.Date + CDate(s.Start).TimeOfDay
                    Dim toTime As Date = day.Date + CDate(s.Finish).TimeOfDay
                    If toTime <= fromTime Then toTime = day.Date.AddDays(1)
                    result.Add(Tuple.Create(fromTime, toTime))
                End If
            Next
            result.Sort(Function(a, b) a.Item1.CompareTo(b.Item1))
            Return result
        End Function
    End Class

    Public Class WeekDay
        Inherits WorkingTime
        ''' <summary>1 = Sunday ... 7 = Saturday.</summary>
        Public Property Index As Integer
    End Class

    Public Class Period
        Inherits WorkingTime
        Public Property Start As Date
        Public Property Finish As Date
    End Class

    Public Class WeekDays
        Implements IEnumerable
        Friend ReadOnly Days As New List(Of WeekDay)

        Default Public ReadOnly Property Item(Index As Object) As WeekDay
            Get
                Return Days(CInt(Index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Days.GetEnumerator()
        End Function
    End Class

    Public Class Calendar
        Private ReadOnly _exceptions As New Dictionary(Of Date, Period)

        Public Property Name As String
        Public ReadOnly Property WeekDays As New WeekDays

        ''' <summary>A new calendar has the host's standard week: Monday to Friday, 8:00-12:00 and 13:00-17:00.</summary>
        Public Sub New(Optional name As String = "Standard")
            Me.Name = name
            For i As Integer = 1 To 7
                Dim day As New WeekDay With {.Index = i}
                If i >= 2 AndAlso i <= 6 Then
                    day.Working = True
                    day.Shift1.Start = #8:00:00 AM# : day.Shift1.Finish = #12:00:00 PM#
                    day.Shift2.Start = #1:00:00 PM# : day.Shift2.Finish = #5:00:00 PM#
                End If
                WeekDays.Days.Add(day)
            Next
        End Sub

        ''' <summary>The working time of the day FromDate falls on. Setting Working or a shift on it changes that
        ''' date only (a calendar exception).</summary>
        Public Function Period(FromDate As Object, Optional ToDate As Object = Nothing) As Period
            ' FromDate alone picks the period. ToDate is ignored, so the period always runs from
            ' that date's midnight to the next midnight. In Project, Period covers the whole span
            ' from FromDate to ToDate.
            Dim day As Date = CDate(FromDate).Date
            Dim found As Period = Nothing
            If _exceptions.TryGetValue(day, found) Then Return found
            Dim result As New Period With {.Start = day, .Finish = day.AddDays(1)}
            result.CopyFrom(WeekDays(CInt(day.DayOfWeek) + 1))
            result.Watch(Sub() _exceptions(day) = result)
            Return result
        End Function

        Friend Function Intervals(day As Date) As List(Of Tuple(Of Date, Date))
            Return Period(day).Intervals(day)
        End Function

        ''' <summary>Working minutes between two moments.</summary>
        Friend Function WorkMinutes(fromDate As Date, toDate As Date) As Integer
            If toDate < fromDate Then Return -WorkMinutes(toDate, fromDate)
            Dim total As Double = 0
            Dim day As Date = fromDate.Date
            Do While day <= toDate
                For Each span In Intervals(day)
                    Dim a As Date = If(span.Item1 > fromDate, span.Item1, fromDate)
                    Dim b As Date = If(span.Item2 < toDate, span.Item2, toDate)
                    If b > a Then total += (b - a).TotalMinutes
                Next
                day = day.AddDays(1)
            Loop
            Return CInt(Math.Round(total))
        End Function

        ''' <summary>The moment that lies the given working minutes after (or, when negative, before) a start.</summary>
        Friend Function AddWorkMinutes(start As Date, minutes As Double) As Date
            If minutes = 0 Then Return start
            Dim remaining As Double = Math.Abs(minutes)
            Dim day As Date = start.Date
            For guard As Integer = 0 To 36600
                Dim spans = Intervals(day)
                If minutes < 0 Then spans.Reverse()
                For Each span In spans
                    If minutes > 0 AndAlso span.Item2 > start Then
                        Dim a As Date = If(span.Item1 > start, span.Item1, start)
                        Dim available As Double = (span.Item2 - a).TotalMinutes
                        If remaining <= available Then Return a.AddMinutes(remaining)
                        remaining -= available
                    ElseIf minutes < 0 AndAlso span.Item1 < start Then
                        Dim b As Date = If(span.Item2 < start, span.Item2, start)
                        Dim available As Double = (b - span.Item1).TotalMinutes
                        If remaining <= available Then Return b.AddMinutes(-remaining)
                        remaining -= available
                    End If
                Next
                day = day.AddDays(If(minutes > 0, 1, -1))
            Next
            Throw New InvalidOperationException("The calendar '" & Name & "' has no working time.")
        End Function
    End Class

End Namespace
