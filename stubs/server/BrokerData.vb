' Stands in for the broker's back end, which cannot be had: its persons and sessions, report list,
' tabs, locales, positions and balances, read from data/broker and kept while the server runs.

''' <summary>A session the server issued at login: its person and what its client attached.</summary>
Public Class BrokerSession
    Public ReadOnly ID As String
    Public ReadOnly Person As XElement
    Public LastUsed As Date = Date.UtcNow
    Public Callback As IFxBClientCallback
    Public DealFlow As Hashtable

    Public Sub New(ByVal id As String, ByVal person As XElement)
        Me.ID = id
        Me.Person = person
    End Sub

    Public ReadOnly Property Number As String
        Get
            Return Person.@number
        End Get
    End Property
End Class

''' <summary>
''' The broker's data: site (site.xml), persons (persons.xml), report list (reports.xml) and
''' positions (positions.xml) from data/broker, the symbols and moving prices of the price service's
''' data, and the live sessions. Every read and change holds the object's lock.
''' </summary>
Public Class BrokerData
    Public Shared ReadOnly English As CultureInfo = CultureInfo.GetCultureInfo("en-US")

    Public ReadOnly Site As XElement
    Public ReadOnly Persons As XElement
    Public ReadOnly Reports As XElement
    Public ReadOnly Positions As XElement
    Public ReadOnly Market As PricesServiceMarket
    Public ReadOnly Symbols As ISymbolCollection
    Public ReadOnly PricesPort As Integer
    ''' <summary>One line per usage statistic the clients reported.</summary>
    Public ReadOnly Stats As New List(Of String)
    Private ReadOnly _sessions As New Dictionary(Of String, BrokerSession)

    Public Sub New(ByVal dataFolder As String, ByVal pricesPort As Integer, ByVal market As PricesServiceMarket)
        Dim folder As String = Path.Combine(dataFolder, "broker")
        Site = XElement.Load(Path.Combine(folder, "site.xml"))
        Persons = XElement.Load(Path.Combine(folder, "persons.xml"))
        Reports = XElement.Load(Path.Combine(folder, "reports.xml"))
        Positions = XElement.Load(Path.Combine(folder, "positions.xml"))
        Me.Market = market
        Symbols = Market.Symbols
        Me.PricesPort = pricesPort
    End Sub

#Region "Persons and sessions"
    Public Function Person(ByVal number As String) As XElement
        Return Persons.<person>.FirstOrDefault(Function(p) p.@number = number)
    End Function

    Public Shared Function PersonType(ByVal p As XElement) As Integer
        Return CInt(p.@type)
    End Function

    ''' <summary>A dealer sees every person, an office itself and its customers, anyone else itself.</summary>
    Public Function CanSee(ByVal viewer As XElement, ByVal number As String) As Boolean
        Dim p As XElement = Person(number)
        If p Is Nothing Then Return False
        Select Case PersonType(viewer)
            Case 0 : Return True
            Case 2 : Return p Is viewer OrElse p.<office_number>.Value = viewer.@number
            Case Else : Return p Is viewer
        End Select
    End Function

    ''' <summary>The accounts a person number stands for: every customer for a dealer, an office's customers, else itself.</summary>
    Public Function AccountsOf(ByVal number As String) As List(Of String)
        Dim p As XElement = Person(number)
        If p Is Nothing Then Return New List(Of String)
        Select Case PersonType(p)
            Case 0 : Return Persons.<person>.Where(Function(c) PersonType(c) = 1).Select(Function(c) c.@number).ToList()
            Case 2 : Return Persons.<person>.Where(Function(c) PersonType(c) = 1 AndAlso c.<office_number>.Value = number).Select(Function(c) c.@number).ToList()
            Case Else : Return New List(Of String) From {number}
        End Select
    End Function

    ''' <summary>Whether the element's types attribute lists the person's type.</summary>
    Public Shared Function Sees(ByVal e As XElement, ByVal p As XElement) As Boolean
        Return e.@types.Split(","c).Contains(p.@type)
    End Function

    ''' <summary>The element's name in the language, else its first name.</summary>
    Public Shared Function Text(ByVal e As XElement, ByVal language As String) As String
        Dim name As XElement = e.<name>.FirstOrDefault(Function(n) n.@lang = language)
        Return If(name, e.<name>.First()).Value
    End Function

    ''' <summary>A new session for the user whose password matches; Nothing when none does.</summary>
    Public Function Login(ByVal user As String, ByVal password As String) As BrokerSession
        SyncLock Me
            Dim p As XElement = Persons.<person>.FirstOrDefault(Function(x) x.@user = user AndAlso x.@password = password)
            If p Is Nothing OrElse String.IsNullOrEmpty(user) Then Return Nothing
            Dim s As New BrokerSession("S" & Guid.NewGuid().ToString("N").Substring(0, 15).ToUpperInvariant(), p)
            _sessions(s.ID) = s
            FxBChannel.RegisterSession(s.ID)
            Return s
        End SyncLock
    End Function

    ''' <summary>The live session of the id; Nothing when unknown, logged off or idle longer than the site allows.</summary>
    Public Function Session(ByVal id As String) As BrokerSession
        SyncLock Me
            Dim s As BrokerSession = Nothing
            If id Is Nothing OrElse Not _sessions.TryGetValue(id, s) Then Return Nothing
            If Date.UtcNow.Subtract(s.LastUsed).TotalMinutes > CDbl(Site.@session_minutes) Then
                _sessions.Remove(id)
                Return Nothing
            End If
            s.LastUsed = Date.UtcNow
            Return s
        End SyncLock
    End Function

    ''' <summary>The session of the id; an unknown or expired one is refused.</summary>
    Public Function LiveSession(ByVal id As String) As BrokerSession
        Dim s As BrokerSession = Session(id)
        If s Is Nothing Then Throw New UnauthorizedAccessException("The session has expired.")
        Return s
    End Function

    Public Sub Logoff(ByVal id As String)
        SyncLock Me
            _sessions.Remove(id)
        End SyncLock
    End Sub

    Public Function LiveSessions() As List(Of BrokerSession)
        SyncLock Me
            Return _sessions.Values.ToList()
        End SyncLock
    End Function
