Imports System.Web

''' <summary>
''' The broker's answers a test hands the bridge trader through its connector (sBTC): the login,
''' tab, report-list and person pages as the server would send them.
''' </summary>
Friend Class TestConnector
    Implements IBTConnector

    Public LoginAnswer As String
    Public TabPrivsAnswer As String = "<tabs><notify_port>0</notify_port></tabs>"
    Public ReportsAnswer As String = "<reports/>"
    Public PersonAnswer As String = ""
    Public LastLogin As String

    Public Function Login(ByVal UserID As String, ByVal Password As String, ByVal SessionID As String) As String Implements IBTConnector.Login
        LastLogin = UserID & "/" & Password & "/" & SessionID
        Return LoginAnswer
    End Function
    Public Function TabPrivs() As String Implements IBTConnector.TabPrivs
        Return TabPrivsAnswer
    End Function
    Public Function Reports() As String Implements IBTConnector.Reports
        Return ReportsAnswer
    End Function
    Public Function GetPerson(ByVal personNumber As String) As String Implements IBTConnector.GetPerson
        Return PersonAnswer
    End Function
    Public Function Version(ByVal Host As String, ByRef HostOut As String) As String Implements IBTConnector.Version
        Throw New NotSupportedException()
    End Function
    Public Function Locales() As String Implements IBTConnector.Locales
        Throw New NotSupportedException()
    End Function
    Public Sub ExecuteOrders(ByVal Orders As IOrders) Implements IBTConnector.ExecuteOrders
        Throw New NotSupportedException()
    End Sub
    Public Function Logoff() As String Implements IBTConnector.Logoff
        Return ""
    End Function
    Public Function GetAllSymbols() As IxroLor.ISymbolCollection Implements IBTConnector.GetAllSymbols
        Throw New NotSupportedException()
    End Function
    Public Function GetExchangeRate(ByVal Symbol As String, ByVal BaseCurrency As String, ByVal dateRequest As Date) As IxroLor.IPrices Implements IBTConnector.GetExchangeRate
        Throw New NotSupportedException()
    End Function
    Public Function AccountCompanyPrices(ByVal AccountNumber As String, ByVal Symbol As String) As IxroLor.ICompanyPrices Implements IBTConnector.AccountCompanyPrices
        Throw New NotSupportedException()
    End Function
    Public Function AccountOptionQuote(ByVal AccountNumber As String, ByVal Symbol As String, ByVal ExpirationDate As Date, ByVal Strike As Double, ByVal isPut As Boolean) As IxroLor.IOptionQuote Implements IBTConnector.AccountOptionQuote
        Throw New NotSupportedException()
    End Function
    Public Function AccountOptionQuote(ByVal AccountNumber As String, ByVal Symbol As String, ByVal ExpirationDate As Date, ByVal CutTime As TimeSpan?, ByVal Strike As Double, ByVal isPut As Boolean) As IxroLor.IOptionQuote Implements IBTConnector.AccountOptionQuote
        Throw New NotSupportedException()
    End Function
End Class

Friend Module TestBridge
    Public Const UserInfo As String =
        "<user_info><user_id>1001</user_id><session_id>S123456789</session_id><site_url>http://127.0.0.1/</site_url>" &
        "<pricing_server>127.0.0.1</pricing_server><pricing_server_port>8091</pricing_server_port>" &
        "<account><base_currency>USD</base_currency><person_type>1</person_type><margin_percent_maintenance>25</margin_percent_maintenance></account></user_info>"
    Public Const PageLayout As String = "<tabs><tab><id>7</id><menu_url>/reports.aspx</menu_url></tab><notify_port>0</notify_port></tabs>"
    Public Const ReportList As String =
        "<reports>" &
        "<report group=""10"" group_name=""Trading"" id=""r1""><id>r1</id><name>Open positions</name><servlet_target>positions</servlet_target><dtd_coverage>true</dtd_coverage><allow_enter_person_number>true</allow_enter_person_number></report>" &
        "<report group=""10"" group_name=""Trading"" id=""r2""><name>Statement</name><hidden>true</hidden></report>" &
        "<report group=""20"" group_name=""Cash"" id=""r3""><name>Balances</name></report>" &
        "</reports>"

    Public Function LoginAnswer(ByVal sessionId As String, ByVal userInfoXml As String, ByVal layoutXml As String) As String
        Return "<login><session><user_id>1001</user_id><session_id>" & sessionId & "</session_id><user_info>" &
            HttpUtility.HtmlEncode(userInfoXml) & "</user_info><page_layout_def>" & HttpUtility.HtmlEncode(layoutXml) &
            "</page_layout_def></session></login>"
    End Function

    ''' <summary>A bridge trader whose connector is the test's.</summary>
    Public Function NewBridgeTrader(ByVal connector As TestConnector) As CBridgeTrader
        Dim bt As New CBridgeTrader(New MelneVio.CFXCalendar())
        bt.sBTC(connector)
        Return bt
    End Function

    ''' <summary>Waits (at most 10 s) until done reads True.</summary>
    Public Sub WaitFor(ByVal done As Func(Of Boolean))
        Dim until As Date = Date.UtcNow.AddSeconds(10)
        While Not done() AndAlso Date.UtcNow < until
            Threading.Thread.Sleep(10)
        End While
        Assert.True(done(), "timed out")
    End Sub
End Module
