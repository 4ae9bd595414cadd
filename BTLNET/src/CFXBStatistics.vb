' Collects usage statistics (session markers, events, timings, exceptions, screen and page views)
' in a locked list and turns them into a data-contract string for sending. Each Record method
' builds one CFXBStat subtype. It takes identity from the held IBridgeTrader when there is one,
' and otherwise from a CFXBStatsCache snapshot built by the second constructor. Every read or
' change of the list locks its SyncRoot, and SerializeAndClear and CopyAndClear empty the list
' inside that lock, so a stat added concurrently ends up either in the output or in the emptied
' list. After login, RefreshStatsPostLogin re-stamps queued stats with trader data and sets
' ReadyToSend.
Imports System.Runtime.Serialization
Imports BridgeTraderInterfaces

<DataContract()> _
Public Class CFXBStats
    ''' <summary>
    ''' The only data member, so the serialized form carries just this list under "stats"; the
    ''' trader, ready flag and identity snapshot never leave the process.
    ''' </summary>
    <DataMember(name:="stats")> _
    Private _stats As List(Of CFXBStat) = New List(Of CFXBStat)
    Private _trader As IBridgeTrader
    ''' <summary>
    ''' False after the trader constructor until RefreshStatsPostLogin runs; True from the start
    ''' with the identity constructor.
    ''' </summary>
    Private _readyToSend As Boolean
    ''' <summary>
    ''' Set only by the identity constructor; stays Nothing when a trader is supplied.
    ''' </summary>
    Private _identity As CFXBStatsCache = Nothing

    ''' <summary>
    ''' Read-only snapshot of client identity that stands in for a trader when stats are built
    ''' before one exists.
    ''' </summary>
    Friend Class CFXBStatsCache
        Public ReadOnly UserAgent As String
        Public ReadOnly AppName As String
        Public ReadOnly ScreenRes As String
        Public ReadOnly ColorDepth As String
        Public ReadOnly ClientID As String
        Public ReadOnly UserID As String
        Public ReadOnly Locale As String
        Public ReadOnly EventDate As Date
        Public ReadOnly AppVersion As String
        Public ReadOnly Domain As String
        Public ReadOnly AccountType As String

        ''' <summary>
        ''' ClientID is the second parameter here but the fifth in the outer constructor, so
        ''' positional calls must follow this order.
        ''' </summary>
        Public Sub New(ByVal pUserAgent As String, ByVal pClientID As String, ByVal pAppName As String, ByVal pScreenRes As String, ByVal pColorDepth As String, ByVal pUserID As String, ByVal pLocale As String, ByVal pEventDate As Date, ByVal pAppVersion As String, ByVal pDomain As String, ByVal pAccountType As String)
            UserAgent = pUserAgent
            AppName = pAppName
            ScreenRes = pScreenRes
            ColorDepth = pColorDepth
            ClientID = pClientID
            Locale = pLocale
            UserID = pUserID
            EventDate = pEventDate
            AppVersion = pAppVersion
            Domain = pDomain
            AccountType = pAccountType
        End Sub

    End Class


    ''' <summary>
    ''' With a trader, the list starts with a session-start stat followed by a heartbeat event,
    ''' queued before any caller records.
    ''' </summary>
    Public Sub New(ByRef s As IBridgeTrader)
        _trader = s
        If _trader IsNot Nothing Then
            AddStat(New CFXBStatSession(_trader, True))
            SendHeartbeat()
        End If

        _readyToSend = False
    End Sub
    Public Sub New(ByVal pUserAgent As String, ByVal pAppName As String, ByVal pScreenRes As String, ByVal pColorDepth As String, ByVal pClientID As String, ByVal pUserID As String, ByVal pLocale As String, ByVal pEventDate As Date, ByVal pAppVersion As String, ByVal pDomain As String, ByVal pAccountType As String)
        _trader = Nothing
        _identity = New CFXBStatsCache(pUserAgent, pClientID, pAppName, pScreenRes, pColorDepth, pUserID, pLocale, pEventDate, pAppVersion, pDomain, pAccountType)

        _readyToSend = True
    End Sub
    ''' <summary>
    ''' Used only by CopyAndClear under its lock; ToList copies the references into a new list, so
    ''' both containers share the same stat objects while the trader, identity and ready flag stay
    ''' unset in the copy.
    ''' </summary>
    Private Sub New(ByRef s As CFXBStats)
        _stats = s._stats.ToList
    End Sub
    Private Sub AddStat(ByVal s As CFXBStat)
        ' Every member that reads or changes _stats locks this same SyncRoot object.
        SyncLock CType(_stats, ICollection).SyncRoot
            _stats.Add(s)
        End SyncLock
    End Sub
    ''' <summary>
    ''' Returns the very list the other members lock on, not a copy; enumerate it under the same
    ''' SyncRoot while recording may still happen.
    ''' </summary>
    Public ReadOnly Property Stats As List(Of CFXBStat)
        Get
            Return _stats
        End Get
    End Property
    Public ReadOnly Property StatCount As Integer
        Get
            Dim u As Integer
            SyncLock CType(_stats, ICollection).SyncRoot
                u = _stats.Count
            End SyncLock
            Return u
        End Get
    End Property
    Public ReadOnly Property ReadyToSend As Boolean
        Get
            Return _readyToSend
        End Get
    End Property
    Public Sub RecordTiming(ByVal ScreenName As String, ByVal Category As String, ByVal Variable As String, ByVal Label As String, ByVal Time_ms As Integer)
        ' Same pattern in every Record method: the trader wins when present, and the colon-joined
        ' Exit Sub keeps the identity fallback from also adding a stat.
        If _trader IsNot Nothing Then AddStat(New CFXBStatTiming(_trader, ScreenName, Category, Variable, Label, Time_ms)) : Exit Sub
        AddStat(New CFXBStatTiming(_identity, ScreenName, Category, Variable, Label, Time_ms))
    End Sub
    Public Sub RecordException(ByVal ScreenName As String, ByVal ExMessage As String, ByVal Fatal As Boolean)
        If _trader IsNot Nothing Then AddStat(New CFXBStatException(_trader, ScreenName, ExMessage, Fatal)) : Exit Sub
        AddStat(New CFXBStatException(_identity, ScreenName, ExMessage, Fatal))
    End Sub
    Public Sub RecordScreenView(ByVal ScreenName As String, ByVal Width As Integer, ByVal Height As Integer)
        If _trader IsNot Nothing Then AddStat(New CFXBStatScreenView(_trader, ScreenName, Width, Height)) : Exit Sub
        AddStat(New CFXBStatScreenView(_identity, ScreenName, Width, Height))
    End Sub
    Public Sub RecordEvent(ByVal ScreenName As String, ByVal Category As String, ByVal Action As String, ByVal Label As String, ByVal Value As Integer)
        If _trader IsNot Nothing Then AddStat(New CFXBStatEvent(_trader, ScreenName, Category, Action, Label, Value)) : Exit Sub
        AddStat(New CFXBStatEvent(_identity, ScreenName, Category, Action, Label, Value))
    End Sub
    Public Sub RecordPageView(ByVal locationPath As String, ByVal ScreenName As String)
        If _trader IsNot Nothing Then AddStat(New CFXBStatPageView(_trader, locationPath, ScreenName)) : Exit Sub
        AddStat(New CFXBStatPageView(_identity, locationPath, ScreenName))
    End Sub
    Public Sub SendHeartbeat()
        ' Category is the trader's AppName, Action is "AppState" and Label is "Heartbeat"; the
        ' cast requires the held trader to be a CBridgeTrader.
        RecordEvent("", CType(_trader, CBridgeTrader).AppName, "AppState", "Heartbeat", 1)
    End Sub
    Public Function SerializeAndClear(ByVal sessionEnd As Boolean) As String
        SyncLock CType(_stats, ICollection).SyncRoot
            If sessionEnd Then
                ' Appended inside the same lock as serialization, so the end-of-session marker is
                ' the last stat in the returned string.
                If _trader IsNot Nothing Then _stats.Add(New CFXBStatSession(_trader, False)) Else _stats.Add(New CFXBStatSession(_identity, False))
            End If

            Return SerializeCore(True)
        End SyncLock
    End Function
    Public Function CopyAndClear() As CFXBStats
        SyncLock CType(_stats, ICollection).SyncRoot
            ' The copy is taken before Clear, under one lock, so no stat can slip in between.
            Dim v = New CFXBStats(Me)

            _stats.Clear()

            Return v
        End SyncLock
    End Function
    Public Function Serialize() As String
        SyncLock CType(_stats, ICollection).SyncRoot
            Return SerializeCore(False)
        End SyncLock
    End Function
    Private Function SerializeCore(ByVal clearStats As Boolean) As String
        ' The list holds subclasses of CFXBStat, so the stat types are passed as known types;
        ' otherwise the data-contract serializer cannot write the derived objects.
        Dim st = modBridgeTraderHelper.SerializeWithKnownTypes(Me, GetType(CFXBStats), modBridgeTraderHelper.GetStatTypes(), True)
        ' Clearing after the string is built leaves the output complete while the list is emptied;
        ' callers hold the lock.
        If clearStats Then _stats.Clear()
        Return st
    End Function
    Public Shared Function Deserialize(ByVal str As String) As CFXBStats
        ' Uses the same known-type list as serialization so the derived stats round-trip; the
        ' result carries only the stat list.
        Return CType(modBridgeTraderHelper.DeserializeDataContract(str, GetType(CFXBStats), modBridgeTraderHelper.GetStatTypes()), CFXBStats)
    End Function
    Public Sub RefreshStatsPostLogin()
        SyncLock CType(_stats, ICollection).SyncRoot
            ' _readyToSend is overwritten on each pass, so it ends as the last stat's
            ' ResetPostLogin result, for example True, True, False gives False; an empty list
            ' leaves it unchanged.
            For Each st In _stats
                _readyToSend = st.ResetPostLogin(_trader)
                If _readyToSend Then
                    If TypeOf st Is CFXBStatEvent Then
                        ' Matches heartbeat events, whose Action is "AppState", and replaces their
                        ' Category with the trader's current AppName.
                        If CType(st, CFXBStatEvent).Action = "AppState" Then
                            CType(st, CFXBStatEvent).Category = CType(_trader, CBridgeTrader).AppName
                        End If
                    End If
                End If
            Next
        End SyncLock
    End Sub
