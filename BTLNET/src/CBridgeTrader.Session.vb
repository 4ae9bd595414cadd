' Handles the session lifecycle of CBridgeTrader. Li opens the connection, logs in through
' BTConnector and has ParseLoginResponse check the XML reply, then loads report categories,
' locales and the data connection. m_xBTDom keeps the parsed reply, and Logout and SetLocale use a
' non-null m_xBTDom to tell that a session exists. RefreshSession calls Li again with the stored
' site, app and session ID but empty credentials. TabURL builds tab addresses from the
' configuration document m_xdConf.
Imports BridgeTraderInterfaces
Imports System.Xml

Partial Public Class CBridgeTrader
    Implements BridgeTraderInterfaces.IBridgeTrader, IDisposable, IBTConnector

    ''' <summary>
    ''' Set by each ParseLoginResponse that gets a non-empty reply, even one it then rejects, so
    ''' after a rejected login it is still non-null.
    ''' </summary>
    Dim m_xBTDom As XmlDocument
    Dim m_xBTCfgDom As XmlDocument
    ''' <summary>
    ''' Replaced on every LoadReportCats call; Li and SetLocale wait on the new instance through its
    ''' AttendreRafraichirAsync.
    ''' </summary>
    Dim m_ReportCats As IReportCategoryCollection
    Dim m_BTLocale As BridgeTraderInterfaces.IBridgeTraderLocale
    Dim btRemote As IBTConnector
    Dim m_EnablePriceStream As Boolean
    Dim m_stats As CFXBStats
    ''' <summary>
    ''' Changed only by a Li call with a non-empty user ID, so RefreshSession's empty user ID keeps
    ''' the last real one for MinimumAppVersion.
    ''' </summary>
    Dim mUserId As String

    Public Sub Li(ByVal url As String, ByVal AppName As String, ByVal AppPrefix As String, ByVal SessionID As String, ByVal UserID As String, ByVal Password As String, ByVal ConnectToBTRemoting As Boolean)
        Dim xResponse As String
        Dim login_failed As Boolean
        Dim start_time As Date
        Dim start_time_prefetch As Date
        Dim start_time_loadcat As Date

        start_time = Date.UtcNow

        If url Is Nothing Then
            url = ""
        End If

        ' The session ID is masked and the password is left out of the log.
        WriteLog(String.Format("site_url:{0} AppName:{1} prefix:{2}  sessionID:{3}  userName:{4}", url, AppName, AppPrefix, If(String.IsNullOrEmpty(SessionID), "", "****"), UserID), ElsymLogger.LogLevel.Info, False)

        If Not ConnectToBTRemoting Then
            m_appStats = Nothing
        End If

        Connect(False)

        ' If LoginServerAddress also gives an empty string, no login is tried, login_failed stays
        ' False and Li returns without raising.
        If String.IsNullOrEmpty(url) Then
            url = LoginServerAddress(AppPrefix)
        End If

        If UserID.Length > 0 Then
            mUserId = UserID
        End If

        If Len(url) > 0 Then
            m_siteURL = url

            Try
                ' A thrown exception becomes a Nothing reply, which counts as a failed login
                ' below.
                xResponse = BTConnector.Login(UserID, Password, SessionID)
            Catch ex As Exception
                xResponse = Nothing
                WriteLogError("btRemote.Login", ex, ElsymLogger.LogLevel.Info)
            End Try

            If Not xResponse Is Nothing AndAlso ParseLoginResponse(xResponse, AppName, AppPrefix, UserID, SessionID) Then
                Try
                    WriteLog("   load cats", ElsymLogger.LogLevel.Info, False)
                    LoadReportCats()
                Catch ex As Exception
                    WriteLogError("LoadReportCats", ex, ElsymLogger.LogLevel.Info)
                End Try
                LoadLocales("")

                start_time_loadcat = Date.UtcNow
                ConnectData(ConnectToBTRemoting)
                WriteLog("   connect pricestream elapsed: " & CStr(Date.UtcNow.Subtract(start_time_loadcat).TotalMilliseconds), ElsymLogger.LogLevel.Info, False)

                Try
                    start_time_prefetch = Date.UtcNow
                    CType(m_ReportCats, CReportCatCol).AttendreRafraichirAsync()
                    WriteLog("   prefetch cats elapsed: " & CStr(Date.UtcNow.Subtract(start_time_prefetch).TotalMilliseconds), ElsymLogger.LogLevel.Info, False)
                Catch ex As Exception
                    WriteLogError("   prefetch", ex, ElsymLogger.LogLevel.Info)
                End Try

            Else
                login_failed = True
            End If
        End If

        ' Runs on success and failure alike, before the failure error is raised.
        If Not m_appStats Is Nothing Then
            m_appStats.RefreshStatsPostLogin()
        End If

        ' Clearing prefix, name and site URL makes SiteURL empty, so a later Logout skips Logoff.
        If login_failed Then
            m_AppPrefix = ""
            m_AppName = ""
            m_siteURL = ""
            WriteLog("login failed elapsed: " & CStr(Date.UtcNow.Subtract(start_time).TotalMilliseconds), ElsymLogger.LogLevel.Info, False)
            Err.Raise(vbObjectError + 10003, LOGIN_ERROR_SOURCE, LOGIN_ERROR_DESCRIPTION)
        End If

        WriteLog("loginXML elapsed: " & CStr(Date.UtcNow.Subtract(start_time).TotalMilliseconds), ElsymLogger.LogLevel.Info, False)
    End Sub

    Friend Function ParseLoginResponse(ByVal s As String, ByVal appName As String, ByVal appPrefix As String, ByVal UserId As String, ByVal sessionid As String) As Boolean
        Dim resp_ok As Boolean
        Dim i_node As XmlNode
        Dim userinfo As String
        Dim pagelayoutdef As String

        ' Empty input returns the default False.
        If Len(s) <= 0 Then Exit Function
        m_xBTDom = New XmlDocument

        Try
            m_xBTDom.LoadXml(s)

            ' Either a fresh login (user ID given, no session ID passed, reply has a user ID and a
            ' session ID longer than 5 characters) or a resumed session (the passed session ID
            ' equals the reply's). RefreshSession passes an empty user ID, so only the second test
            ' can pass for it.
            If (Len(UserId) > 0 And Len(sessionid) = 0 And Len(GetNodeText(m_xBTDom, USER_ID_XPATH)) > 0 And Len(GetNodeText(m_xBTDom, SESSION_ID_XPATH)) > 5) Or (GetNodeText(m_xBTDom, SESSION_ID_XPATH) = sessionid And Len(sessionid) > 0) Then
                If Len(appPrefix) > 0 Then
                    m_AppPrefix = appPrefix
                End If
                If Len(appName) > 0 Then
                    m_AppName = appName
                End If
            Else
                WriteLog("   session not valid", ElsymLogger.LogLevel.Info, False)
                Exit Function
            End If

            ' User info and page layout each have their own Try, so a failure in either is logged
            ' without failing the login.
            Try
                WriteLog("   user info", ElsymLogger.LogLevel.Info, False)
                i_node = m_xBTDom.DocumentElement.ChildNodes(0)
                userinfo = GetNodeText(i_node, "user_info", "")
                userinfo = System.Web.HttpUtility.HtmlDecode(userinfo)
                SetUserInfo(userinfo)
            Catch ex As Exception
                WriteLogError("GetUserInfo", ex, ElsymLogger.LogLevel.Info)
            End Try

            Try
                WriteLog("   page layout", ElsymLogger.LogLevel.Info, False)
                i_node = m_xBTDom.DocumentElement.ChildNodes(0)
                pagelayoutdef = GetNodeText(i_node, "page_layout_def", "")
                pagelayoutdef = System.Web.HttpUtility.HtmlDecode(pagelayoutdef)
                SetPageLayout(pagelayoutdef)
            Catch ex As Exception
                WriteLogError("GetPageLayoutDef", ex, ElsymLogger.LogLevel.Info)
            End Try

            resp_ok = True
        Catch ex As Exception
            WriteLog("   login response not valid", ElsymLogger.LogLevel.Info, False)
            WriteLogError("ParseLoginResponse", ex, ElsymLogger.LogLevel.Info)
        End Try

        Return resp_ok
    End Function

    ''' <summary>
    ''' Callers must wait with AttendreRafraichirAsync before relying on the categories being
    ''' loaded.
    ''' </summary>
    Private Sub LoadReportCats()
        m_ReportCats = New CReportCatCol
        CType(m_ReportCats, CReportCatCol).RafraichirAsync(Me)
    End Sub

    Private Sub Logout() Implements IBridgeTrader.Logout
        WriteLog("logout", ElsymLogger.LogLevel.Info, False)
        ' Logoff is only tried for a session that has a login reply and a site URL. Any error from
        ' it is swallowed, Disconnect still runs in Finally, and Connect(True) runs in every case.
        If (Not m_xBTDom Is Nothing) And Len(Me.SiteURL) > 0 Then
            Try
                BTConnector.Logoff()
            Catch ex As Exception
            Finally
                Disconnect(True)
            End Try
        End If
        Connect(True)
    End Sub

    ''' <summary>
    ''' Nothing after a Li call with ConnectToBTRemoting False, because Li clears m_appStats then.
    ''' </summary>
    Friend ReadOnly Property Stats() As CFXBStats
        Get
            Return m_appStats
        End Get
    End Property

    ''' <summary>
    ''' Every appType gets the same ftx_version setting; any error gives "".
    ''' </summary>
    Private Function MinimumAppVersion(ByVal appType As BridgeTraderAppVersionType) As String Implements IBridgeTrader.MinimumAppVersion
        Try
            Return RemotingClient.Configuration.GetConfigurationString(mUserId, Nothing, "app_settings", "ftx_version")
        Catch ex As Exception
        End Try
        Return ""
    End Function

    Private Sub RefreshSession() Implements IBridgeTrader.RefreshSession
        Li(SiteURL, AppName, AppPrefix, SessionID, "", "", _logsactive)
    End Sub

    Private Sub SetLocale(ByVal Language As String, ByVal Country As String) Implements IBridgeTrader.SetLocale

        ' Does nothing when neither language nor country changes. With a session, the categories
        ' are reloaded for the new locale and the call blocks until they are ready.
        If m_currentLocale.Country <> Country Or m_currentLocale.Language <> Language Then
            m_currentLocale.Country = Country
            m_currentLocale.Language = Language
            If Not m_xBTDom Is Nothing Then
                LoadReportCats()
                CType(m_ReportCats, CReportCatCol).AttendreRafraichirAsync()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Example: for tab 7, menu_url "/r.aspx" becomes m_siteURL &amp; "/r.aspx", and an empty
    ''' menu_url becomes "FTXLink.InitNewReportSet.aspx?pgtab=7". Any other value is returned as is,
    ''' and any error gives "".
    ''' </summary>
    Private Function TabURL(ByVal tab_id As Integer) As String Implements IBridgeTrader.TabURL
        Dim ret As String
        ret = ""
        Try
            Dim t_node As XmlNode
            t_node = FindParentNodeByText(m_xdConf, PUBLIC_TAB_XPATH, CStr(tab_id))
            ret = GetNodeText(t_node, "menu_url", "")
            If Left(ret, 1) = "/" Then
                ret = String.Concat(m_siteURL, ret)
            ElseIf Len(ret) <= 0 Then
                ret = String.Concat("FTXLink.InitNewReportSet.aspx?pgtab=", tab_id)
            End If
        Catch
            ret = ""
        End Try
        Return ret
    End Function

End Class
