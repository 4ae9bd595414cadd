' Reads configuration values and calendar and timing data for this class's account and symbol
' through the remote bridge link. Each configuration getter that takes no account first calls
' TryResolveAccount, which throws on a lost connection, an empty account or a missing symbol. It
' then forwards the account, converted with CInt, and the symbol ID to the remote configuration
' service. Time-dependent lookups treat #9/9/9999# as "no time given" and substitute GetNow, which
' prefers CachedTime over the server clock.
Imports IxroLor

Partial Public Class CCompanyPrices

    ''' <summary>
    ''' GetNow treats server times earlier than this as unset.
    ''' </summary>
    Private Const DATETIME_NULL As DateTime = #1/1/2000#

#Region "Configuration access helper"

    ''' <summary>
    ''' Returns True only when the remote link, the account and the symbol are all present, checked
    ''' in that order, with the first failure setting the message. With showError True, which every
    ''' caller here uses by default, a failure throws instead of returning False, so callers can
    ''' ignore the return value. sym is assigned only after the connection and account checks pass.
    ''' </summary>
    Friend Function TryResolveAccount(ByRef sStr As String, ByRef sym As ISymbol, Optional ByVal showError As Boolean = True) As Boolean
        Dim result As Boolean
        Dim errTXT As String

        sStr = Me.AccountNumber

        ' result acts as an error flag: True means a check failed, and it is inverted on return.
        result = True
        If (_remote Is Nothing OrElse _remote.BridgeTraderLink Is Nothing) Then
            errTXT = "Connection lost to FxBook"
        ElseIf (String.IsNullOrEmpty(sStr)) Then
            errTXT = "Account is null"
        Else
            sym = Symbol
            If sym Is Nothing Then
                errTXT = "Symbol is null"
            Else
                errTXT = ""
                result = False
            End If
        End If

        If result AndAlso showError Then
            Throw New Exception(errTXT)
        End If

        Return Not result
    End Function

    Friend Function GetConfigurationArrayList2(ByVal group As String, ByVal name As String, ByVal defaultValue As String) As ArrayList
        Dim account As String = Nothing
        Dim sym As ISymbol = Nothing

        TryResolveAccount(account, sym)
        Return Me.GetConfigurationArrayList3(account, sym, group, name, defaultValue)
    End Function

    Private Function GetConfigurationArrayList3(ByVal account As String, ByVal sym As ISymbol, ByVal group As String, ByVal name As String, ByVal defaultValue As String) As ArrayList
        ' CInt converts the account string, so a non-numeric account raises an
        ' InvalidCastException here.
        Return _remote.BridgeTraderLink.RemotingClient.Configuration.GetConfigurationArrayList(CInt(account), sym.ID.ToString, group, name, defaultValue)
    End Function

    Friend Function GetConfigurationString(ByVal group As String, ByVal name As String, ByVal defaultValue As String, Optional ByVal time As DateTime = #9/9/9999#) As String
        Dim account As String = Nothing
        Dim sym As ISymbol = Nothing

        TryResolveAccount(account, sym)
        ' #9/9/9999# marks an omitted time and is replaced by GetNow, so the remote service
        ' receives a concrete time on this path.
        If time = #9/9/9999# Then time = Me.GetNow()

        Return GetConfigurationString(account, sym, group, name, defaultValue, time)
    End Function

    Private Function GetConfigurationString(ByVal account As String, ByVal sym As ISymbol, ByVal group As String, ByVal name As String, ByVal defaultValue As String, Optional ByVal time As DateTime = #9/9/9999#) As String
        If time = #9/9/9999# Then time = Me.GetNow()

        Return _remote.BridgeTraderLink.RemotingClient.Configuration.GetConfigurationString(CInt(account), sym.ID.ToString, group, name, defaultValue, time)
    End Function


    Friend Function GetConfigurationDouble(ByVal group As String, ByVal name As String, ByVal defaultValue As Double, Optional ByVal time As DateTime = #9/9/9999#) As Double
        ' The time is resolved before the account is checked, so GetNow runs even if
        ' TryResolveAccount then throws.
        If time = #9/9/9999# Then time = Me.GetNow()

        Dim account As String = Nothing
        Dim sym As ISymbol = Nothing

        TryResolveAccount(account, sym)
        Return Me.GetConfigurationDouble(account, sym, group, name, defaultValue, time)
    End Function

    Friend Function GetConfigurationDouble(ByVal account As String, ByVal sym As ISymbol, ByVal group As String, ByVal name As String, ByVal defaultValue As Double, Optional ByVal time As DateTime = #9/9/9999#) As Double
        If time = #9/9/9999# Then time = Me.GetNow()

        Return _remote.BridgeTraderLink.RemotingClient.Configuration.GetConfigurationDouble(CInt(account), sym.ID.ToString, group, name, defaultValue, time)
    End Function

    Friend Function GetConfigurationInt2(ByVal group As String, ByVal name As String, ByVal defaultValue As Integer) As Integer
        Dim sym As ISymbol = Nothing
        Dim account As String = Nothing

        TryResolveAccount(account, sym)
        Return Me.GetConfigurationInt3(account, sym, group, name, defaultValue)
    End Function

    Friend Function GetConfigurationInt3(ByVal account As String, ByVal sym As ISymbol, ByVal group As String, ByVal name As String, ByVal defaultValue As Integer) As Integer
        Return _remote.BridgeTraderLink.RemotingClient.Configuration.GetConfigurationInt(CInt(account), sym.ID.ToString, group, name, defaultValue)
    End Function
#End Region



#Region "Calendar helper"

    Friend Function GetDayCache(ByVal begintime As DateTime, ByVal endtime As DateTime, Optional ByVal useBridgeTimebase As Boolean = True) As CFXCalendar.dteDayCache
        Dim sym As ISymbol = Symbol

        ' Uses the calendar's default indexer with the time range and the symbol's two currencies
        ' to get the day cache.
        Return CType(Me.Calendar, CFXCalendar)(begintime, endtime, sym.CCY1, sym.CCY2)
    End Function

    Friend Function GetSettingTime(ByVal serverIndex As Integer) As DateTime
        Dim cm As CCompanySettings
        Dim lastStartOfDay As DateTime

        cm = CType(Me.SettingsModels(serverIndex), CCompanySettings)
        If (cm IsNot Nothing) Then
            lastStartOfDay = cm.getLastStartOfDay()
        Else
            ' DateTime.MinValue signals that no settings model exists at serverIndex.
            lastStartOfDay = DateTime.MinValue
        End If

        Return lastStartOfDay
    End Function

    ''' <summary>
    ''' Returns the cached time if it is set, otherwise the server time. Falls back to the current UTC time if the server time is invalid or cannot be read.
    ''' </summary>
    Friend Function GetNow() As DateTime
        Dim currentTime As DateTime

        Try
            If CachedTime IsNot Nothing Then
                'cached time is set, return it
                currentTime = CachedTime.GetValueOrDefault()
            Else
                'no cached time, read the server time
                currentTime = _remote.ServerTime
                ' For example, a server time of DateTime.MinValue is before 1/1/2000, so
                ' DateTime.UtcNow is used instead.
                If (currentTime < DATETIME_NULL) Then
                    currentTime = DateTime.UtcNow
                End If
            End If
        Catch ex As Exception
            ' This also covers _remote being Nothing, since reading ServerTime then throws.
            currentTime = DateTime.UtcNow
        End Try

        Return currentTime
    End Function

#End Region

End Class