End Class

<DataContract()> _
Public Class CFXBStatScreenView
    Inherits CFXBStat

    <DataMember(Name:="vp")> Public WindowSize As String

    Public Sub New(ByRef s As IBridgeTrader, ByVal pScreenName As String, ByVal pWidth As Integer, ByVal pHeight As Integer)
        MyBase.New(s, pScreenName)
        ScreenName = pScreenName
        ' Only set when both sides are positive, e.g. 1024 and 768 give "1024x768"; a zero or
        ' negative side leaves WindowSize Nothing.
        If pWidth > 0 And pHeight > 0 Then WindowSize = CStr(pWidth) & "x" & CStr(pHeight)
    End Sub
    Friend Sub New(ByRef s As CFXBStats.CFXBStatsCache, ByVal pScreenName As String, ByVal pWidth As Integer, ByVal pHeight As Integer)
        MyBase.New(s, pScreenName)
        ScreenName = pScreenName
        If pWidth > 0 And pHeight > 0 Then WindowSize = CStr(pWidth) & "x" & CStr(pHeight)
    End Sub
End Class

<DataContract()> _
Public Class CFXBStatSession
    Inherits CFXBStat

    ''' <summary>
    ''' Distinguishes start from end markers; SerializeAndClear passes False and the trader
    ''' constructor passes True.
    ''' </summary>
    <DataMember(Name:="sessstart")> Public isSessionStart As Boolean

    Public Sub New(ByRef s As IBridgeTrader, ByVal pIsSessionStart As Boolean)
        ' The screen name is fixed per constructor, not per flag, so isSessionStart is what tells
        ' start from end.
        MyBase.New(s, "start_session")
        isSessionStart = pIsSessionStart
    End Sub
    Friend Sub New(ByRef s As CFXBStats.CFXBStatsCache, ByVal pIsSessionStart As Boolean)
        MyBase.New(s, "end_session")
        isSessionStart = pIsSessionStart
    End Sub
