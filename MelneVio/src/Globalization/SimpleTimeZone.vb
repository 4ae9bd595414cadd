Namespace Globalization
    ''' <summary>
    ''' A fixed offset from UTC with one daylight saving rule: daylight time runs from the begin
    ''' change to the end change of the year (across the new year when the end comes first). The
    ''' calendar only asks whether a time is daylight time, so offset and names are not kept.
    ''' </summary>
    <Serializable()>
    Public Class SimpleTimeZone

        Private ReadOnly _daylightDelta As TimeSpan
        Private ReadOnly _daylightBegin As DaylightTimeChange
        Private ReadOnly _daylightEnd As DaylightTimeChange

        Public Sub New(ByVal standardOffset As TimeSpan, ByVal standardName As String, ByVal standardAbbreviation As String,
                       ByVal daylightDelta As TimeSpan, ByVal daylightName As String, ByVal daylightAbbreviation As String,
                       ByVal daylightBegin As DaylightTimeChange, ByVal daylightEnd As DaylightTimeChange)
            _daylightDelta = daylightDelta
            _daylightBegin = daylightBegin
            _daylightEnd = daylightEnd
        End Sub

        ''' <summary>
        ''' Whether a local time of this zone falls in daylight time: from the begin change up to,
        ''' not including, the end change. With no rule (no delta or no changes) it never is.
        ''' </summary>
        Public Function IsDaylightSavingTime(ByVal time As DateTime) As Boolean
            If _daylightDelta = TimeSpan.Zero OrElse _daylightBegin Is Nothing OrElse _daylightEnd Is Nothing Then Return False
            Dim begins As DateTime = _daylightBegin.GetDate(time.Year)
            Dim ends As DateTime = _daylightEnd.GetDate(time.Year)
            If begins < ends Then
                Return time >= begins AndAlso time < ends
            End If
            Return time >= begins OrElse time < ends
        End Function

    End Class
End Namespace
