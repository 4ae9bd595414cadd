' Defines analytics records that DataContract serializes under short member names such as ua, dt
' and cid. CFXBStat gathers the common fields in one of two ways: from a live IBridgeTrader, which
' must be a CBridgeTrader, plus the local screen, or by copying them from a
' CFXBStats.CFXBStatsCache. CFXBStatEvent and CFXBStatException add event and exception fields and
' mirror both constructors. DoResetPostLogin fills the user-dependent fields and the event time.
' ResetPostLogin lets callers run it again to refresh those fields and move a locally timed event
' onto the server clock.
Imports System.Runtime.Serialization
Imports System.Windows.Forms
Imports BridgeTraderInterfaces

<DataContract()> Public MustInherit Class CFXBStat
    <DataMember(Name:="ua")>
    Public UserAgent As String
    <DataMember(Name:="dt")>
    Public EventDate As Date
    <DataMember(Name:="appname")>
    Public AppName As String
    <DataMember(Name:="sr")>
    Public ScreenRes As String
    <DataMember(Name:="sd")>
    Public ColorDepth As String
    <DataMember(Name:="cid")>
    Public ClientID As String
    <DataMember(Name:="uid")>
    Public UserID As String
    <DataMember(Name:="ul")>
    Public Locale As String
    <DataMember(Name:="av")>
    Public AppVersion As String
    <DataMember(Name:="dh")>
    Public Domain As String
    <DataMember(Name:="cd")>
    Public ScreenName As String
    <DataMember(Name:="accttype")>
    Public AccountType As String
    ''' <summary>
    ''' Builds the record from live state; the casts to CBridgeTrader throw InvalidCastException for
    ''' any other IBridgeTrader implementation. EventDate is cleared first so DoResetPostLogin
    ''' treats this as the first stamping.
    ''' </summary>
    Sub New(ByRef s As IBridgeTrader, ByVal screenName As String)
        Me.EventDate = Nothing
        ' A 32 bits-per-pixel screen gives "32-bit", and a 1920 by 1080 primary monitor gives
        ' "1920x1080" below.
        Me.ColorDepth = My.Computer.Screen.BitsPerPixel.ToString & "-bit"
        Me.ClientID = CType(s, CBridgeTrader).ClientID
        Me.AppVersion = CType(s, CBridgeTrader).ExeVersion.ToString
        Me.UserAgent = CType(s, CBridgeTrader).GetUserAgent
        Me.ScreenRes = SystemInformation.PrimaryMonitorSize.Width & "x" & SystemInformation.PrimaryMonitorSize.Height
        Me.ScreenName = screenName
        DoResetPostLogin(s)
    End Sub
    ''' <summary>
    ''' Copies every field from the cache without contacting the trader, so mEventDateIsLocal stays
    ''' False and a later ResetPostLogin will not shift the copied date.
    ''' </summary>
    Friend Sub New(ByRef s As CFXBStats.CFXBStatsCache, ByVal screenName As String)
        Me.AppVersion = s.AppVersion
        Me.AppName = s.AppName
        Me.ClientID = s.ClientID
        Me.ColorDepth = s.ColorDepth
        Me.Domain = s.Domain
        Me.EventDate = s.EventDate
        Me.Locale = s.locale
        Me.ScreenRes = s.ScreenRes
        Me.UserAgent = s.UserAgent
        Me.UserID = s.UserID
        Me.ScreenName = screenName
        Me.AccountType = s.AccountType
    End Sub

    ''' <summary>
    ''' True while EventDate came from the local UTC clock because server time could not be read.
    ''' </summary>
    Private mEventDateIsLocal As Boolean
    ''' <summary>
    ''' Returns True only when server time was read and AppName is non-empty.
    ''' </summary>
    Private Function DoResetPostLogin(ByRef s As IBridgeTrader) As Boolean
        Dim success As Boolean = False
        Dim st As Date
        Dim diff As Double
        Me.AppName = CType(s, CBridgeTrader).AppName
        Try
            st = s.ServerDateTime()
            ' diff is server time minus local UTC in milliseconds, so a server 1500 ms ahead gives
            ' 1500. Any exception in this block, including one from the AppName check, clears st
            ' and leaves success False.
            diff = st.Subtract(DateTime.UtcNow).TotalMilliseconds
            If Me.AppName.Length > 0 Then
                success = True
            End If
        Catch
            st = Nothing
        End Try
        ' A Date equal to Nothing is Date.MinValue, so this branch marks the first stamping; st >
        ' Nothing likewise tests that server time was obtained.
        If Me.EventDate = Nothing Then
            If st > Nothing Then
                Me.EventDate = st
            Else
                Me.EventDate = DateTime.UtcNow
                Me.mEventDateIsLocal = True
            End If
        ElseIf Me.mEventDateIsLocal Then
            Me.EventDate = Me.EventDate.AddMilliseconds(diff)
            Me.mEventDateIsLocal = False
        End If
        Me.UserID = s.UserID
        ' Joins language and country with an underscore, so en and US give en_US.
        Me.Locale = String.Format("{0}_{1}", s.CurrentLocale.Language, s.CurrentLocale.Country)
        Me.Domain = s.SiteURL
        ' AccountType is built by appending: a demo or no-bank prefix, a suffix for the person
        ' type (types not listed add none), then the level separator and PersonLevel. A demo
        ' trader at level 2 therefore ends with the trader suffix, the separator and 2.
        If s.IsDemo Then
            Me.AccountType = CFXBStats.ACCOUNT_TYPE_DEMO
        Else
            Me.AccountType = CFXBStats.ACCOUNT_TYPE_NO_BANK
        End If
        Select Case s.PersonType
            Case BridgeTraderPersonTypes.Trader
                Me.AccountType &= CFXBStats.ACCOUNT_TYPE_TRADER
            Case BridgeTraderPersonTypes.Dealer
                Me.AccountType &= CFXBStats.ACCOUNT_TYPE_DEALER
            Case BridgeTraderPersonTypes.Customer
                Me.AccountType &= CFXBStats.ACCOUNT_TYPE_DEALER_BROKER_CLIENT
            Case BridgeTraderPersonTypes.Brokerage
                Me.AccountType &= CFXBStats.ACCOUNT_TYPE_BROKERAGE
            Case BridgeTraderPersonTypes.BrokerCustomer
                Me.AccountType &= CFXBStats.ACCOUNT_TYPE_BROKER_CLIENT
            Case BridgeTraderPersonTypes.Institution
                Me.AccountType &= CFXBStats.ACCOUNT_TYPE_INSTITUTIONAL
        End Select
        Me.AccountType &= CFXBStats.ACCOUNT_TYPE_LEVEL_SEPARATOR & s.PersonLevel
        Return success
    End Function
    ''' <summary>
    ''' Re-runs DoResetPostLogin so UserID, Locale, Domain and AccountType reflect the current
    ''' session and a locally stamped EventDate is corrected.
    ''' </summary>
    Public Function ResetPostLogin(ByRef bt As IBridgeTrader) As Boolean
        Return DoResetPostLogin(bt)
    End Function
End Class

''' <summary>
''' Event record adding category, action, label and value; both constructors leave the common fields
''' to CFXBStat.
''' </summary>
<DataContract()> Public Class CFXBStatEvent
    Inherits CFXBStat

    <DataMember(Name:="ec")>
    Public Category As String
    <DataMember(Name:="ea")>
    Public Action As String
    <DataMember(Name:="el")>
    Public Label As String
    <DataMember(Name:="ev")>
    Public Value As Integer
    Sub New(ByRef s As IBridgeTrader, ByVal screenName As String, ByVal category As String, ByVal action As String, ByVal l As String, ByVal v As Integer)
        MyBase.New(s, screenName)
        Me.Category = category
        Me.Action = action
        Me.Label = l
        Me.Value = v
    End Sub
    Friend Sub New(ByRef s As CFXBStats.CFXBStatsCache, ByVal screenName As String, ByVal category As String, ByVal action As String, ByVal l As String, ByVal v As Integer)
        MyBase.New(s, screenName)
        Me.Category = category
        Me.Action = action
        Me.Label = l
        Me.Value = v
    End Sub
End Class

''' <summary>
''' Exception record carrying an exception description and whether it was fatal; its constructors
''' mirror CFXBStatEvent's.
''' </summary>
<DataContract()> Public Class CFXBStatException
    Inherits CFXBStat

    <DataMember(Name:="ex")>
    Public Exception As String
    <DataMember(Name:="fatal")> Public IsFatal As Boolean
    Sub New(ByRef s As IBridgeTrader, ByVal screenName As String, ByVal e As String, ByVal fatal As Boolean)
        MyBase.New(s, screenName)
        Me.Exception = e
        Me.IsFatal = fatal
    End Sub
    Friend Sub New(ByRef s As CFXBStats.CFXBStatsCache, ByVal screenName As String, ByVal e As String, ByVal fatal As Boolean)
        MyBase.New(s, screenName)
        Me.Exception = e
        Me.IsFatal = fatal
    End Sub
End Class
