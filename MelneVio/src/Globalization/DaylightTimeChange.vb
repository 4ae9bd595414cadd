Namespace Globalization
    <Serializable()>
    Public Class DaylightTimeChange

        Private Const NUM_DAYS_IN_WEEK As Integer = 7

        ' daylight time begin and end related
        Private _month As Integer
        Private _dayOfWeek As System.DayOfWeek
        Private _dayOfWeekIndex As Integer
        Private _timeOfDay As System.TimeSpan
        ' _timeOfDay has to be less than 24 hours and greater than zero hour
        ' _month has to be number between 1 and 12 inclusive
        ' _dayOfWeek has to be value between DayOfWeek.Sunday and DayOfWeek.Saturday inclusive
        Private Sub New()

        End Sub

        Public Sub New(ByVal month As Integer, ByVal dayOfWeek As System.DayOfWeek, ByVal dayOfWeekIndex As Integer, ByVal timeOfDay As System.TimeSpan)
            If month < 1 OrElse month > 12 Then
                Throw New ArgumentOutOfRangeException("month", month, "month is not valid")
            End If
            If dayOfWeek >= System.DayOfWeek.Sunday AndAlso dayOfWeek <= System.DayOfWeek.Saturday Then

            Else
                Throw New ArgumentOutOfRangeException("dayOfWeek", dayOfWeek, "dayOfWeek is not valid")
            End If
            ' 0 picks the first occurrence in the month and 4 the fifth. A fifth occurrence that
            ' does not exist is moved back a week in GetDate.
            If dayOfWeekIndex < 0 OrElse dayOfWeekIndex > 4 Then
                Throw New ArgumentOutOfRangeException("dayOfWeekIndex", dayOfWeekIndex, "dayOfWeekIndex must be between -1 and 4 inclusive")
            End If
            ' Ticks run from 0 up to but not including one day, so adding the time in GetDate
            ' never moves to the next date.
            If timeOfDay.Ticks >= 0 AndAlso timeOfDay.Ticks < System.TimeSpan.TicksPerDay Then

            Else
                Throw New ArgumentOutOfRangeException("timeOfDay", timeOfDay, "timeOfDay must later than 0:00 hour and next to 24:00 hour")
            End If

            Me._month = month
            Me._dayOfWeek = dayOfWeek
            Me._dayOfWeekIndex = dayOfWeekIndex
            Me._timeOfDay = timeOfDay
        End Sub

        ''' <summary>
        ''' Example: month 3, Sunday, index 1, 2:00, year 2024. March 1 is a Friday, so 7 - (5 - 0)
        ''' = 2 days gives March 3, one more week gives March 10, then 2:00 is added.
        ''' </summary>
        Public Overridable Function GetDate(ByVal year As Integer) As DateTime
            If year >= 1 Then
                Dim d As DateTime
                ' Years above DateTime.MaxValue.Year (9999) cannot be built. Years below 1 are
                ' rejected at the end.
                If year > DateTime.MaxValue.Year Then
                    Throw New ArgumentOutOfRangeException("year")
                End If

                ' we are in month with start in the first month of year
                d = New DateTime(year, Me._month, 1)

                ' now we are at the first time of the _dayOfWeek in the _month
                If d.DayOfWeek <= Me._dayOfWeek Then
                    d = d.AddDays(CDbl(Me._dayOfWeek - d.DayOfWeek))
                Else
                    d = d.AddDays(CDbl(NUM_DAYS_IN_WEEK - (d.DayOfWeek - Me._dayOfWeek)))
                End If

                ' now we are at the _dayOfWeekIndex-th time of the dayOfWeek
                d = d.AddDays(CDbl(NUM_DAYS_IN_WEEK * Me._dayOfWeekIndex))

                ' while we are past the _month, the _dayOfWeekIndex-th dayOfWeek in the _month does not exist,
                ' so we subtract one week from current date
                While d.Month <> Me._month
                    d = d.AddDays(CDbl(-1 * NUM_DAYS_IN_WEEK))
                End While
                ' Time is added after the week steps, so the loop compares dates only.
                d = d.Add(Me._timeOfDay)
                Return d

            End If

            Throw New ArgumentOutOfRangeException("year")
        End Function

    End Class
End Namespace
