' Holds one calendar exception for export: the owning calendar's ID, the exception date as text,
' and its work hours. Callers set the values through the properties, and nothing here reads from
' Microsoft Project.
Imports Microsoft.Office.Interop.MSProject
Namespace MVVM.Model
    Public Class IpmdarCalendarExceptions
        Private _calendarId As String
        Private _exceptionDate As String
        Private _workHours As Decimal

        Public Property CalendarID As String
            Get
                Return (_calendarId)
            End Get
            Set(value As String)
                _calendarId = value
            End Set
        End Property

        Public Property ExceptionDate As String
            Get
                Return (_exceptionDate)
            End Get
            Set(value As String)
                _exceptionDate = value
            End Set
        End Property

        Public Property WorkHours As Decimal
            Get
                Return (_workHours)
            End Get
            Set(value As Decimal)
                _workHours = value
            End Set
        End Property

        ''' <summary>
        ''' True only when the time part is exactly 00:00:00, down to the tick, so any fraction of a
        ''' second past midnight gives False.
        ''' </summary>
        Private Function IsMidnight(dateCheck As Date) As Boolean
            IsMidnight = dateCheck.TimeOfDay.Ticks.Equals(0)
        End Function

    End Class
End Namespace