End Class

<DataContract()> _
Public Class CFXBStatTiming
    Inherits CFXBStat

    ''' <summary>
    ''' The short data-member names are the keys written to the serialized output.
    ''' </summary>
    <DataMember(Name:="utc")> Public Category As String
    <DataMember(Name:="utv")> Public Variable As String
    <DataMember(Name:="utt")> Public Time_ms As Integer
    <DataMember(Name:="utl")> Public Label As String

    Public Sub New(ByRef s As IBridgeTrader, ByVal pScreenName As String, ByVal pCategory As String, ByVal pVariable As String, ByVal pLabel As String, ByVal pTime_ms As Integer)
        MyBase.New(s, pScreenName)
        Category = pCategory
        Variable = pVariable
        Label = pLabel
        Time_ms = pTime_ms
    End Sub
    Friend Sub New(ByRef s As CFXBStats.CFXBStatsCache, ByVal pScreenName As String, ByVal pCategory As String, ByVal pVariable As String, ByVal pLabel As String, ByVal pTime_ms As Integer)
        MyBase.New(s, pScreenName)
        Category = pCategory
        Variable = pVariable
        Label = pLabel
        Time_ms = pTime_ms
    End Sub
End Class

<DataContract()> _
Public Class CFXBStatPageView
    Inherits CFXBStat

    ''' <summary>
    ''' Serialized under "dp"; the screen name goes to the base class.
    ''' </summary>
    <DataMember(Name:="dp")> Public LocationPath As String

    Public Sub New(ByRef s As IBridgeTrader, ByVal pLocationPath As String, ByVal pScreenName As String)
        MyBase.New(s, pScreenName)
        LocationPath = pLocationPath
    End Sub
    Friend Sub New(ByRef s As CFXBStats.CFXBStatsCache, ByVal pLocationPath As String, ByVal pScreenName As String)
        MyBase.New(s, pScreenName)
        LocationPath = pLocationPath
    End Sub
End Class
