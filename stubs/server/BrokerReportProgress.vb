' Stands in for the broker's back end, which cannot be had: the progress page its web site shows a
' browser while a report is prepared.

Partial Public Class BrokerPages
    ''' <summary>The parameter the progress page adds to the report's address once the report is ready.</summary>
    Public Const PreparedParameter As String = "prepared"

    ''' <summary>A browser (its user agent names Mozilla) asking for a report's HTML view first gets the progress page.</summary>
    Public Shared Function ShowsPreparing(ByVal request As HttpListenerRequest, ByVal args As NameValueCollection) As Boolean
        Return If(request.UserAgent, "").StartsWith("Mozilla") AndAlso args(BrokerHttp.Name(DELIMIT_REPORT_VIEW)) = REPORT_VIEW AndAlso args(PreparedParameter) Is Nothing
    End Function

    ''' <summary>The progress page: it sends the browser on to the report (the same address, prepared) after a second.</summary>
    Public Shared Function Preparing(ByVal address As String) As String
        Return <html><head><title>Preparing the report</title><meta http-equiv="refresh" content=<%= "1;url=" & address & "&" & PreparedParameter & "=1" %>/></head>
                   <body><p>The report is being prepared.</p></body></html>.ToString(SaveOptions.DisableFormatting)
    End Function
End Class
