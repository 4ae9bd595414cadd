' Stands in for the broker's back end, which cannot be had: the report, back-office tab and chart
' station pages its web site renders from its data.

''' <summary>Plain HTML pages, each rendered from the data for exactly what the request asks.</summary>
Public Class BrokerPages
    Private ReadOnly _data As BrokerData
    Private ReadOnly _desk As BrokerDesk

    Public Sub New(ByVal data As BrokerData, ByVal desk As BrokerDesk)
        _data = data
        _desk = desk
    End Sub

    Private Shared Function Html(ByVal title As String, ByVal ParamArray content As Object()) As String
        Return <html><head><title><%= title %></title></head><body><h1><%= title %></h1><%= content %></body></html>.ToString(SaveOptions.DisableFormatting)
    End Function

    Private Shared Function Table(ByVal headers As String(), ByVal rows As IEnumerable(Of String())) As XElement
        Return <table border="1">
                   <tr><%= From h In headers Select <th><%= h %></th> %></tr>
                   <%= From r In rows Select <tr><%= From c In r Select <td><%= c %></td> %></tr> %>
               </table>
    End Function

    Private Shared Function Arg(ByVal args As NameValueCollection, ByVal delimiter As String) As String
        Return If(args(BrokerHttp.Name(delimiter)), "")
    End Function

    Private Function FullName(ByVal number As String) As String
        Dim p As XElement = _data.Person(number)
        Return If(p Is Nothing, "", p.<first_name>.Value & " " & p.<last_name>.Value)
    End Function

    Private Function Money(ByVal value As Double) As String
        Return value.ToString("N2", BrokerData.English)
    End Function

    ''' <summary>
    ''' A report page: the report of the id among those the session's person sees, when the servlet
    ''' asked is its own and it offers the coverage type, for the person asked (when the report needs
    ''' one) and the period the coverage type (DTD, MTD, YTD or ITD) ends with the date (yyyyMMdd).
    ''' </summary>
    Public Function Report(ByVal servlet As String, ByVal args As NameValueCollection, ByVal language As String) As String
        Dim s As BrokerSession = _data.Session(Arg(args, DELIMIT_SESSION_ID))
        If s Is Nothing Then Return BrokerHttp.ErrorPage("The session has expired.")
        _desk.FillReachedOrders()
        SyncLock _data
            Dim found As XElement = (From g In _data.Reports.<group> Where BrokerData.Sees(g, s.Person) From r In g.<report> Where r.@id = Arg(args, DELIMIT_ID) Select r).FirstOrDefault()
            If found Is Nothing OrElse Not String.Equals(found.<servlet_target>.Value, servlet, StringComparison.OrdinalIgnoreCase) Then Return BrokerHttp.ErrorPage("Unknown report " & Arg(args, DELIMIT_ID) & " for " & servlet)
            Dim type As String = Arg(args, DELIMIT_REPORT_TYPE).ToUpperInvariant()
            Dim coverage As XElement = found.Element(type.ToLowerInvariant() & "_coverage")
            If coverage Is Nothing OrElse coverage.Value <> XML_TRUE Then Return BrokerHttp.ErrorPage("The report does not offer the coverage " & type)
            Dim day As Date
            If Not Date.TryParseExact(Arg(args, DELIMIT_DATE_REQUESTED), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, day) Then Return BrokerHttp.ErrorPage("Invalid date")
            Dim until As Date = day.AddDays(1)
            Dim periodStart As Date = If(type = "MTD", New Date(day.Year, day.Month, 1), If(type = "YTD", New Date(day.Year, 1, 1), If(type = "ITD", Date.MinValue, day)))
            Dim person As String = Arg(args, DELIMIT_PERSON_NUMBER)
            Dim needsPerson As Boolean = {"positions", "balance", "customers"}.Contains(servlet.ToLowerInvariant())
            If needsPerson AndAlso person = "" Then Return BrokerHttp.ErrorPage("A person number is required.")
            If needsPerson AndAlso Not _data.CanSee(s.Person, person) Then Return BrokerHttp.ErrorPage("Person " & person & " is not available to this session.")
            Dim period As String = If(type = "DTD", "", periodStart.ToString("d MMMM yyyy", BrokerData.English) & " to ") & day.ToString("d MMMM yyyy", BrokerData.English)
            Dim heading As XElement = <p><%= If(needsPerson, "Person " & person & " " & FullName(person) & ", ", "") & type & " " & period %></p>
            Dim accounts As List(Of String) = _data.AccountsOf(person)
            Dim content As XElement
            Select Case servlet.ToLowerInvariant() & "/" & found.<tag>.Value
                Case "positions/open"
                    content = Table({"Account", "Order", "Product", "Side", "Quantity", "Price", "Status", "Date"},
                                    From r In _data.OpenRows(accounts, until)
                                    Select {r.<AccountNumber>.Value, r.<OrderNumber>.Value, Product(r), Side(r), r.<Quantity>.Value,
                                            If(r.<processedind>.Value = "0", r.<reqPriceStr>.Value, r.<Filled>.Value), If(r.<processedind>.Value = "0", "Waiting", "Filled"), r.<orderDateStr>.Value})
                Case "positions/closed"
                    content = Table({"Account", "Order", "Position", "Product", "Side", "Quantity", "Open price", "Close price", "Status", "Date"},
                                    From r In _data.ClosedRows(accounts, periodStart, until)
                                    Select {r.<AccountNumber>.Value, r.<OrderNumber>.Value, r.<PositionNumber>.Value, Product(r), Side(r), r.<Quantity>.Value,
                                            If(r.<OpenFilled>.Value, r.<reqPriceStr>.Value), r.<Filled>.Value, If(r.<openind>.Value = "2", "Closed", "Cancelled"),
                                            If(r.<openind>.Value = "2", r.<orderDateStr>.Value, r.<cancelled_on>.Value)})
                Case "balance/"
                    content = Table({"Account", "Name", "Currency", "Balance", "Credit line", "Margin", "Open positions"},
                                    From a In accounts Let p = _data.Person(a), rows = _data.OpenRows({a}, Date.MaxValue)
                                    Select {a, FullName(a), p.<user_info>.<account>.<base_currency>.Value, Money(CDbl(p.@balance)), Money(CDbl(p.@credit_line)),
                                            Money(rows.Sum(Function(r) _data.Margin(r, p))), CStr(rows.Count)})
                Case "contracts/"
                    content = Table({"Symbol", "Name", "Decimals", "Contract size", "Bid", "Ask"},
                                    From i In Enumerable.Range(1, _data.Symbols.Count()) Let sym = _data.Symbols(i), q = _data.Quote(sym)
                                    Select {sym.Symbol, sym.SymbolLongName, CStr(sym.DecimalPlaces), _data.Site.<trading>.@contract_size, CStr(q(0)), CStr(q(1))})
                Case "customers/"
                    content = Table({"Number", "Name", "Email", "Balance"},
                                    From a In accounts Let p = _data.Person(a) Select {a, FullName(a), p.<email>.Value, Money(CDbl(p.@balance))})
                Case "persons/"
                    content = Table({"Number", "Type", "Name", "Office", "User"},
                                    From p In _data.Persons.<person> Select {p.@number, p.@type, FullName(p.@number), p.<office_number>.Value, p.@user})
                Case "stats/"
                    content = Table({"Date", "Person", "Kind", "Application", "Screen"}, From line In _data.Stats Select line.Split(CChar(vbTab)))
                Case Else
                    Return BrokerHttp.ErrorPage("The report cannot be rendered.")
            End Select
            Return Html(BrokerData.Text(found, language), heading, content)
        End SyncLock
    End Function

    Private Shared Function Product(ByVal row As XElement) As String
        If row.<txn_type>.Value <> "1" Then Return row.<Product>.Value
        Return row.<Product>.Value & " " & row.<Strike>.Value & If(row.<putInd>.Value = "P", " put ", " call ") & row.<expireDateStr>.Value
    End Function

    Private Shared Function Side(ByVal row As XElement) As String
        Return If(row.<buyInd>.Value = "B", "Buy", "Sell")
    End Function

    ''' <summary>A back-office tab's page, with a link that opens it in a new window and one that closes the window; Nothing for an unknown tab.</summary>
    Public Function Tab(ByVal id As String, ByVal language As String) As String
        Dim t As XElement = _data.Site.<tabs>.<tab>.FirstOrDefault(Function(x) x.@id = id)
        If t Is Nothing Then Return Nothing
        Return Html(BrokerData.Text(t, language),
                    <p><%= t.<text>.Value %></p>,
                    <p><a href=<%= "/tabs/" & id %> target="_blank">Open in a new window</a></p>,
                    <p><a href="javascript:close_popup_window_helper()">Close this window</a></p>)
    End Function

    ''' <summary>The chart station page of a symbol (code or long name): its bid and ask each minute of the last ten, for the login and company asked.</summary>
    Public Function Chart(ByVal args As NameValueCollection) As String
        Dim asked As String = If(args("symbol"), "")
        Dim sym As ISymbol = _data.Symbol(asked)
        If sym Is Nothing Then Return BrokerHttp.ErrorPage("Unknown symbol " & asked)
        Dim now As Date = Date.UtcNow
        Return Html("Chart station: " & sym.SymbolLongName,
                    <p>Login <%= args("login") %>, company <%= args("cid") %></p>,
                    Table({"Time (UTC)", "Bid", "Ask"},
                          From k In Enumerable.Range(0, 11) Let t = now.AddMinutes(k - 10), q = _data.Quote(sym.CCY1, sym.CCY2, t)
                          Select {t.ToString("HH:mm", CultureInfo.InvariantCulture), CStr(q(0)), CStr(q(1))}))
    End Function
End Class