#End Region

#Region "Login, tabs, locales, reports and person answers"
    ''' <summary>The element or attribute name in an XPath constant such as "//user_id" or "@person_type".</summary>
    Public Shared Function Tag(ByVal constant As String) As String
        Return constant.TrimStart("/"c, "@"c)
    End Function

    ''' <summary>
    ''' The login answer's user info: ids, the site address the client reached, the price service
    ''' on this machine, the site's settings and the person's own.
    ''' </summary>
    Public Function UserInfo(ByVal s As BrokerSession, ByVal siteUrl As String) As XElement
        Dim pricing As XElement = Site.<pricing>.First()
        Return New XElement("user_info",
                            New XElement(Tag(BTUSERID), s.Number),
                            New XElement(Tag(BTSESSIONID), s.ID),
                            New XElement(Tag(BTURL), siteUrl),
                            New XElement(Tag(SITENAME), Site.@name),
                            New XElement(Tag(PRICINGSERVER), pricing.@host),
                            New XElement(Tag(PRICINGSERVERPORT), PricesPort),
                            New XElement(Tag(PRICINGSERVER0), pricing.@host0),
                            New XElement(Tag(PRICINGSERVER0PORT), PricesPort),
                            Site.<settings>.Elements(),
                            s.Person.<user_info>.Elements())
    End Function

    ''' <summary>The tabs the person's type may open, each with its page, and the remoting notify port.</summary>
    Public Function TabPrivs(ByVal p As XElement, ByVal language As String) As XElement
        Return <tabs>
                   <%= From t In Site.<tabs>.<tab> Where Sees(t, p)
                       Select <tab><id><%= t.@id %></id><name><%= Text(t, language) %></name><menu_url>/tabs/<%= t.@id %></menu_url></tab> %>
                   <%= New XElement(Tag(NODE_NOTIFY_PORT), Site.@notify_port) %>
               </tabs>
    End Function

    Public Function Locales() As XElement
        Return <locales><%= From l In Site.<locales>.<locale> Select <locale><%= New XElement(COUNTRY_TAG, l.@country) %><%= New XElement(TERMINALLANGUAGE_TAG, l.@language) %></locale> %></locales>
    End Function

    ''' <summary>The reports of the groups the person's type sees, named in the language.</summary>
    Public Function ReportList(ByVal p As XElement, ByVal language As String) As XElement
        Return <reports>
                   <%= From g In Reports.<group> Where Sees(g, p) From r In g.<report>
                       Select New XElement("report", New XAttribute(AttrReportGroup, g.@id), New XAttribute(AttrReportGroupName, Text(g, language)), New XAttribute(AttrReportID, r.@id),
                                           New XElement(XML_NODE_REPORT_ID, r.@id), New XElement(XML_NODE_REPORT_NAME, Text(r, language)),
                                           r.Elements().Where(Function(e) e.Name <> XML_NODE_REPORT_NAME)) %>
               </reports>
    End Function

    ''' <summary>The person record: type and level as attributes, then its elements.</summary>
    Public Function PersonRecord(ByVal number As String) As XElement
        Dim p As XElement = Person(number)
        Return New XElement("person", New XAttribute(Tag(NAME_ATTRIBUTE_PERSONTYPE), p.@type), New XAttribute(Tag(NAME_ATTRIBUTE_PERSONLEVEL), p.@level),
                            New XElement(NAME_PERSONNUMBER, number), p.Elements().Where(Function(e) e.Name <> "user_info"))
    End Function
