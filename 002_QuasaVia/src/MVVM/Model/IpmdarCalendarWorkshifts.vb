' Records how many hours a calendar works on each day of the week, so that calendars with uneven
' weeks export correctly. Gather walks the interop calendar's WeekDays and sums each working day's
' shifts through GetWeekdayWorkhours from the constants module. It stores each sum in the matching
' day property. GetDateWorkHours later answers for a specific date from those seven values, and
' HasWorkingDays reports whether Gather found at least one day with hours. Before Gather runs,
' HasWorkingDays is False and every day reads zero hours.
Imports Microsoft.Office.Interop.MSProject

Namespace MVVM.Model
    Public Class IpmdarCalendarWorkshifts
        ''' <summary>
        ''' Set only by Gather. It stays False when every weekday is non-working or its shifts sum
        ''' to zero hours.
        ''' </summary>
        Private bHasWorkingDays As Boolean
        Private _calendarId As String
        Private _sundayWorkHours As Decimal
        Private _mondayWorkHours As Decimal
        Private _tuesdayWorkHours As Decimal
        Private _wednesdayWorkHours As Decimal
        Private _thursdayWorkHours As Decimal
        Private _fridayWorkHours As Decimal
        Private _saturdayWorkHours As Decimal

        Public Property CalendarID As String
            Get
                Return (_calendarId)
            End Get
            Set(value As String)
                _calendarId = value
            End Set
        End Property

        Public Property SundayWorkHours As Decimal
            Get
                Return (_sundayWorkHours)
            End Get
            Set(value As Decimal)
                _sundayWorkHours = value
            End Set
        End Property

        Public Property MondayWorkHours As Decimal
            Get
                Return (_mondayWorkHours)
            End Get
            Set(value As Decimal)
                _mondayWorkHours = value
            End Set
        End Property

        Public Property TuesdayWorkHours As Decimal
            Get
                Return (_tuesdayWorkHours)
            End Get
            Set(value As Decimal)
                _tuesdayWorkHours = value
            End Set
        End Property

        Public Property WednesdayWorkHours As Decimal
            Get
                Return (_wednesdayWorkHours)
            End Get
            Set(value As Decimal)
                _wednesdayWorkHours = value
            End Set
        End Property

        Public Property ThursdayWorkHours As Decimal
            Get
                Return (_thursdayWorkHours)
            End Get
            Set(value As Decimal)
                _thursdayWorkHours = value
            End Set
        End Property

        Public Property FridayWorkHours As Decimal
            Get
                Return (_fridayWorkHours)
            End Get
            Set(value As Decimal)
                _fridayWorkHours = value
            End Set
        End Property

        Public Property SaturdayWorkHours As Decimal
            Get
                Return (_saturdayWorkHours)
            End Get
            Set(value As Decimal)
                _saturdayWorkHours = value
            End Set
        End Property

        Public Function HasWorkingDays() As Boolean
            Return bHasWorkingDays
        End Function

        ''' <summary>
        ''' Picks one of the seven stored values by the date's day of week and ignores the time of
        ''' day. For example, any date that falls on a Wednesday returns WednesdayWorkHours. A day
        ''' that was never assigned returns 0, the Decimal default.
        ''' </summary>
        Public Function GetDateWorkHours(dtToRetrieve As Date) As Decimal
            Dim dReturn As Decimal
            Select Case dtToRetrieve.DayOfWeek
                Case DayOfWeek.Sunday
                    dReturn = SundayWorkHours
                Case DayOfWeek.Monday
                    dReturn = MondayWorkHours
                Case DayOfWeek.Tuesday
                    dReturn = TuesdayWorkHours
                Case DayOfWeek.Wednesday
                    dReturn = WednesdayWorkHours
                Case DayOfWeek.Thursday
                    dReturn = ThursdayWorkHours
                Case DayOfWeek.Friday
                    dReturn = FridayWorkHours
                Case DayOfWeek.Saturday
                    dReturn = SaturdayWorkHours
            End Select
            Return dReturn
        End Function
        Public Sub Gather(msCalendar As Calendar)
            Me.CalendarID = msCalendar.Name
            Dim cWorkhours As Decimal
            ' Reset on every call, so the flag reflects only the calendar passed now. The seven
            ' hour properties are not reset, so a day skipped on this call keeps any earlier
            ' value.
            bHasWorkingDays = False
            For Each CurrentDay As WeekDay In msCalendar.WeekDays
                With CurrentDay
                    If .Working = True Then
                        ' Sums all five shifts of the day. For example, shifts of 08:00 to 12:00
                        ' and 13:00 to 17:00 give 4 + 4 = 8 hours.
                        cWorkhours = GetWeekdayWorkhours(CurrentDay)
                        If cWorkhours > 0 Then
                            bHasWorkingDays = True   'flag for checking whether a particular resource or task calendar has at least one working day assigned
                            'we have to store an array of working hours for all possible days of week
                            'if we don't do this, then a calendar which isn't normal 8-5, M-F, will
                            'be inaccurate, as we will only store one 'working day' average
                            Select Case CurrentDay.Index
                                ' Index 1 is stored as Sunday through 7 as Saturday, the same
                                ' weekday order GetDateWorkHours reads back. Any other index is
                                ' ignored.
                                Case 1
                                    Me.SundayWorkHours = cWorkhours
                                Case 2
                                    Me.MondayWorkHours = cWorkhours
                                Case 3
                                    Me.TuesdayWorkHours = cWorkhours
                                Case 4
                                    Me.WednesdayWorkHours = cWorkhours
                                Case 5
                                    Me.ThursdayWorkHours = cWorkhours
                                Case 6
                                    Me.FridayWorkHours = cWorkhours
                                Case 7
                                    Me.SaturdayWorkHours = cWorkhours
                            End Select
                        End If   'greater than 0 workhours
                    End If   'working day
                End With   'weekday
            Next
            ' CalendarID is the only string property, so it is the only one cleaned. Because its
            ' name contains ID, characters outside printable ASCII are removed as well.
            TrimAllProperties(Me)
        End Sub

    End Class
End Namespace
