' Fetches a web page over HTTP GET or POST and returns its body as a string, raising numbered
' errors when the request fails. GetWebPage builds the request, then starts an asynchronous
' response with ResponseCallback and polls a shared CBTAsyncState until its Completed flag is set
' or the timeout passes. ResponseCallback records the status code and either starts a buffered
' read handled by ReadCallBack or stores the exception in LastError. GetWebPage then reads myData,
' logs timing, and turns LastError or a page-error body into raised errors.
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports BridgeTraderInterfaces
Imports BTLNET.modBridgeTraderHelper
Imports ElsymLogger

Partial Public Class CBridgeTrader : Implements BridgeTraderInterfaces.IBridgeTrader, IDisposable, IBTConnector
    ''' <summary>
    ''' Byte count of each BeginRead; state.myBuffer must hold at least this many bytes.
    ''' </summary>
    Private Const BUFSIZ As Integer = 1024

#Region "Async part"
    ''' <summary>
    ''' The Static local makes the string be built only on the first call with an empty cache. Later
    ''' calls return the stored value, and in an instance method that value is kept per
    ''' CBridgeTrader instance.
    ''' </summary>
    Public Function GetUserAgent() As String
        Static s_Agent As String = ""

        If s_Agent.Length = 0 Then
            Dim ver As FileVersionInfo = FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly().Location)
            s_Agent = Bridge_Trader & ver.FileVersion & " (Windows NT " & Environment.OSVersion.Version.Major & "." & Environment.OSVersion.Version.Minor & "; OS " & Environment.OSVersion.Version.ToString() & "; "
            s_Agent += ".NET " & GetType(CBridgeTrader).Assembly.GetName().Name & URI_Sep & ExeVersion.ToString()
        End If
        Return s_Agent
    End Function

    ''' <summary>
    ''' Instance convenience overload that passes Me as the CBridgeTrader supplying user agent,
    ''' locale cookies and logging.
    ''' </summary>
    Private Function GetWebPage(ByVal siteURL As String, ByVal URI As String, ByVal queryString As String, ByVal method As btlGetPost, ByVal lngTimeout_ms As Integer, Optional ByRef siteURLOutput As String = "", Optional ByVal isBTServer As Boolean = True) As String
        Return GetWebPage(Me, siteURL, URI, queryString, method, lngTimeout_ms, siteURLOutput, isBTServer)
    End Function

    Public Shared Function GetWebPage(ByRef btl As CBridgeTrader, ByVal siteURL As String, ByVal URI As String, ByVal queryString As String, ByVal method As btlGetPost, ByVal lngTimeout_ms As Integer, Optional ByRef siteURLOutput As String = "", Optional ByVal isBTServer As Boolean = True) As String
        Dim request As HttpWebRequest
        Dim siteAddress As String
        Dim siteLocale As String
        Dim requestStart As DateTime
        Dim startTime As DateTime = Now()
        Dim Result As String = ""
        Dim strFields As String = ""

        siteLocale = ""
        ' Makes sure URI starts with URI_Sep so that joining it to siteURL leaves exactly one
        ' separator between them.
        If Left(URI, 1) <> URI_Sep Then
            URI = URI_Sep + URI
        End If
        siteAddress = siteURL + URI
        ' When the address starts with a known prefix, strFields keeps the text after that prefix.
        ' The bt_page test runs second, so it wins when both prefixes match.
        If Left(siteAddress, Len(bt_page_bt_web)) = bt_page_bt_web Then
            strFields = Right(siteAddress, Len(siteAddress) - Len(bt_page_bt_web))
            siteLocale = bt_page_bt_web
        End If
        If Left(siteAddress, Len(bt_page)) = bt_page Then
            strFields = Right(siteAddress, Len(siteAddress) - Len(bt_page))
            siteLocale = bt_page
        End If
        ' Cuts strFields at its first URI_Sep, keeping only the leading segment, which is later
        ' used as the cookie domain and the Referer suffix.
        If InStr(strFields, URI_Sep) > 0 Then
            strFields = Left(strFields, InStr(strFields, URI_Sep) - 1)
        End If
        ' Appends seed followed by the milliseconds elapsed since 2000-01-01 UTC, adding "&" first
        ' if a query already exists. For example, "a=1" becomes "a=1&" & seed & the count, so each
        ' call produces a different query.
        If isBTServer = True Then
            If Len(queryString) > 0 Then
                queryString += "&"
            End If
            queryString = queryString & seed & DateTime.UtcNow.Subtract(New DateTime(2000, 1, 1)).TotalMilliseconds
        End If
        ' Only GET puts the query in the URL; for POST it is written to the request body below.
        If method = btlGetPost.btlGET Then
            siteAddress = siteAddress & "?" + queryString
        End If
        request = DirectCast(WebRequest.Create(siteAddress), HttpWebRequest)
        request.UserAgent = btl.GetUserAgent()
        request.Referer = siteLocale + strFields
        request.Timeout = lngTimeout_ms
        If isBTServer Then
            request.CookieContainer = New CookieContainer()
            request.CookieContainer.Add(New Cookie("language", CType(btl, BridgeTraderInterfaces.IBridgeTrader).CurrentLocale.Language, URI_Sep, strFields))
            request.CookieContainer.Add(New Cookie("country", CType(btl, BridgeTraderInterfaces.IBridgeTrader).CurrentLocale.Country, URI_Sep, strFields))
        End If

        If method = btlGetPost.btlGET Then
            request.Method = "GET"
            request.ContentType = "application/x-www-form-urlencoded"
        Else
            request.Method = "POST"
            request.ContentLength = queryString.Length
            request.ContentType = "application/x-www-form-urlencoded"
            Dim sw As StreamWriter = Nothing

            ' A failure while writing the body is logged and raised as NO_BT_WEB_PAGE. Closing the
            ' writer in Finally also closes the request stream, which finishes the body before
            ' BeginGetResponse.
            Try
                sw = New StreamWriter(request.GetRequestStream())
                sw.Write(queryString)
            Catch Ex As Exception
                btl.Write1Lvl(LOG_CONTROL1, Ex, LogLevel.Level1)
                Call Err.Raise(vbObjectError + 10001, ERR_SOURCE, NO_BT_WEB_PAGE)
            Finally
                If Not sw Is Nothing Then
                    sw.Close()
                End If
            End Try
        End If

        ' The same state object is passed to the callbacks, which fill in Completed, myData,
        ' LastError and objStatusCode.
        Dim state As New CBTAsyncState()
        state.WebReq = request
        request.BeginGetResponse(New AsyncCallback(AddressOf btl.ResponseCallback), state)
        requestStart = Now()
        ' request.Timeout has no effect on BeginGetResponse, so the method polls every 5 ms
        ' against lngTimeout_ms itself. If the wait runs out, it aborts the request.
        Do While Not state.Completed And Now().Subtract(requestStart).TotalMilliseconds <= lngTimeout_ms
            System.Threading.Thread.Sleep(5)
        Loop
        If Not state.Completed Then
            request.Abort()
        End If

        Try
            ' If reading the result throws, the error is raised here only when no callback has
            ' already stored LastError. Otherwise that stored error is handled below.
            Result = state.myData.ToString()
            Dim endTime As DateTime = Now()
            ' Despite the name, this value is in milliseconds: a 1.5 s call gives 1500.
            Dim secondsElapsed As Integer = CInt(endTime.Subtract(startTime).TotalMilliseconds)

            btl.Write1LvlDebug("Responded within " & Len(Result) & " bytes, " & secondsElapsed & "secs", LogLevel.Level1, False)
            ' Rebuilt from request.Address, so after a redirect it shows the final scheme and
            ' host. Port and path are dropped.
            siteURLOutput = request.Address.Scheme + System.Uri.SchemeDelimiter + request.Address.Host
            If siteURL <> siteURLOutput Then
                btl.Write1LvlDebug("Host changed to " & siteURLOutput, LogLevel.Level1, False)
            End If
            btl.RecordTiming("", "connect", method.ToString(), URI, secondsElapsed)
        Catch ex As Exception
            If state.LastError Is Nothing Then
                btl.Write1Lvl("GetWebPage#5-mainError = ex ", ex, LogLevel.Level1)
                btl.RecordException("", ex.Message, False)
                Err.Raise(vbObjectError + 10001, ERR_SOURCE, NO_BT_WEB_PAGE)
            End If
        End Try

        ' Any stored error other than 404 is raised with its message. A 404 is only logged, and
        ' the body then goes on to the page-error check.
        If Not state.LastError Is Nothing AndAlso state.objStatusCode <> HttpStatusCode.NotFound Then
            btl.Write1Lvl("GetWebPage#6-objStatusCode " & state.objStatusCode.ToString() & " webException.Response", state.LastError, LogLevel.Level1)
            btl.RecordException("", state.LastError.Message, False)
            Err.Raise(vbObjectError + 10001, ERR_SOURCE, NO_BT_WEB_PAGE & ": " & state.LastError.Message)
        ElseIf Not state.LastError Is Nothing Then
            btl.RecordException("", state.LastError.Message, False)
            btl.Write1Lvl("status code Result ", state.LastError, LogLevel.Level1)
        End If

        ' A body that starts with PAGE_ERROR_TAG, after trimming, is raised as error 10003 even
        ' though the HTTP call succeeded.
        If Left(Result.Trim(), Len(PAGE_ERROR_TAG)) = PAGE_ERROR_TAG Then
            btl.Write1LvlDebug("page not found", LogLevel.Level1, False)
            Err.Raise(vbObjectError + 10003, ERR_SOURCE, PAGE_ERROR_MESSAGE)
        End If
        Return Result
    End Function

    Private Sub ResponseCallback(ByVal asResult As IAsyncResult)
        Dim state As CBTAsyncState = DirectCast(asResult.AsyncState, CBTAsyncState)
        Dim streamResponse As Stream

        Try
            ' EndGetResponse throws for protocol errors such as 404, and also after the request
            ' has been aborted.
            Dim response As HttpWebResponse = DirectCast(state.WebReq.EndGetResponse(asResult), HttpWebResponse)
            state.objStatusCode = response.StatusCode
            'Get the stream object containing the HTML response.
            streamResponse = response.GetResponseStream()
            state.mySourceStream = streamResponse
            'Begin the Asynchronous read operation.  ReadCallback will be called with
            'the same state object that was passed in.
            streamResponse.BeginRead(state.myBuffer, 0, BUFSIZ, New AsyncCallback(AddressOf ReadCallBack), state)
        Catch ex As Exception
            ' Setting Completed at the end of this handler stops GetWebPage's polling loop on
            ' failure.
            state.LastError = ex
            If TypeOf ex Is WebException Then
                '  In this case an exception occurred where data is coming back over
                '  a valid connection to the server.  For example, a 404.
                '  Since we still have a valid response to look at, we can
                '  take the status code from it.
                Try
                    ' When the exception carries no response, for example on a connection failure,
                    ' the cast yields Nothing. Reading StatusCode then throws, the empty Catch
                    ' swallows it, and objStatusCode keeps its earlier value.
                    Dim errorResponse As HttpWebResponse = DirectCast(DirectCast(ex, WebException).Response, HttpWebResponse)
                    state.objStatusCode = errorResponse.StatusCode
                    errorResponse.Close()
                Catch innerEx As Exception
                End Try
            End If
            state.Completed = True
        End Try
    End Sub

#End Region

End Class
