Imports System.Xml
Imports BridgeTraderInterfaces
Imports ElsymLogger

Partial Public Class CBridgeTrader

    ''' <summary>Values a host can set in place of the ones the bridge trader works out.</summary>
    Friend Enum InjectedParameter
        ServerDateTime
    End Enum

    ''' <summary>The calendar version the server's configuration names, once loaded.</summary>
    Friend Property LoadedCalendarVersion As Version

#Region "Logging"
    ' Messages go to the host's Logger as state entries, exceptions as exception entries; without
    ' a Logger nothing is written.
    Friend Sub WriteLog(ByVal s As String, ByVal level As LogLevel, Optional ByVal asQueue As Boolean = False)
        SetState(s, level, asQueue)
    End Sub
    Friend Sub LogData(ByVal s As String, ByVal level As LogLevel, Optional ByVal asQueue As Boolean = False)
        SetState(s, level, asQueue)
    End Sub
    Friend Sub Write1LvlDebug(ByVal s As String, ByVal level As LogLevel, Optional ByVal asQueue As Boolean = False)
        SetState(s, level, asQueue)
    End Sub
    Friend Sub PrintLog(ByVal s As String, ByVal level As LogLevel, Optional ByVal asQueue As Boolean = False)
        SetState(s, level, asQueue)
    End Sub
    Friend Sub LogMessage(ByVal s As String, ByVal level As LogLevel, Optional ByVal asQueue As Boolean = False)
        SetState(s, level, asQueue)
    End Sub
    Friend Sub ElsymLog(ByVal s As String, ByVal level As LogLevel, Optional ByVal asQueue As Boolean = False)
        SetState(s, level, asQueue)
    End Sub
    Friend Sub Log(ByVal s As String, ByVal level As LogLevel, Optional ByVal asQueue As Boolean = False)
        SetState(s, level, asQueue)
    End Sub
    Friend Sub Log(ByVal s As String, ByVal ex As Exception, ByVal level As LogLevel)
        LogException(s, ex, level)
    End Sub
    Friend Sub WriteLogError(ByVal s As String, ByVal ex As Exception, ByVal level As LogLevel)
        LogException(s, ex, level)
    End Sub
    Friend Sub Write1Lvl(ByVal s As String, ByVal ex As Exception, ByVal level As LogLevel)
        LogException(s, ex, level)
    End Sub
    Friend Sub LogError(ByVal s As String, ByVal ex As Exception, ByVal level As LogLevel)
        LogException(s, ex, level)
    End Sub
#End Region

#Region "Session"
    ''' <summary>Starts a fresh session state; with initStats the usage statistics start anew too.</summary>
    Private Sub Connect(ByVal initStats As Boolean)
        SetDefaultValues(initStats)
    End Sub

    ''' <summary>Ends the session: the push channel closes and the session's documents are dropped.</summary>
    Private Sub Disconnect(ByVal closeRemoting As Boolean)
        If closeRemoting AndAlso m_btRemote IsNot Nothing AndAlso m_btRemote.Subscribed Then
            m_btRemote.Disconnect(False)
        End If
        m_xBTDom = Nothing
        CBTconfig = Nothing
        m_xdConf = Nothing
        m_logggedIn = False
    End Sub

    Private Sub SetInitialized(ByVal value As Boolean)
        m_initialized = value
    End Sub

    ''' <summary>
    ''' Without a URL from the caller, the login goes to the server the app prefix names, found by
    ''' GetHostName (https, then http) with its version checked; without a prefix, to the site of
    ''' the previous login.
    ''' </summary>
    Private Function LoginServerAddress(ByVal appPrefix As String) As String
        If Len(appPrefix) = 0 Then Return SiteURL
        Return GetHostName(appPrefix)
    End Function

    ''' <summary>The login answer's user info: session, user, site, pricing servers and account settings.</summary>
    Private Sub SetUserInfo(ByVal userInfo As String)
        Dim doc As New XmlDocument With {.XmlResolver = Nothing}
        doc.LoadXml(userInfo)
        CBTconfig = doc
        m_xml = doc
        _xmlConfigFile = doc
    End Sub

    ''' <summary>The login answer's tab layout and notify port; when it is empty the tabprivs page is read.</summary>
    Private Sub SetPageLayout(ByVal pageLayout As String)
        LoadConfiguration(pageLayout)
    End Sub

    ''' <summary>Called again whenever the calendar's days are reloaded: tells the server of a newer calendar.</summary>
    Private Sub GetAndApplyCalendar()
        If m_btRemote IsNot Nothing AndAlso m_btRemote.Subscribed Then UpdateCalendarVersion()
    End Sub

    ''' <summary>
    ''' A message the server pushes: it is logged and, in an interactive session, shown in a
    ''' message box on a pool thread so that event processing goes on.
    ''' </summary>
    Friend Sub ShowServerMessage(ByVal message As String, ByVal caption As String, ByVal detail As String, ByVal link As String, ByVal kind As String)
        SetState("Server message: " & message, LogLevel.Important, True)
        If Environment.UserInteractive AndAlso Not String.IsNullOrEmpty(message) Then
            Threading.ThreadPool.QueueUserWorkItem(Sub(state) System.Windows.Forms.MessageBox.Show(message, If(String.IsNullOrEmpty(caption), AppName, caption)))
        End If
    End Sub
#End Region

End Class