#End Region

#Region "Prices"
    ''' <summary>The symbol of the code or long name, or Nothing.</summary>
    Public Function Symbol(ByVal code As String) As ISymbol
        Return If(String.IsNullOrEmpty(code), Nothing, Symbols(code))
    End Function

    ''' <summary>Bid and ask of one currency in another at the time, from the price service's data.</summary>
    Public Function Quote(ByVal fromCurrency As String, ByVal toCurrency As String, ByVal time As Date) As Double()
        Return Market.Rate(fromCurrency, toCurrency, time)
    End Function

    Public Function Quote(ByVal sym As ISymbol) As Double()
        Return Quote(sym.CCY1, sym.CCY2, Date.UtcNow)
    End Function

    ''' <summary>An amount in a currency, in the person's base currency at the middle rate.</summary>
    Public Function InBase(ByVal amount As Double, ByVal currency As String, ByVal p As XElement) As Double
        Dim q As Double() = Quote(currency, p.<user_info>.<account>.<base_currency>.Value, Date.UtcNow)
        Return amount * (q(0) + q(1)) / 2
    End Function
#End Region

#Region "Positions"
    Public Shared Function Number(ByVal row As XElement, ByVal name As String) As Double
        Dim e As XElement = row.Element(name)
        If e Is Nothing OrElse e.Value = "" Then Return 0
        Return Double.Parse(e.Value, CultureInfo.InvariantCulture)
    End Function

    Public Shared Function RowDate(ByVal row As XElement, Optional ByVal name As String = "orderDateStr") As Date
        Return Date.Parse(row.Element(name).Value, English)
    End Function

    Public Shared Function DateText(ByVal d As Date) As String
        Return d.ToString(English)
    End Function

    Private Shared Function InAccounts(ByVal row As XElement, ByVal accounts As ICollection(Of String)) As Boolean
        Return accounts.Contains(row.<AccountNumber>.Value)
    End Function

    ''' <summary>
    ''' The rows open at the time: filled positions with what was still open then (closes after it
    ''' added back) and pending orders placed before it and not cancelled by then.
    ''' </summary>
    Public Function OpenRows(ByVal accounts As ICollection(Of String), ByVal until As Date) As List(Of XElement)
        Dim rows As New List(Of XElement)
        For Each row As XElement In Positions.<row>
            If row.<openind>.Value <> "1" OrElse Not InAccounts(row, accounts) OrElse RowDate(row) >= until Then Continue For
            Dim state As String = row.<processedind>.Value
            If state = "3" AndAlso RowDate(row, "cancelled_on") < until Then Continue For
            Dim quantity As Double = Number(row, "Quantity")
            If state = "2" Then
                quantity += Positions.<row>.Where(Function(c) c.<openind>.Value = "2" AndAlso c.<PositionNumber>.Value = row.<PositionNumber>.Value AndAlso RowDate(c) >= until).Sum(Function(c) Number(c, "Quantity"))
            End If
            If quantity <= 0 Then Continue For
            Dim copy As New XElement(row)
            copy.SetElementValue("Quantity", quantity)
            rows.Add(copy)
        Next
        Return rows
    End Function

    ''' <summary>The closing rows and the cancelled orders of the period.</summary>
    Public Function ClosedRows(ByVal accounts As ICollection(Of String), ByVal from As Date, ByVal until As Date) As List(Of XElement)
        Return Positions.<row>.Where(Function(r) InAccounts(r, accounts) AndAlso
                                         ((r.<openind>.Value = "2" AndAlso RowDate(r) >= from AndAlso RowDate(r) < until) OrElse
                                          (r.<processedind>.Value = "3" AndAlso RowDate(r, "cancelled_on") >= from AndAlso RowDate(r, "cancelled_on") < until))).ToList()
    End Function

    ''' <summary>The margin a filled open spot row holds: its value in the base currency times the person's minimum margin percent.</summary>
    Public Function Margin(ByVal row As XElement, ByVal p As XElement) As Double
        If row.<txn_type>.Value <> "0" OrElse row.<processedind>.Value <> "2" Then Return 0
        Dim sym As ISymbol = Symbol(row.<Product>.Value)
        Dim percent As Double = Number(p.<user_info>.<account>.First(), "margin_percent_minimum")
        Return InBase(Number(row, "Quantity") * Number(row, "ContractSize"), sym.CCY1, p) * percent / 100
    End Function

    ''' <summary>The rows with each account's figures (demo flag, multiplier, margin, credit line, balance) on its first row.</summary>
    Public Function WithBalances(ByVal rows As List(Of XElement)) As List(Of XElement)
        Dim seen As New HashSet(Of String)
        For Each row As XElement In rows
            Dim account As String = row.<AccountNumber>.Value
            If Not seen.Add(account) Then Continue For
            Dim p As XElement = Person(account)
            row.Add(<isDemoInt><%= If(p.<user_info>.<account>.<is_demo>.Value = "true", 1, 0) %></isDemoInt>,
                    <multiplierStr>1</multiplierStr>,
                    <TotalInitialMargin><%= OpenRows({account}, Date.MaxValue).Sum(Function(r) Margin(r, p)) %></TotalInitialMargin>,
                    <CreditLine><%= p.@credit_line %></CreditLine>,
                    <EndBalance><%= p.@balance %></EndBalance>)
        Next
        Return rows
    End Function

    ''' <summary>
    ''' The report rows of pc_GetOpenPositions (open at the day's end) or pc_GetClosedPositions
    ''' (closed or cancelled on the day) for the accounts the person number stands for; an error
    ''' when the session's person may not see them or the report is unknown.
    ''' </summary>
    Public Function QueryResults(ByVal s As BrokerSession, ByVal reportName As String, ByVal personNumber As String, ByVal day As Date) As String
        SyncLock Me
            If Not CanSee(s.Person, personNumber) Then Return <queryresults><Error>Person <%= personNumber %> is not available to this session</Error></queryresults>.ToString()
            Dim rows As List(Of XElement)
            Select Case reportName
                Case "pc_GetOpenPositions" : rows = OpenRows(AccountsOf(personNumber), day.Date.AddDays(1))
                Case "pc_GetClosedPositions" : rows = ClosedRows(AccountsOf(personNumber), day.Date, day.Date.AddDays(1))
                Case Else : Return <queryresults><Error>Unknown report <%= reportName %></Error></queryresults>.ToString()
            End Select
            Return <queryresults><%= WithBalances(rows) %></queryresults>.ToString()
        End SyncLock
    End Function
#End Region

End Class
