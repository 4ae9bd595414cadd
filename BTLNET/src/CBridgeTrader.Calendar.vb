' Part of CBridgeTrader that finds and checks the trading server, loads locales and computes
' trading-day boundaries. GetHostName resolves a name and probes it through
' GetServerVersionFromServer, first over https and then over http. It turns any probe failure into
' an Err.Raise code. GetServerVersionFromServer gets version XML from BTConnector, stores the
' reported version and compares it with MinimumServerVersion. ClosingDateTime finds the next day
' change from config values and DST shifts, and OpeningDateTime steps back a day and reuses it.
' LoadLocales rebuilds m_bridgeTraderLocales from locale XML.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.Net
Imports IxroLor
Imports BridgeTraderInterfaces
Imports ElsymLogger

Partial Public Class CBridgeTrader
    Implements BridgeTraderInterfaces.IBridgeTrader
    Implements System.IDisposable
    Implements IBTConnector

    ''' <summary>
    ''' Config document read by OpeningDateTime and ClosingDateTime for the new-day hour and the
    ''' time-offset text.
    ''' </summary>
    Private _xmlConfigFile As System.Xml.XmlDocument
    ''' <summary>
    ''' Filled by GetServerVersionFromServer with the version text the server reports, and left
    ''' there even when the check fails.
    ''' </summary>
    Private _BridgeTraderVersion As String
    Private _MultiLanguage() As BridgeTraderInterfaces.IBridgeTraderLocale
    Private _connector As IBTConnector
    Private m_fxbCalendar As IFXCalendar

    ''' <summary>
    ''' Returns the connector result of the first probe that succeeds; every failure ends in
    ''' Err.Raise with code 10001, 10002 or 10005.
    ''' </summary>
    Private Function GetHostName(ByVal s$) As String
        Dim ret$ = ""
        Dim sHost$ = "" & s$.ToLower() & ""

        Dim bSocket As Exception = Nothing
        Dim ipServer As System.Net.IPHostEntry = Nothing
        ' A DNS failure is only logged; ipServer stays Nothing, so the Else branch probes the raw
        ' lower-cased name over http.
        Try
            ipServer = Dns.GetHostEntry(sHost$)
        Catch ex As Exception
            Log("CBridgeTrader::GetHostName", ex, LogLevel.Info)
        End Try

        If Not (ipServer Is Nothing) AndAlso ipServer.HostName.Length > 0 Then
            Try
                ret$ = GetServerVersionFromServer$("https://" & ipServer.HostName)
            Catch ex As Exception
                bSocket = ex
                Log("CBridgeTrader::GetHostName search widh SSL port = " & ipServer.HostName, LogLevel.Info, False)
                ' When the https failure is an invalid login or password, no http retry is made,
                ' and the error is raised as code 10005 below.
                If Not bSocket.Message.Contains(INVALID_LOGIN_OR_PASSWORD) Then
                    Try
                        ret$ = GetServerVersionFromServer$("http://" & ipServer.HostName)
                        ' Clearing bSocket marks the http fallback as successful, so nothing is
                        ' raised after it.
                        bSocket = Nothing
                    Catch ex2 As Exception
                        Log("CBridgeTrader::GetHostName search widh non SSL port = " & ipServer.HostName, LogLevel.Info, False)
                        bSocket = ex2
                    End Try
                End If
            End Try
        Else
            Try
                Log("CBridgeTrader::GetHostName failed to resolve name", LogLevel.Info, False)
                ret$ = GetServerVersionFromServer$("http://" & sHost)
            Catch ex3 As Exception
                bSocket = ex3
            End Try
        End If
        ' Maps the last failure to a code: connection refused or download failure gives 10002,
        ' invalid login gives 10005, and anything else gives 10001.
        If Not bSocket Is Nothing Then
            If bSocket.Message.Contains("Connection refused") Or bSocket.Message.Contains(CANNOT_DOWNLOAD_SERVERFILE) Then
                Err.Raise(vbObjectError + 10002, MODULE_NAME, CANNOT_DOWNLOAD_SERVERFILE)
            Else
                If Not bSocket.Message.Contains(INVALID_LOGIN_OR_PASSWORD) Then
                    Err.Raise(vbObjectError + 10001, MODULE_NAME, HOST_UNKNOWN)
                Else
                    Err.Raise(vbObjectError + 10005, MODULE_NAME, INVALID_LOGIN_OR_PASSWORD)
                End If
            End If

        End If
        Log("CBridgeTrader::GetHostName returns " & ret, LogLevel.Info, False)
        GetHostName = ret
    End Function

    Friend ReadOnly Property CalendarVersion() As System.Version
        Get
            ' The cast requires the concrete MelneVio.CFXCalendar; any other IFXCalendar
            ' implementation throws InvalidCastException.
            Return CType(Calendar, MelneVio.CFXCalendar).FXDays.Version
        End Get
    End Property

    Public ReadOnly Property Calendar() As IFXCalendar
        Get
            ' Throws instead of returning Nothing, so callers such as CalendarVersion fail early
            ' when no calendar has been set.
            If m_calendar Is Nothing Then Throw New System.Exception("Calendar is not initialized")
            Return m_calendar
        End Get
    End Property

    ''' <summary>
    ''' Calendar must be initialized before this call, because CalendarVersion is read in the log
    ''' line outside the Try; errors from the remote check are logged and ignored.
    ''' </summary>
    Private Sub UpdateCalendarVersion()
        Log("CBridgeTrader.UpdateCalendarVersion on server to version " & CalendarVersion.ToString & "", LogLevel.Info, False)
        Try
            If Not m_btRemote Is Nothing Then
                m_btRemote.CheckCalendarVersion()
            End If
        Catch ex As Exception
            Log("ForceServerCalendar", ex, LogLevel.Info)
        End Try
    End Sub


    ''' <summary>
    ''' Returns the closing time computed for the day before the reference date
    ''' </summary>
    Public Function OpeningDateTime(ByVal referenceDate As DateTime) As DateTime Implements BridgeTraderInterfaces.IBridgeTrader.OpeningDateTime
        ' A missing new-day hour gives 0, which makes both DST corrections no-ops.
        Dim ndh As Integer = GetNodeInteger(_xmlConfigFile, NEWDAY_HOUR_TAG, 0)

        Dim c As DateTime = referenceDate.AddDays(-1)
        Dim aTimeZone As System.TimeZoneInfo = System.TimeZoneInfo.FindSystemTimeZoneById("")

        'rebuild aware of DST changing 
        If aTimeZone.IsDaylightSavingTime(referenceDate) And Not aTimeZone.IsDaylightSavingTime(c) Then
            ' Example with ndh 2: the reference is in DST and the previous day is not, so a
            ' reference at 10:00 gives a previous-day value of 08:00.
            c = c.AddHours(-1 * ndh)
        ElseIf Not aTimeZone.IsDaylightSavingTime(referenceDate) And aTimeZone.IsDaylightSavingTime(c) Then
            c = c.AddHours(ndh)
        End If

        ' The first day change after the shifted previous-day time is the opening of the session
        ' that contains the reference date.
        Return ClosingDateTime(c)

    End Function


    ''' <summary>
    ''' Returns the next day change that follows the reference date
    ''' </summary>
    Public Function ClosingDateTime(ByVal referenceDate As System.DateTime) As DateTime Implements BridgeTraderInterfaces.IBridgeTrader.ClosingDateTime
        Dim d As Date
        Dim aTimeZone As System.TimeZoneInfo
        Dim aTimeZoneCurrentisInDST As Boolean
        Dim hourOffset, minutesOffset, secondsOffset As Integer
        ' Offset text from the config; when it is parsed, it moves the day change away from
        ' midnight.
        Dim select0 As String = GetNodeText(_xmlConfigFile, WEEKINDEX_GMTFILETIME)
        Dim ndh As Integer = GetNodeInteger(_xmlConfigFile, NEWDAY_HOUR_TAG, 0)

        Try
            d = referenceDate.Date

            If (Not String.IsNullOrEmpty(select0$)) Then
                If Not select0$.StartsWith("") Then
                    If Not select0$.StartsWith("") Then
                        hourOffset = 0
                        minutesOffset = 0
                        secondsOffset = 0

                        hourOffset = CInt(select0$.Substring(0, select0$.IndexOf("")))
                        If Len(select0$) >= 5 Then
                            ' Minutes are the two characters after the first "+"; with no "+",
                            ' IndexOf gives -1, so the first two characters are used.
                            minutesOffset = CInt(select0$.Substring(select0$.IndexOf("+") + 1, 2))
                        End If
                        If select0$.IndexOf("+") <> select0$.LastIndexOf("+") Then
                            ' Seconds are read only when the text contains more than one "+",
                            ' taking the two characters after the last ":".
                            secondsOffset = CInt(select0$.Substring(select0$.LastIndexOf(":") + 1, 2))
                        End If

                        d = d + New System.TimeSpan(hourOffset, minutesOffset, secondsOffset)
                    End If
                End If
            End If

            aTimeZone = System.TimeZoneInfo.FindSystemTimeZoneById("")
            aTimeZoneCurrentisInDST = False

            ' In DST the day change moves ndh hours later, and a reference at or past it pushes
            ' the result to the next day.
            If aTimeZone.IsDaylightSavingTime(d) Then
                d = d.AddHours(ndh)
                aTimeZoneCurrentisInDST = True
                If referenceDate >= d Then
                    d = d.AddDays(1)
                End If
            End If

            ' Makes sure the result is strictly after the reference; for example, a reference at
            ' 15:00 with no offset and no DST gives midnight, and 15:00 >= 00:00, so the result is
            ' the next midnight.
            If referenceDate >= d Then
                d = d.AddDays(1)
            End If

            'rebuild aware of DST changing 
            If Not aTimeZoneCurrentisInDST And aTimeZone.IsDaylightSavingTime(d) Then
                d = d.AddHours(ndh)
                If referenceDate >= d Then
                    d = d.AddDays(1)
                End If
            End If

            ' Rolling over may leave DST, so the earlier ndh shift is undone.
            If aTimeZoneCurrentisInDST And Not aTimeZone.IsDaylightSavingTime(d) Then
                d = d.AddHours(-1 * ndh)
            End If

        Catch ex As Exception

            ' Any parse or time-zone error falls back to the midnight that follows the reference
            ' day.
            Log("CBridgeTrader.ClosingDateTime(): The opening date could not be computed.", ex, LogLevel.Info)
            Dim d2 As Date = referenceDate.Date
            d = d2.AddDays(1)
        End Try


        Return d
    End Function


    ''' <summary>
    ''' Queries the server version through the connector and checks it
    ''' against the minimum server version
    ''' </summary>
    Private Function GetServerVersionFromServer(ByVal s$) As String
        Dim oVersionDoc As New XmlDocument
        Dim compatibleVersion As Boolean = False
        Dim ret$ = ""
        ' ret receives the connector's output argument, and that value, not the version XML, is
        ' returned on success.
        Dim versionFromServer$ = BTConnector.Version(s, ret$)
        Try
            oVersionDoc.LoadXml(versionFromServer$)
            _BridgeTraderVersion = GetNodeText(oVersionDoc, AVERSIONBYBRIDGE_TAG)

            ' An empty version leaves compatibleVersion False, which leads to the raise below.
            If Len(_BridgeTraderVersion) > 0 Then
                Dim split1$() = Split(_BridgeTraderVersion$, ".")
                Dim split2$() = Split(Me.MinimumServerVersion, ".")
                Dim ver1 As New System.Version(0, 0, 0, 0)
                Dim ver2 As New System.Version(0, 0, 0, 0)

                ' Only the first three parts are compared; a missing or non-numeric part leaves
                ' that version at 0.0.0.0.
                Try
                    ver1 = New System.Version(CInt(split1(0)), CInt(split1(1)), CInt(split1(2)), 0)
                Catch ex As Exception

                End Try
                Try

                    ver2 = New System.Version(CInt(split2(0)), CInt(split2(1)), CInt(split2(2)), 0)

                Catch ex As Exception

                End Try

                ' Compares major, then minor, then build; for example, 2.3.1 against a minimum of
                ' 2.3.0 passes on build, while 2.2.9 fails because its minor is lower.
                If ver1.Major > ver2.Major Then
                    compatibleVersion = True
                ElseIf ver1.Major <> ver2.Major Then
                ElseIf ver1.Minor > ver2.Minor Then
                    compatibleVersion = True
                ElseIf ver1.Minor <> ver2.Minor Then
                ElseIf ver1.Build >= ver2.Build Then
                    compatibleVersion = True
                End If

            End If
        Catch ex As Exception

        End Try

        If compatibleVersion Then
            Return ret
        Else
            Log("CBridgeTrader.GetServerVersionFromServer(): The Version string is incorrect", LogLevel.Info, False)
            Log("CBridgeTrader.GetServerVersionFromServer(): ret" & vbCrLf & Left(versionFromServer, 400), LogLevel.Info, True)
            ' Raising the invalid-login message makes GetHostName skip its http retry and report
            ' code 10005.
            Err.Raise(vbObjectError + 10005, MODULE_NAME, INVALID_LOGIN_OR_PASSWORD)
            Return ""
        End If

    End Function


    ''' <summary>
    ''' Loads the available locales
    ''' </summary>
    Private Sub LoadLocales(ByVal s$)
        Dim ii As Short

        Dim selectedLanguage$ = ""

        Dim oTerminal As IBridgeTraderLocale
        Dim oLocaleF As New XmlDocument
        Try
            ' An empty argument makes the locale XML come from BTConnector.Locales.
            If Len(s$) = 0 Then s$ = BTConnector.Locales
            oLocaleF.LoadXml(s$)

            Dim aLanguageItem As System.Xml.XmlNode


            ' Each child of the root element becomes one locale. If there are none,
            ' m_bridgeTraderLocales keeps its previous contents.
            For Each aLanguageItem In oLocaleF.DocumentElement.ChildNodes
                ' The first item replaces the array with a new one-element array, dropping earlier
                ' locales; each later item grows it by one.
                If ii = 0 Then
                    ReDim m_bridgeTraderLocales(0)
                Else
                    ReDim Preserve m_bridgeTraderLocales(ii)
                End If

                oTerminal = New CLocale

                oTerminal.Country = GetNodeText(aLanguageItem, COUNTRY_TAG, "")

                selectedLanguage = GetNodeText(aLanguageItem, TERMINALLANGUAGE_TAG, "")
                If selectedLanguage = "" Then
                    selectedLanguage = ""
                End If

                oTerminal.Language = selectedLanguage

                m_bridgeTraderLocales(ii) = oTerminal

                ii = CShort(ii + 1)

            Next aLanguageItem


        Catch ex As Exception
            ' A failure partway through the loop leaves the array with only the locales added
            ' before the error.
            Log("loadLocales", ex, LogLevel.Info)
        End Try
    End Sub
End Class
