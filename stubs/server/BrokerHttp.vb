' Stands in for the broker's back end, which cannot be had: its web site, which answers the client
' library's HTTP calls and serves the report, back-office tab and chart station pages.

''' <summary>
''' The web site on http://127.0.0.1:{http_port}/ (also reached as localhost), answering the paths
''' and parameters the client library names: version, login (user and password, or a session id),
''' locales, logoff, tab privileges, report list, person record, the HTTP order request and the
''' report servlets; and the pages tabs/{id} and charts/ChartStation.php. A request the server
''' cannot answer gets the error page the client recognises (PAGE_ERROR_TAG).
''' </summary>
Public Class BrokerHttp
    Private ReadOnly _data As BrokerData
    Private ReadOnly _desk As BrokerDesk
    Private ReadOnly _pages As BrokerPages
    Private ReadOnly _listener As New HttpListener()

    Private Sub New(ByVal data As BrokerData, ByVal desk As BrokerDesk)
        _data = data
        _desk = desk
        _pages = New BrokerPages(data, desk)
    End Sub

    Public Shared Sub Start(ByVal data As BrokerData, ByVal desk As BrokerDesk)
        Dim site As New BrokerHttp(data, desk)
        For Each host As String In {"127.0.0.1", "localhost"}
            site._listener.Prefixes.Add("http://" & host & ":" & data.Site.@http_port & "/")
        Next
        site._listener.Start()
        Call New Thread(AddressOf site.Listen) With {.IsBackground = True}.Start()
    End Sub

    Private Sub Listen()
        While _listener.IsListening
            ThreadPool.QueueUserWorkItem(AddressOf Answer, _listener.GetContext())
        End While
    End Sub

    ''' <summary>The parameter name in a protocol constant such as "&amp;type=" or "userid=".</summary>
    Public Shared Function Name(ByVal constant As String) As String
        Return constant.Trim("&"c, "="c)
    End Function

    Public Shared Function ErrorPage(ByVal message As String) As String
        Return PAGE_ERROR_TAG & WebUtility.HtmlEncode(message) & PAGE_ERROR_TAG.Insert(1, "/")
    End Function

    Private Sub Answer(ByVal state As Object)
        Dim context As HttpListenerContext = DirectCast(state, HttpListenerContext)
        Dim request As HttpListenerRequest = context.Request
        Dim status As Integer = 200
        Dim contentType As String = "text/xml"
        Dim body As String
        Try
            Dim query As String = request.Url.Query.TrimStart("?"c)
            If request.HttpMethod = "POST" Then
                Using reader As New StreamReader(request.InputStream, Encoding.UTF8)
                    query = reader.ReadToEnd()
                End Using
            End If
            Dim language As String = If(request.Cookies("language")?.Value, "en")
            body = Route(request.Url.AbsolutePath.Trim("/"c), HttpUtility.ParseQueryString(query), language, request, contentType, status)
        Catch ex As Exception
            body = ErrorPage(ex.Message)
        End Try
        Try
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
            context.Response.StatusCode = status
            context.Response.ContentType = contentType & "; charset=utf-8"
            context.Response.ContentLength64 = bytes.Length
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Catch ex As Exception
            Console.WriteLine("Answer to " & request.RawUrl & " failed: " & ex.Message)
        End Try
    End Sub

    Private Function Route(ByVal path As String, ByVal args As NameValueCollection, ByVal language As String, ByVal request As HttpListenerRequest, ByRef contentType As String, ByRef status As Integer) As String
        Select Case path.ToLowerInvariant()
            Case bt_Version
                Return <version_info><%= New XElement(AVERSIONBYBRIDGE_TAG, _data.Site.@version) %></version_info>.ToString()
            Case sLOGIN
                Return Login(args, request)
            Case bt_Locales
                Return _data.Locales().ToString()
            Case bt_Logoff
                _data.Logoff(args(Name(sSESSIONID)))
                Return <logoff/>.ToString()
            Case bt_TabPrivs
                SyncLock _data
                    Return _data.TabPrivs(_data.LiveSession(args(Name(sSESSIONID))).Person, language).ToString()
                End SyncLock
            Case bt_Reports
                SyncLock _data
                    Return _data.ReportList(_data.LiveSession(args(Name(sSESSIONID))).Person, language).ToString()
                End SyncLock
            Case BTOWAPDCGETPERSON
                Dim s As BrokerSession = _data.LiveSession(args("UID"))
                SyncLock _data
                    If Not _data.CanSee(s.Person, args("PerN")) Then Return ErrorPage("Person " & args("PerN") & " is not available to this session")
                    Return _data.PersonRecord(args("PerN")).ToString()
                End SyncLock
            Case bt_ExecuteOrders
                Return ExecuteOrders(request)
            Case SERVLET_BT_TRILLION_LINK
                contentType = "text/html"
                If BrokerPages.ShowsPreparing(request, args) Then Return BrokerPages.Preparing(request.Url.PathAndQuery)
                Return _pages.Report(args(Name(DELIMIT_SERVLET_TARGET)), args, language)
            Case "charts/chartstation.php"
                contentType = "text/html"
                Return _pages.Chart(args)
        End Select
        contentType = "text/html"
        If path.StartsWith(SERVLET_BT_TRILLION_LINKB, StringComparison.OrdinalIgnoreCase) Then Return _pages.Report(path.Substring(SERVLET_BT_TRILLION_LINKB.Length), args, language)
        Dim page As String = If(path.StartsWith("tabs/"), _pages.Tab(path.Substring("tabs/".Length), language), Nothing)
        If page IsNot Nothing Then Return page
        status = 404
        Return ErrorPage("Not found: " & path)
    End Function

    ''' <summary>
    ''' Logs in with user and password, or, with a session id and no password, renews that session.
    ''' The answer holds the user and session ids and the HTML-encoded user info; its page layout is
    ''' empty, so the client reads the tab privileges. A refusal carries no session.
    ''' </summary>
    Private Function Login(ByVal args As NameValueCollection, ByVal request As HttpListenerRequest) As String
        Dim user As String = args(Name(sUSERID))
        Dim password As String = args(Name(sPWD))
        Dim s As BrokerSession = If(password Is Nothing, _data.Session(args(Name(sSESSIONID))), _data.Login(user, password))
        If s Is Nothing Then Return <login><message>Invalid login or password</message></login>.ToString()
        Dim info As String
        SyncLock _data
            info = _data.UserInfo(s, request.Url.GetLeftPart(UriPartial.Authority)).ToString()
        End SyncLock
        Return <login>
                   <session>
                       <%= New XElement(BrokerData.Tag(USER_ID_XPATH), s.Number) %>
                       <%= New XElement(BrokerData.Tag(SESSION_ID_XPATH), s.ID) %>
                       <user_info><%= HttpUtility.HtmlEncode(info) %></user_info>
                       <page_layout_def/>
                   </session>
               </login>.ToString()
    End Function

    ''' <summary>Executes the orders of the HTTP order request (its query, unencoded) and answers their result set.</summary>
    Private Function ExecuteOrders(ByVal request As HttpListenerRequest) As String
        Dim text As String = Uri.UnescapeDataString(request.RawUrl.Substring(request.RawUrl.IndexOf("?"c) + 1))
        Dim cut As Integer = text.LastIndexOf("&" & seed)
        If cut >= 0 Then text = text.Substring(0, cut)
        Dim sessionId As String = Nothing
        Dim orders As List(Of BrokerOrder) = BrokerDesk.FromRequest(text, sessionId)
        Return _desk.Execute(_data.LiveSession(sessionId), orders).ToString()
    End Function
End Class
