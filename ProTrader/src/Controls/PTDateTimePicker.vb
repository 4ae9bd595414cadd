Namespace Controls
''' <summary>A date picker that, unless AllowFutureDates, offers no date after today.</summary>
Public Class PTDateTimePicker
    Inherits DateTimePicker

    Private mAllowFutureDates As Boolean = True

    Public Property AllowFutureDates() As Boolean
        Get
            Return mAllowFutureDates
        End Get
        Set(ByVal value As Boolean)
            mAllowFutureDates = value
            MaxDate = If(value, DateTimePicker.MaximumDateTime, Date.Today.AddDays(1).AddTicks(-1))
        End Set
    End Property

End Class
End Namespace
