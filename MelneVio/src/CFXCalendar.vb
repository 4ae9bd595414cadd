' Works out FX expiry and delivery dates from tenor strings, and counts the calendar days,
' business days and volatility-weighted days between a trading day and an expiry for a currency
' pair. Holiday data comes from a CFXDays instance, which is queried through IsGoodBusinessDay
' under one of three holiday rules. Every date roll goes through NameSpecificBussDayEstimator.
' Tenors resolve through ExpiryDate, which calls SpotDate and GetImmDate, and day counts are built
' in DteCache and NameSpecificCalOnly_Private. Results are memoized in two nested dictionaries
' keyed first by the trading day; both are guarded by m_lock and emptied when CFXDays raises
' DaysReloaded or when the object is disposed.
Imports System.Runtime.Serialization
Imports IxroLor
Imports BrokerDateTime = MelneVio.Globalization

Public Class CFXCalendar
  Implements IDisposable

  Implements IFXCalendar

  ''' <summary>
  ''' Selects how IsGoodBusinessDay treats the calendar of the fixed currency code read from
  ''' [Module]: drop it for a matching pair currency, add it as a third calendar, or leave only the
  ''' pair's own two calendars.
  ''' </summary>
  Private Enum HolidayRule
    noRule = 0
    explicitlyIgnoreUSDHolidays = 1
    checkUSDHolidaysToo = 2
  End Enum
  ''' <summary>
  ''' The shorter constructors chain down to the three-argument one, which is the only place m_days
  ''' is created.
  ''' </summary>
  Public Sub New()
    Me.New(False)
  End Sub
  Public Sub New(flag As Boolean)
    Me.New(flag, "")
  End Sub
  Public Sub New(flag As Boolean, source As String)
    m_days = New CFXDays(flag, source)
  End Sub

  Public ReadOnly Property FXDays As CFXDays
    Get
      Return Me.m_days
    End Get
  End Property

  ''' <summary>
  ''' Cache key that identifies an expiry date for an unordered currency pair, so a pair and its
  ''' swapped form share one cache entry.
  ''' </summary>
  <DataContract>
  Friend Class ExpiryKey
    Implements IEquatable(Of ExpiryKey)

    <DataMember(Name:="exp")> _
    Public ReadOnly Expiry As DateTime
    <DataMember(Name:="c1")> _
    Public ReadOnly Ccy1 As String
    <DataMember(Name:="c2")> _
    Public ReadOnly Ccy2 As String
    Public Sub New(expiryDate As Date, firstCcy As String, secondCcy As String)
      Me.Expiry = expiryDate
      ' Stores the currency that compares greater first. For example, ("AAA","BBB") and
      ' ("BBB","AAA") both end up as Ccy1="BBB", Ccy2="AAA".
      If String.Compare(firstCcy, secondCcy) > 0 Then
        Me.Ccy1 = firstCcy
        Me.Ccy2 = secondCcy
      Else
        Me.Ccy1 = secondCcy
        Me.Ccy2 = firstCcy
      End If
    End Sub
    Public Function Equals4(obj As Object) As Boolean
      Return Me.Equals5(TryCast(obj, CFXCalendar.ExpiryKey))
    End Function
    ''' <summary>
    ''' Dictionary uses this IEquatable implementation for lookups; all three fields must match, and
    ''' a null other is never equal.
    ''' </summary>
    Public Function Equals5(other As CFXCalendar.ExpiryKey) As Boolean Implements IEquatable(Of ExpiryKey).Equals
      If other Is Nothing Then
        Return False
      End If
      Return Me.Expiry = other.Expiry And _
         Me.Ccy1 = other.Ccy1 And _
         Me.Ccy2 = other.Ccy2
    End Function
    Public Overrides Function GetHashCode() As Integer
      ' Builds the hash in a Long with the usual 17/23 scheme, then narrows it with
      ' LongToIntegerNoOverflow. A null currency contributes a fixed constant instead of its
      ' string hash.
      Dim hash As Long = 17
      Try
        hash = hash * 23 + Me.Expiry.GetHashCode()
        If Me.Ccy1 IsNot Nothing Then
          hash = hash * 23 + Me.Ccy1.GetHashCode()
        Else
          hash = hash * 23 + 23
        End If
        If Me.Ccy2 IsNot Nothing Then
          hash = hash * 23 + Me.Ccy2.GetHashCode()
        Else
          hash = hash * 23 + 24
        End If
      Catch ex As Exception

      End Try
      Return modSharedFunctions.LongToIntegerNoOverflow(hash)
    End Function
  End Class 'ExpiryKey
  ''' <summary>
  ''' Maps a rolled trading day to the per-expiry results computed for that day. Entries for past
  ''' days stay until ClearCaches runs.
  ''' </summary>
  Private m_dteCache As New Dictionary(Of Date, Dictionary(Of ExpiryKey, dteDayCache))

  ''' <summary>
  ''' Cached day counts from one trading day to one expiry; tenors records every tenor label that
  ''' has resolved to this expiry.
  ''' </summary>
  <DataContract>
  Public Class dteDayCache
    <DataMember(Name:="cal")> _
    Public ReadOnly calendar As Integer
    <DataMember(Name:="bus")> _
    Public ReadOnly business As Integer
    <DataMember(Name:="vw")> _
     Public ReadOnly volweight As Double
    <DataMember(Name:="diy")> _
     Public ReadOnly daysInYear As Integer
    <DataMember(Name:="t")> _
    Public ReadOnly tenors As List(Of String)
    <DataMember(Name:="key")> _
    Private m_key As ExpiryKey
    Public ReadOnly Property ExpirationDate As Date
      Get
        Return Me.m_key.Expiry
      End Get
    End Property
    ''' <summary>
    ''' Starts the tenor list with the tenor given at creation, which may be Nothing when the entry
    ''' was built without a tenor.
    ''' </summary>
    Friend Sub New(tenor As String, calendarDays As Integer, businessDays As Integer, vw As Double, yearDays As Integer, ByRef key As CFXCalendar.ExpiryKey)
      Me.calendar = calendarDays
      Me.business = businessDays
      Me.volweight = vw
      Me.daysInYear = yearDays
      Me.tenors = New List(Of String)
      Me.tenors.Add(tenor)
      Me.m_key = key
    End Sub
  End Class
  ''' <summary>
  ''' Date-based lookup without a tenor label; it forwards Nothing, so no label is added to the
  ''' entry.
  ''' </summary>
  Default Public ReadOnly Property DteCache(todayUTC As Date, ExpirationDate As Date, ccy1 As String, ccy2 As String) As dteDayCache
    Get
      Return Me.DteCache(todayUTC, ExpirationDate, ccy1, ccy2, Nothing)
    End Get
  End Property
  ''' <summary>
  ''' Returns the cached dteDayCache for the pair and expiry, computing and storing it on first
  ''' request for the trading day.
  ''' </summary>
  Default Public ReadOnly Property DteCache(todayUTC As Date, ExpirationDate As Date, ccy1 As String, ccy2 As String, TenorReference As String) As dteDayCache
    Get
      Dim result As dteDayCache = Nothing
      ' Moves the caller's UTC time to its trading day using the forced roll time. A time after
      ' the roll hour therefore counts toward the next day and gets its own cache bucket.
      todayUTC = Me.CurrentCalendarDay(todayUTC, ccy1, ccy2, True).Date
      ExpirationDate = ExpirationDate.Date
      Dim key As New ExpiryKey(ExpirationDate, ccy1, ccy2)

      SyncLock Me.m_lock
        Dim dayCache As Dictionary(Of ExpiryKey, dteDayCache) = Nothing
        Dim isNew As Boolean = False

        If Not Me.m_dteCache.TryGetValue(todayUTC, dayCache) Then
          dayCache = New Dictionary(Of ExpiryKey, dteDayCache)
          Me.m_dteCache(todayUTC) = dayCache
          isNew = True
        End If

        ' A freshly created bucket cannot hold the key, so the lookup is skipped and the counts
        ' are computed directly.
        If isNew OrElse Not dayCache.TryGetValue(key, result) Then
          result = Me.NameSpecificCalOnly_Private(todayUTC, ccy1, ccy2, key, TenorReference)
          dayCache(key) = result
        End If

        ' Adds the tenor label to the shared cached entry inside the lock. Each label appears once
        ' even when it is requested repeatedly.
        If Not String.IsNullOrEmpty(TenorReference) Then
          If Not result.tenors.Contains(TenorReference) Then
            result.tenors.Add(TenorReference)
          End If
        End If
      End SyncLock

      Return result
    End Get
  End Property

  ''' <summary>
  ''' Single lock shared by both caches and by the tenor and expiry paths; SyncLock is reentrant, so
  ''' the nested locking in the tenor overload does not deadlock.
  ''' </summary>
  Private m_lock As New Object
  ''' <summary>
  ''' Tenor-based lookup: it resolves the tenor to an expiry date, then reuses the date-based entry
  ''' and records the tenor on it.
  ''' </summary>
  Default Public ReadOnly Property DteCache(todayUTC As Date, Tenor As String, ccy1 As String, ccy2 As String) As dteDayCache
    Get
      SyncLock Me.m_lock
        Return Me.DteCache(todayUTC, Me.ExpiryDate(todayUTC, Tenor, ccy1, ccy2), ccy1, ccy2, Tenor)
      End SyncLock
    End Get
  End Property

  ''' <summary>
  ''' Counts from the day after today through the expiry inclusive. For example, today Monday the
  ''' 10th and expiry Friday the 14th gives calendarDays=4, and the loop checks the 11th to the
  ''' 14th, each adding to businessDays if good and always adding its vol weight.
  ''' </summary>
  Private Function NameSpecificCalOnly_Private(today As Date, ccy1 As String, ccy2 As String, ByRef k As ExpiryKey, tenorInString As String) As dteDayCache
    ' Clamped at zero, so an expiry before today gives 0 calendar days, and the loop below does
    ' not run, leaving both other counts at 0.
    Dim calendarDays As Integer = Math.Max(0, CInt(DateDiff(DateInterval.Day, today, k.Expiry)))
    ' Days in the year starting today: 365, or 366 when that span contains 29 February.
    Dim yearDays As Integer = CInt(DateDiff(DateInterval.Day, today, today.AddYears(1)))
    Dim businessDays As Integer = 0
    Dim volWeight As Double = 0
    today = today.AddDays(1)
    Do While k.Expiry >= today
      If Me.IsGoodBusinessDay(today, ccy1, ccy2, HolidayRule.noRule) Then
        businessDays = businessDays + 1
      End If
      volWeight = volWeight + Me.NameSpecificVolatilityDaysEstimator(today, ccy1, ccy2)
      today = today.AddDays(1)
    Loop

    Return New dteDayCache(tenorInString, calendarDays, businessDays, volWeight, yearDays, k)
  End Function

  ''' <summary>
  ''' Rolls the expiry to its trading day, then checks it with both currencies replaced by
  ''' BlankCurrency's code, so the result depends only on the calendar stored under that code.
  ''' </summary>
  Friend Function IsValidExpiryDate(expiryUTC As Date, ccy1 As String, ccy2 As String) As Boolean
    Dim expiry As Date = Me.CurrentCalendarDay(expiryUTC, ccy1, ccy2, True)
    Return Me.IsGoodBusinessDay(expiry, Me.BlankCurrency(ccy1), Me.BlankCurrency(ccy2), HolidayRule.explicitlyIgnoreUSDHolidays)
  End Function

  Private Function IsValidExpiryDay(expiryUTC As Date, ccy1 As String, ccy2 As String) As Boolean Implements IFXCalendar.IsValidExpiryDay
    Return Me.IsValidExpiryDate(expiryUTC, ccy1, ccy2)
  End Function

  Private Function BlankCurrency(ccy As String) As String
    Return ""
  End Function

  ''' <summary>
  ''' Resolves a tenor string into an expiry date for the trading day, caching the result per day
  ''' and per TenorKey.
  ''' </summary>
  Private Function ExpiryDate(todayUTC As Date, tenor As String, ccy1 As String, ccy2 As String) As Date Implements IFXCalendar.ExpiryDate
    Dim expiry As Date = Date.MinValue
    SyncLock Me.m_lock
      Dim rollTime As Date = Me.RollTimeUTC(todayUTC, ccy1, ccy2, True)

      ' A time past the roll hour belongs to the next trading day; the time part is then dropped
      ' so the cache key is a pure date.
      If todayUTC > rollTime Then
        todayUTC = todayUTC.AddDays(1)
      End If
      todayUTC = New Date(todayUTC.Year, todayUTC.Month, todayUTC.Day)

      Dim dayCache As Dictionary(Of TenorKey, Date) = Nothing
      Dim isNew As Boolean = False

      If Not Me.m_expiryCache.TryGetValue(todayUTC, dayCache) Then
        dayCache = New Dictionary(Of TenorKey, Date)
        Me.m_expiryCache(todayUTC) = dayCache
        isNew = True
      End If

      Dim key As New TenorKey(tenor, ccy1, ccy2)

      ' A new bucket is known to be empty, so only an existing bucket is searched.
      If Not isNew Then
        If dayCache.TryGetValue(key, expiry) Then
          Return expiry
        End If
      End If

      tenor = tenor.ToUpper
      Dim unit As String = Right(tenor, 1)

      ' The first fixed tenor code: the next good day after today.
      If tenor = [Module].t(Of String)(1395804771UI) Then
        expiry = Me.NameSpecificBussDayEstimator(todayUTC.AddDays(1), ccy1, ccy2, HolidayRule.explicitlyIgnoreUSDHolidays, 1)
      ElseIf tenor = [Module].s(Of String)(2483219735UI) Then
        expiry = Me.NameSpecificBussDayEstimator(todayUTC.AddDays(1), ccy1, ccy2, HolidayRule.explicitlyIgnoreUSDHolidays, 1)
        expiry = Me.NameSpecificBussDayEstimator(expiry.AddDays(1), ccy1, ccy2, HolidayRule.explicitlyIgnoreUSDHolidays, 1)
      ElseIf tenor = [Module].t(Of String)(1023919915UI) Then
        Dim spot As Date = Me.SpotDate(ccy1, ccy2, todayUTC)
        expiry = Me.NameSpecificBussDayEstimator(spot.AddDays(1), ccy1, ccy2, HolidayRule.noRule, 1)
      Else
        ' Any other tenor is read as a number followed by one unit character; a failed parse
        ' leaves count at 0, which reaches the Throw. An empty tenor also ends there, because Left
        ' with length -1 throws.
        Dim count As Integer
        Try
          count = CInt(Left(tenor, Len(tenor) - 1))
        Catch ex As Exception
          count = 0
        End Try

        ' Day-type units add count days to today and roll forward; the unit that is multiplied by
        ' 7 turns, for example, a count of 3 into 21 days.
        If count > 0 And (unit = [Module].q(Of String)(2629113939UI) Or unit = [Module].q(Of String)(85810633UI)) Then
          If unit = [Module].u(Of String)(2396801191UI) Then
            count = count * 7
          End If
          expiry = todayUTC.AddDays(count)
          ' The roll forward uses BlankCurrency for both currencies, so only the calendar stored
          ' under that code decides the date.
          expiry = Me.NameSpecificBussDayEstimator(expiry, Me.BlankCurrency(ccy1), Me.BlankCurrency(ccy2), HolidayRule.explicitlyIgnoreUSDHolidays, 1)
        ElseIf count > 0 And (unit = [Module].s(Of String)(1711980655UI) Or unit = [Module].t(Of String)(4286431091UI)) Then
          If unit = [Module].u(Of String)(3620795835UI) Then
            count = count * 12
          End If
          expiry = Me.SpotDate(ccy1, ccy2, todayUTC)

          Dim target As Date = expiry.AddMonths(count)
          Dim targetMonth As Integer = target.Month
          ' Last good day of the current month, found by rolling back from its final calendar day;
          ' it is used for the end-of-month rule.
          Dim lastBusinessDay As Date = Me.NameSpecificBussDayEstimator(New Date(todayUTC.Year, todayUTC.Month, Date.DaysInMonth(todayUTC.Year, todayUTC.Month)), ccy1, ccy2, HolidayRule.checkUSDHolidaysToo, -1)

          ' If spot falls on that last good day, the target is moved to the last calendar day of
          ' its month before rolling.
          If expiry = lastBusinessDay Then
            target = New Date(target.Year, target.Month, Date.DaysInMonth(target.Year, target.Month))
          End If
          target = Me.NameSpecificBussDayEstimator(target, ccy1, ccy2, HolidayRule.checkUSDHolidaysToo, 1)

          ' If rolling forward crossed into the next month, the target is recomputed and rolled
          ' backward instead, so it stays in the intended month.
          If target.Month <> targetMonth Then
            target = expiry.AddMonths(count)
            If expiry = lastBusinessDay Then
              target = New Date(target.Year, target.Month, Date.DaysInMonth(target.Year, target.Month))
            End If
            target = Me.NameSpecificBussDayEstimator(target, ccy1, ccy2, HolidayRule.checkUSDHolidaysToo, -1)
          End If

          ' The target is a delivery date; GetImmDate converts it to the expiry whose spot does
          ' not fall after it.
          expiry = Me.GetImmDate(ccy1, ccy2, target)
        Else
          Throw New Exception([Module].u(Of String)(883286949UI) & tenor & [Module].s(Of String)(2150752551UI))
        End If
      End If

      ' Only successful resolutions are cached; after a Throw the day's bucket stays without this
      ' key.
      dayCache(key) = expiry
    End SyncLock

    Return expiry
  End Function

  ''' <summary>
  ''' Steps back one good day at a time while the candidate's spot is later than the delivery date,
  ''' stopping at 1 January of the candidate's year. For example, with lag 2 and no holidays, a
  ''' Wednesday delivery tries Wednesday (spot Friday), then Tuesday (spot Thursday), and returns
  ''' Monday (spot Wednesday).
  ''' </summary>
  Private Function GetImmDate(ccy1 As String, ccy2 As String, deliveryDate As Date) As Date
    Dim expiry As Date = deliveryDate
    Do While Me.SpotDate(ccy1, ccy2, expiry) > deliveryDate And expiry <> New Date(expiry.Year, 1, 1)
      expiry = Me.NameSpecificBussDayEstimator(expiry.AddDays(-1), ccy1, ccy2, HolidayRule.explicitlyIgnoreUSDHolidays, -1)
    Loop
    Return expiry
  End Function

  Private Function DeliveryDate(ccy1 As String, ccy2 As String, expiryDate As Date) As Date Implements IFXCalendar.DeliveryDate
    Return Me.SpotDate(ccy1, ccy2, expiryDate)
  End Function

  ''' <summary>
  ''' Moves two good days forward for lag-2 pairs, with an optional extra day first, and one day
  ''' otherwise. With no non-business days, a lag-2 pair starting from Monday lands on Wednesday.
  ''' </summary>
  Private Function SpotDate(ccy1 As String, ccy2 As String, horizonDate As Date) As Date Implements IFXCalendar.SpotDate
    Dim d As Date = horizonDate
    If Me.SpotLag(ccy1, ccy2) = 2 Then
      If Me.HasExtraSpotDay(ccy1, ccy2) Then
        d = Me.NameSpecificBussDayEstimator(d.AddDays(1), ccy1, ccy2, HolidayRule.checkUSDHolidaysToo, 1)
      End If
      ' This intermediate step uses explicitlyIgnoreUSDHolidays, while the final step also applies
      ' the fixed currency's calendar through checkUSDHolidaysToo.
      d = Me.NameSpecificBussDayEstimator(d.AddDays(1), ccy1, ccy2, HolidayRule.explicitlyIgnoreUSDHolidays, 1)
    End If
    d = Me.NameSpecificBussDayEstimator(d.AddDays(1), ccy1, ccy2, HolidayRule.checkUSDHolidaysToo, 1)

    Return d
  End Function

  Private Function BusinessDaysCount(todayUTC As Date, tenor As String, ccy1 As String, ccy2 As String) As Integer Implements IFXCalendar.BusinessDaysCount
    Return Me.DteCache(todayUTC, tenor, ccy1, ccy2).business
  End Function

  Private Function BusinessDaysCount(todayUTC As Date, expiryUTC As Date, ccy1 As String, ccy2 As String) As Integer Implements IFXCalendar.BusinessDaysCount
    Return Me.DteCache(todayUTC, expiryUTC, ccy1, ccy2).business
  End Function

  Private Function VolatilityWeight(todayUTC As Date, tenor As String, ccy1 As String, ccy2 As String) As Double Implements IFXCalendar.VolatilityWeight
    Return Me.DteCache(todayUTC, tenor, ccy1, ccy2).volweight
  End Function

  Private Function VolatilityWeight(todayUTC As Date, expiryUTC As Date, ccy1 As String, ccy2 As String) As Double Implements IFXCalendar.VolatilityWeight
    Return Me.DteCache(todayUTC, expiryUTC, ccy1, ccy2).volweight
  End Function

  ''' <summary>
  ''' Resolves the tenor first but calls the date overload, so, unlike the DteCache tenor path, the
  ''' tenor is not recorded on the cached entry.
  ''' </summary>
  Private Function CalendarDaysCount(todayUTC As Date, tenor As String, ccy1 As String, ccy2 As String) As Integer Implements IFXCalendar.CalendarDaysCount
    Dim expiryUTC As Date = Me.ExpiryDate(todayUTC, tenor, ccy1, ccy2)
    Return Me.CalendarDaysCount(todayUTC, expiryUTC, ccy1, ccy2)
  End Function

  Private Function CalendarDaysCount(todayUTC As Date, expiryUTC As Date, ccy1 As String, ccy2 As String) As Integer Implements IFXCalendar.CalendarDaysCount
    Return Me.DteCache(todayUTC, expiryUTC, ccy1, ccy2).calendar
  End Function

  Private Function CalendarDaysFractional(todayUTC As Date, expiryUTC As Date, ccy1 As String, ccy2 As String) As Double Implements IFXCalendar.CalendarDaysFractional
    Return CFXCalendar.DaysFractional(todayUTC, expiryUTC)
  End Function

  ''' <summary>
  ''' Exact day span from seconds, rounded to 5 decimals; for example, 36 hours gives 1.5. Zero or
  ''' negative spans return 0.00001, so callers never receive 0.
  ''' </summary>
  Public Shared Function DaysFractional(todayUTC As Date, expiryUTC As Date) As Double
    Dim fractional As Double = modSharedFunctions.RoundToDecimals(DateDiff(DateInterval.Second, todayUTC, expiryUTC) / 86400, 5)
    If fractional <= 0 Then
      fractional = 0.00001
    End If
    Return fractional
  End Function

  ''' <summary>
  ''' Truncates to the date and adds a day when the time is past the roll time. For example, 22:30
  ''' against a 22:00 roll gives the next date, and 21:59 keeps the same date.
  ''' </summary>
  Private Function CurrentCalendarDay(todayUTC As Date, ccy1 As String, ccy2 As String, forceUSDRolltime As Boolean) As Date Implements IFXCalendar.CurrentCalendarDay
    Dim calday As Date = New Date(todayUTC.Year, todayUTC.Month, todayUTC.Day)

    If todayUTC > Me.RollTimeUTC(todayUTC, ccy1, ccy2, forceUSDRolltime) Then
      calday = calday.AddDays(1)
    End If

    Return calday
  End Function

  ''' <summary>
  ''' Rolls the trading day forward to the first day that is good in both currencies' calendars.
  ''' </summary>
  Private Function CurrentBusinessDay(ByVal todayUTC As Date, ccy1 As String, ccy2 As String, forceUSDRolltime As Boolean) As Date Implements IFXCalendar.CurrentBusinessDay
    Dim t As Date = Me.CurrentCalendarDay(todayUTC, ccy1, ccy2, forceUSDRolltime)
    Return Me.NameSpecificBussDayEstimator(t, ccy1, ccy2, HolidayRule.noRule, 1)
  End Function

  ''' <summary>
  ''' Returns the input date at the roll hour, after choosing between two fixed time-zone setups and
  ''' their standard or daylight hours.
  ''' </summary>
  Private Function RollTimeUTC(inputDateUTC As Date, ccy1 As String, ccy2 As String, forceUSDRolltime As Boolean) As Date Implements IFXCalendar.RollTimeUTC
    Dim standardHour As Integer
    Dim daylightHour As Integer
    Dim timeZone As BrokerDateTime.SimpleTimeZone
    Dim rollHour As Integer

    ' Forcing replaces both currencies with fixed codes, so the caller's pair no longer affects
    ' the roll time.
    If forceUSDRolltime Then
      ccy1 = [Module].u(Of String)(2405845980UI)
      ccy2 = [Module].s(Of String)(2694135028UI)
    End If
    inputDateUTC = New Date(inputDateUTC.Year, inputDateUTC.Month, inputDateUTC.Day)

    ' The first setup applies only on non-Fridays and only when either currency matches one of the
    ' two codes. Otherwise the second setup, with roll hours 22 and 21, is used.
    If inputDateUTC.DayOfWeek <> DayOfWeek.Friday AndAlso _
      (ccy1.ToUpper = [Module].q(Of String)(2005859981UI) Or ccy2.ToUpper = [Module].u(Of String)(571795267UI)) Then
      timeZone = New BrokerDateTime.SimpleTimeZone(New TimeSpan(12, 0, 0), [Module].q(Of String)(3757523971UI), [Module].t(Of String)(187492509UI), New TimeSpan(1, 0, 0),
                       [Module].t(Of String)(3150603951UI), [Module].s(Of String)(166114233UI), New BrokerDateTime.DaylightTimeChange(9, DayOfWeek.Sunday, 4, New TimeSpan(2, 0, 0)),
                       New BrokerDateTime.DaylightTimeChange(4, DayOfWeek.Sunday, 0, New TimeSpan(2, 0, 0)))
      standardHour = 19
      daylightHour = 18
    Else
      timeZone = New BrokerDateTime.SimpleTimeZone(New TimeSpan(-5, 0, 0), [Module].q(Of String)(3875621855UI), [Module].q(Of String)(1812330886UI), New TimeSpan(1, 0, 0),
                              [Module].s(Of String)(4130308476UI), [Module].q(Of String)(709064591UI), New BrokerDateTime.DaylightTimeChange(3, DayOfWeek.Sunday, 1, New TimeSpan(2, 0, 0)),
                              New BrokerDateTime.DaylightTimeChange(11, DayOfWeek.Sunday, 0, New TimeSpan(2, 0, 0)))
      standardHour = 22
      daylightHour = 21
    End If

    rollHour = standardHour
    ' Daylight saving is tested at noon of the date, so the roll hour for the whole day depends on
    ' that single instant.
    If timeZone.IsDaylightSavingTime(inputDateUTC.AddHours(12)) Then
      rollHour = daylightHour
    End If

    Return New Date(inputDateUTC.Year, inputDateUTC.Month, inputDateUTC.Day, rollHour, 0, 0)
  End Function

  ''' <summary>
  ''' Returns today's date at hour 15, or at hour 14 when the time zone built here reports daylight
  ''' saving at midnight of that date.
  ''' </summary>
  Friend Function HongKongCutoff(today As Date) As Date
    Dim timeZone As BrokerDateTime.SimpleTimeZone
    Dim rollTimeInLocalTime As Integer = 15
    Dim rollTimeInLocalTime_DaylightTime As Integer = 14
    Dim d As Integer = rollTimeInLocalTime
    timeZone = New BrokerDateTime.SimpleTimeZone(New TimeSpan(-5, 0, 0), [Module].q(Of String)(3875621855UI), [Module].t(Of String)(1586476822UI), New TimeSpan(1, 0, 0),
                                  [Module].q(Of String)(3563994876UI), [Module].q(Of String)(709064591UI), New BrokerDateTime.DaylightTimeChange(3, DayOfWeek.Sunday, 1, New TimeSpan(2, 0, 0)),
                                  New BrokerDateTime.DaylightTimeChange(11, DayOfWeek.Sunday, 0, New TimeSpan(2, 0, 0)))

    If timeZone.IsDaylightSavingTime(today.Date) Then
      d = rollTimeInLocalTime_DaylightTime
    End If

    Return New Date(today.Year, today.Month, today.Day, d, 0, 0)
  End Function

  ''' <summary>
  ''' Returns 1 for the listed ordered pairs and 2 for all others. VB And binds tighter than Or, so
  ''' each ccy1 test groups with its own ccy2 alternatives, and the currency order passed in
  ''' matters.
  ''' </summary>
  Private Function SpotLag(ccy1 As String, ccy2 As String) As Integer
    Dim nDaysActulaDeliveryFromRoll As Integer = 2
    ccy1 = ccy1.ToUpper
    ccy2 = ccy2.ToUpper
    If ccy1 = [Module].t(Of String)(3723874184UI) And _
        (ccy2 = [Module].s(Of String)(385500181UI) Or _
      ccy2 = [Module].s(Of String)(3141377579UI) Or ccy2 = [Module].q(Of String)(1450416433UI)) _
      Or ccy1 = [Module].u(Of String)(870359654UI) And _
        (ccy2 = [Module].t(Of String)(22349693UI) Or ccy2 = [Module].u(Of String)(1839734079UI)) _
      Or ccy1 = [Module].q(Of String)(3993719739UI) And _
        ccy2 = [Module].s(Of String)(4022309633UI) Then
      nDaysActulaDeliveryFromRoll = 1
    End If
    Return nDaysActulaDeliveryFromRoll
  End Function

  ''' <summary>
  ''' True when either currency matches any of the listed codes; SpotDate then inserts one extra
  ''' good day before its usual steps.
  ''' </summary>
  Private Function HasExtraSpotDay(ccy1 As String, ccy2 As String) As Boolean
    Dim result As Boolean
    ccy1 = ccy1.ToUpper
    ccy2 = ccy2.ToUpper
    If ccy1 = [Module].t(Of String)(2686061401UI) Or _
      ccy2 = [Module].u(Of String)(304247753UI) Or _
      ccy1 = [Module].s(Of String)(1489206445UI) Or _
      ccy2 = [Module].p(Of String)(2625571517UI) Or _
      ccy1 = [Module].q(Of String)(2410441107UI) Or _
      ccy2 = [Module].s(Of String)(2370138499UI) Then
      result = True
    Else
      result = False
    End If
    Return result
  End Function

  ''' <summary>
  ''' Returns startDate itself if it is already good; otherwise it steps by nrolls days until a good
  ''' day is found, with -1 rolling backward.
  ''' </summary>
  Private Function NameSpecificBussDayEstimator(startDate As Date, ccy1 As String, ccy2 As String, iswhat As HolidayRule, Optional nrolls As Integer = 1) As Date
    Dim d As Date = startDate
    While Not Me.IsGoodBusinessDay(d, ccy1, ccy2, iswhat)
      d = d.AddDays(nrolls)
    End While
    Return d
  End Function

  ''' <summary>
  ''' Takes the smaller of the two currencies' weights, then adds both modifiers and floors the
  ''' result at 0. A currency with no CFXDay counts as weight 1 with no modifier. For example,
  ''' weights 0.5 and 1 with modifiers 0.2 and 0 give 0.7.
  ''' </summary>
  Private Function NameSpecificVolatilityDaysEstimator(expiryUTC As Date, ccy1 As String, ccy2 As String) As Double
    Dim cs1 As CFXDay = Me.m_days(expiryUTC, ccy1)
    Dim cs2 As CFXDay = Me.m_days(expiryUTC, ccy2)
    Dim weight1 As Double = 1
    Dim weight2 As Double = 1
    Dim weight As Double = 0
    If cs1 IsNot Nothing Then
      weight1 = cs1.VolWeight
    End If
    If cs2 IsNot Nothing Then
      weight2 = cs2.VolWeight
    End If

    weight = Math.Min(weight1, weight2)

    If cs1 IsNot Nothing Then
      weight = weight + cs1.VolWeightModifier
    End If
    If cs2 IsNot Nothing Then
      weight = weight + cs2.VolWeightModifier
    End If

    If weight < 0 Then weight = 0
    Return weight
  End Function

  ''' <summary>
  ''' A day is good only if every calendar that applies calls it good; a currency with no CFXDay for
  ''' that date is treated as good.
  ''' </summary>
  Private Function IsGoodBusinessDay(day As Date, ccy1 As String, ccy2 As String, rule As HolidayRule) As Boolean
    Dim cs1 As CFXDay = Nothing
    Dim cs2 As CFXDay = Nothing
    Dim csUSD As CFXDay = Nothing

    cs1 = Me.m_days(day, ccy1)
    cs2 = Me.m_days(day, ccy2)

    Select Case rule
      ' Drops the calendar for a pair currency that matches the fixed code tested on each side.
      Case HolidayRule.explicitlyIgnoreUSDHolidays
        If ccy1.ToUpper.Equals([Module].u(Of String)(2405845980UI)) Then
          cs1 = Nothing
        End If
        If ccy2.ToUpper.Equals([Module].t(Of String)(3723874184UI)) Then
          cs2 = Nothing
        End If
      ' Adds the fixed currency's calendar as a third check, unless either pair currency matches
      ' the codes tested here.
      Case HolidayRule.checkUSDHolidaysToo
        If Not ccy1.ToUpper.Equals([Module].s(Of String)(2694135028UI)) And Not ccy2.ToUpper.Equals([Module].t(Of String)(3723874184UI)) Then
          csUSD = Me.m_days(day, [Module].u(Of String)(2405845980UI))
        End If
    End Select

    Dim good1 As Boolean = cs1 Is Nothing OrElse cs1.GoodBusinessDay
    Dim good2 As Boolean = cs2 Is Nothing OrElse cs2.GoodBusinessDay
    Dim goodUSD As Boolean = csUSD Is Nothing OrElse csUSD.GoodBusinessDay
    Return good1 And good2 And goodUSD
  End Function

  ''' <summary>
  ''' Runs when CFXDays reloads, so no cached date or count built from the previous holiday data
  ''' survives.
  ''' </summary>
  Private Sub ClearCaches() Handles m_days.DaysReloaded
    SyncLock Me.m_lock
      Me.m_expiryCache.Clear()
      Me.m_dteCache.Clear()
    End SyncLock
  End Sub

  ''' <summary>
  ''' Key for the tenor cache: an uppercased tenor plus the currencies ordered the same way as in
  ''' ExpiryKey, so case and pair order do not create separate entries.
  ''' </summary>
  Private Class TenorKey
    Implements IEquatable(Of TenorKey)

    Public ReadOnly Tenor As String
    Public ReadOnly Ccy1 As String
    Public ReadOnly Ccy2 As String
    Public Sub New(tenorText As String, firstCcy As String, secondCcy As String)
      Me.Tenor = tenorText.ToUpper
      If String.Compare(firstCcy, secondCcy) > 0 Then
        Me.Ccy1 = firstCcy
        Me.Ccy2 = secondCcy
      Else
        Me.Ccy1 = secondCcy
        Me.Ccy2 = firstCcy
      End If
    End Sub
    Public Function Equals2(obj As Object) As Boolean
      Return Me.Equals3(TryCast(obj, CFXCalendar.TenorKey))
    End Function
    Public Function Equals3(other As CFXCalendar.TenorKey) As Boolean Implements IEquatable(Of TenorKey).Equals
      If other Is Nothing Then
        Return False
      End If
      Return Me.Tenor = other.Tenor And _
         Me.Ccy1 = other.Ccy1 And _
         Me.Ccy2 = other.Ccy2
    End Function
    ''' <summary>
    ''' Uses the same hashing scheme as ExpiryKey, with fixed constants standing in for null fields.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
      Dim hash As Long = 17
      Dim ex As Exception
      Try
        If Me.Tenor IsNot Nothing Then
          hash = hash * 23 + Me.Tenor.GetHashCode()
        Else
          hash = hash * 23 + 23
        End If
        If Me.Ccy1 IsNot Nothing Then
          hash = hash * 23 + Me.Ccy1.GetHashCode()
        Else
          hash = hash * 23 + 24
        End If
        If Me.Ccy2 IsNot Nothing Then
          hash = hash * 23 + Me.Ccy2.GetHashCode()
        Else
          hash = hash * 23 + 22
        End If
      Catch ex
        'in case of null, ignore
      End Try
      Return modSharedFunctions.LongToIntegerNoOverflow(hash)
    End Function
  End Class
  ''' <summary>
  ''' Maps a trading day to the expiry dates already resolved for each tenor and pair on that day.
  ''' </summary>
  Private m_expiryCache As New Dictionary(Of Date, Dictionary(Of TenorKey, Date))
  ''' <summary>
  ''' Declared WithEvents so that ClearCaches can handle its DaysReloaded event.
  ''' </summary>
  Private WithEvents m_days As CFXDays
  Private m_disposed As Boolean = False
  ''' <summary>
  ''' Disposes m_days on the first call only; m_days is then Nothing, so business-day lookups can no
  ''' longer run after disposal.
  ''' </summary>
  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not Me.m_disposed Then
      If disposing Then
      End If
      Me.m_days.Dispose()
      Me.m_days = Nothing
      Me.ClearCaches()
    End If
    Me.m_disposed = True
  End Sub
  Public Sub Dispose() Implements IDisposable.Dispose
    Me.Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

End Class
