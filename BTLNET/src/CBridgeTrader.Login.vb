' Exposes settings read from the XML document CBTconfig through the IBridgeTrader properties, and
' handles login, symbol lookup, customer and person queries and setup of the pricing remote. Most
' getters query CBTconfig on every call, so they reflect the document as it stands at that moment.
' Symbols and the pricing remote are loaded on first use and then cached in fields. Person lookups
' POST to SiteURL using Timeout through GetPage. ConfigureFxBRemote builds the pricing remote from
' the two pricing server entries, then applies the logger and spread settings through
' ConfigureFxBRemoteByRef.
Imports BridgeTraderInterfaces
Imports IxroLor
Imports ElsymLogger

Partial Public Class CBridgeTrader
    Implements IBridgeTrader, IDisposable, IBTConnector

    ''' <summary>
    ''' Configuration document that nearly every property here queries through GetNodeText,
    ''' GetNodeInteger and GetNodeBoolean.
    ''' </summary>
    Private CBTconfig As Xml.XmlDocument
    ''' <summary>
    ''' Fallback for SiteURL, used only when the BTURL node yields an empty string.
    ''' </summary>
    Private m_SiteURL As String
    Private m_TimeOut As Integer
    Private m_logggedIn As Boolean
    Private m_reportCategories As IReportCategoryCollection
    Private m_TimeoutReports As Integer
    Private m_serverVersion As String
    Private m_supportedLocales() As IBridgeTraderLocale
    Private m_Symbols As ISymbolCollection
    ''' <summary>
    ''' Cached pricing remote; ConfigureFxBRemote creates it once and returns it on later calls.
    ''' </summary>
    Private m_melneVio As IMelneVioRemote2
    Private bridgeTraderHighLevelConnector As IBTConnector

    Private ReadOnly Property ChatURL() As String Implements IBridgeTrader.ChatURL
        Get
            Return GetNodeText(CBTconfig, modBridgeTraderHelper.CHATURL)
        End Get
    End Property

    Private ReadOnly Property ChatSupportID() As String Implements IBridgeTrader.ChatSupportID
        Get
            Return GetNodeText(CBTconfig, modBridgeTraderHelper.CHATSUPPORTID)
        End Get
    End Property

    Private ReadOnly Property PricingServers() As String() Implements IBridgeTrader.PricingServers
        Get
            ' Holds at most two URLs, with the PRICINGSERVER entry ahead of PRICINGSERVER0. If
            ' neither is set, the result is a one-element array whose element is Nothing.
            Dim result() As String
            ReDim result(0)
            Dim offerURL As String

            offerURL = GetNodeText(CBTconfig, PRICINGSERVER)
            If Len(offerURL) > 0 Then
                result(0) = offerURL
            End If
            offerURL = GetNodeText(CBTconfig, PRICINGSERVER0)
            If Len(offerURL) > 0 Then
                ' If PRICINGSERVER was empty, slot 0 is still free, so PRICINGSERVER0 goes there
                ' instead of growing the array.
                If Len(result(0)) > 0 Then
                    ReDim Preserve result(1)
                    result(1) = offerURL
                Else
                    result(0) = offerURL
                End If
            End If

            Return result
        End Get
    End Property

    Private ReadOnly Property ReportCategories() As IReportCategoryCollection Implements IBridgeTrader.ReportCategories
        Get
            Return m_ReportCats
        End Get
    End Property

    Private ReadOnly Property ServerVersion() As String Implements IBridgeTrader.ServerVersion
        Get
            Return _BridgeTraderVersion
        End Get
    End Property

    Private ReadOnly Property SessionID() As String Implements IBridgeTrader.SessionID
        Get
            Return GetNodeText(CBTconfig, BTSESSIONID)
        End Get
    End Property

    Private ReadOnly Property SiteName() As String Implements IBridgeTrader.SiteName
        Get
            Return GetNodeText(CBTconfig, modBridgeTraderHelper.SITENAME)
        End Get
    End Property

    Private ReadOnly Property SiteURL() As String Implements IBridgeTrader.SiteURL
        Get
            Dim result As String

            result = GetNodeText(CBTconfig, BTURL)
            If Len(result) = 0 Then
                result = m_SiteURL
            End If
            While Len(result) > 0 AndAlso Right(result, 1) = "/"
                result = Left(result, Len(result) - 1)
            End While

            Return result
        End Get
    End Property

    Private ReadOnly Property SupportedLocales() As IBridgeTraderLocale() Implements IBridgeTrader.SupportedLocales
        Get
            Return m_bridgeTraderLocales
        End Get
    End Property

    Private Property Timeout() As Integer Implements IBridgeTrader.Timeout
        Get
            Return m_TimeOut
        End Get
        Set(ByVal Value As Integer)
            m_TimeOut = Value
        End Set
    End Property
    Private Property TimeoutReports() As Integer Implements IBridgeTrader.TimeoutReports
        Get
            Return m_TimeoutReports
        End Get
        Set(ByVal Value As Integer)
            m_TimeoutReports = Value
        End Set
    End Property
    Private ReadOnly Property TraderType() As BridgeTraderTraderTypes Implements IBridgeTrader.TraderType
        Get
            ' The stored integer is cast to the enum without checking it; the default is 0 when
            ' GetNodeInteger falls back.
            Return CType(GetNodeInteger(CBTconfig, BTTYPE, 0), BridgeTraderTraderTypes)
        End Get
    End Property

    Private ReadOnly Property UseExchangeRate() As Boolean Implements IBridgeTrader.UseExchangeRate
        Get
            Return GetNodeBoolean(CBTconfig, EXCHANGERATES, False)
        End Get
    End Property

    Private ReadOnly Property UserID() As String Implements IBridgeTrader.UserID
        Get
            Return GetNodeText(CBTconfig, BTUSERID)
        End Get
    End Property

    Private ReadOnly Property OptionsWorksURL() As String Implements IBridgeTrader.OptionsWorksURL
        Get
            Return GetNodeText(CBTconfig, modBridgeTraderHelper.OPTIONSWORKSURL)
        End Get
    End Property

    Private ReadOnly Property OptionsWorksName() As String Implements IBridgeTrader.OptionsWorksName
        Get
            Return GetNodeText(CBTconfig, modBridgeTraderHelper.OPTIONSWORKSNAME)
        End Get
    End Property

    Friend ReadOnly Property PricesRemote() As IMelneVioRemote2
        Get
            Return m_melneVio
        End Get
    End Property


    Friend ReadOnly Property SymbolLongName(ByVal s As String) As String
        Get
            Try
                Return (Me.Symbol(s).SymbolLongName)
            Catch ex As Exception
                ' Any failure, including a lookup that throws inside Symbol, is wrapped with the
                ' requested key. A key that finds no symbol returns Nothing from Symbol and fails
                ' here when SymbolLongName is read.
                Throw New Exception("Cannot get LongName for Symbol [" & s & "]", ex)
            End Try

        End Get
    End Property
    Friend ReadOnly Property Symbol(ByVal s As String) As ISymbol

        Get
            Dim result As ISymbol = Nothing
            ' Symbols are fetched only once. If GetAllSymbols returns Nothing, the property
            ' returns Nothing and fetches again on the next call.
            If (Me.m_Symbols Is Nothing) Then
                Try
                    Me.m_Symbols = Me.BTConnector.GetAllSymbols
                Catch ex As Exception
                    Throw New Exception("Cannot get Symbols", ex)
                End Try
            End If
            If (Not (Me.m_Symbols Is Nothing)) Then
                Dim i As Integer
                Dim inumeric As Integer
                ' A numeric key is matched against ID over the 1-based collection, and the last
                ' match wins. Any other key goes to the collection's own Item(String) lookup, so
                ' "42" finds ID 42, not a symbol named "42".
                If (Integer.TryParse(s, inumeric)) Then
                    For i = 1 To Me.m_Symbols.Count
                        If (Me.m_Symbols.Item(i).ID = inumeric) Then
                            result = Me.m_Symbols.Item(i)
                        End If
                    Next
                Else
                    result = Me.m_Symbols.Item(s)
                End If
            End If
            Return result
        End Get
    End Property


    Private Function ConfigureFxBRemote() As IMelneVioRemote2 Implements IBridgeTrader.ConfigureFxBRemote
        If (Me.m_melneVio Is Nothing) Then
            ' The remote is created only when at least one pricing server is configured. Otherwise
            ' the method returns Nothing and tries again on every later call.
            If Len(GetNodeText(CBTconfig, PRICINGSERVER0)) > 0 _
               Or Len(GetNodeText(CBTconfig, PRICINGSERVER)) > 0 Then
                Me.m_melneVio = New MelneVio.CPricesRemote(getPricingServers, 300000, Me, Calendar)
                ' Goes through the interface because ConfigureFxBRemoteByRef is private and
                ' reached only as an IBridgeTrader member.
                CType(Me, IBridgeTrader).ConfigureFxBRemoteByRef(Me.m_melneVio)
            End If
        End If
        Return m_melneVio
    End Function

    Public Function getPricingServers() As List(Of Uri)
        Dim s As String
        Dim w As String
        Dim sPort As String
        Dim wPort As String
        s = GetNodeText(CBTconfig, PRICINGSERVER0)
        w = GetNodeText(CBTconfig, PRICINGSERVER)
        sPort = GetNodeText(CBTconfig, PRICINGSERVER0PORT)
        wPort = GetNodeText(CBTconfig, PRICINGSERVERPORT)

        Dim result As New List(Of Uri)
        Dim addr As Uri = Nothing
        ' TryCreate skips a string that does not form an absolute URI, so the list may hold zero,
        ' one or two entries.
        If (Uri.TryCreate("http://" + s + ":" + sPort + "/btlink.asmx", UriKind.Absolute, addr) _
            ) Then
            result.Add(addr)
        End If

        addr = Nothing
        If (Uri.TryCreate("http://" + w + ":" + wPort + "/btlink.asmx", UriKind.Absolute, addr) _
            ) Then
            result.Add(addr)
        End If

        Return result
    End Function

    Private Sub ConfigureFxBRemoteByRef(ByRef FxBRemote As IMelneVioRemote2) Implements IBridgeTrader.ConfigureFxBRemoteByRef
        ' Read even when FxBRemote is Nothing, so the flag stays in step with the configuration.
        _asisms = GetNodeBoolean(CBTconfig, ASISMS, False)

        If FxBRemote Is Nothing Then
            Exit Sub
        End If
        ' Both casts require a CPricesRemote; any other IMelneVioRemote2 throws
        ' InvalidCastException.
        Dim pr As FxBRemotingClient.FxBRemotingClient = CType(FxBRemote, MelneVio.CPricesRemote)
        pr.ExternalLogger = m_Logger
        Dim p As MelneVio.CPricesRemote = CType(FxBRemote, MelneVio.CPricesRemote)
        p.AskAboveBidIsMinimumSpread = _asisms

    End Sub

    Private Function CustomerList(ByVal OfficeNumber As String) As String() Implements IBridgeTrader.CustomerList
        ' The accounts are cast to IAccountInfoList, so RemotingClient must implement it or the
        ' cast throws.
        Dim cList As Hashtable = CType(Me.RemotingClient, IAccountInfoList).GetAccounts()
        Dim l As New SortedList(Of Integer, Integer)
        Dim inumeric As Integer
        Dim de As IDictionaryEnumerator

        If (Not (cList Is Nothing)) Then
            If (Not String.IsNullOrEmpty(OfficeNumber)) Then
                If (Not Integer.TryParse(OfficeNumber, inumeric)) Then
                    ' A non-numeric office number becomes -99, so only accounts stored with office
                    ' -99 can match.
                    inumeric = -99
                End If
            End If

            de = cList.GetEnumerator
            While (de.MoveNext)

                Dim i As accountInfoStruct = CType(CType(de.Current, DictionaryEntry).Value, accountInfoStruct)

                ' With no office given, PersonType 2 entries are listed. With an office given,
                ' PersonType 1 entries from that office are listed.
                If (String.IsNullOrEmpty(OfficeNumber) AndAlso i.PersonType = 2) Then
                    ' SortedList.Add throws ArgumentException if the same PersonNumber appears
                    ' twice among the selected accounts.
                    l.Add(i.PersonNumber, i.PersonNumber)
                ElseIf (Not String.IsNullOrEmpty(OfficeNumber) AndAlso i.OfficeNumber = inumeric AndAlso i.PersonType = 1) Then
                    l.Add(i.PersonNumber, i.PersonNumber)
                End If
            End While
        End If

        ' Numbers come out in ascending numeric order, then become strings, so 12 and 3 give {"3",
        ' "12"}. When GetAccounts returns Nothing, the result is an empty array.
        Return l.Values.ToArray() _
            .Select(Function(i) i.ToString) _
            .ToArray()
    End Function

    Private Function GetPerson(ByVal personNumber As String) As IBridgeTraderPerson Implements IBridgeTrader.GetPerson
        Dim p As New CBTPerson
        Dim response As String
        response = BTConnector.GetPerson(personNumber)
        ' The raw string response is handed to CBTPerson to parse; this method does no checking of
        ' its own.
        p.SetSessionXML(response)
        Return p
    End Function
    Private Function GetPersonString(ByVal s As String) As String Implements IBTConnector.GetPerson
        ' The current SessionID is sent as UID together with the requested person number as PerN.
        Return Me.GetPage(BTOWAPDCGETPERSON, "UID=" + Me.SessionID + "&PerN=" + s)
    End Function
    Private Function GetPage(ByVal URI As String, ByVal queryString As String) As String Implements IBridgeTrader.GetPage
        Dim response As String = ""
        ' POST to the trimmed SiteURL with the general Timeout, not TimeoutReports.
        Return Me.GetWebPage(Me.SiteURL, URI, queryString, btlGetPost.POST, Me.Timeout, response, True)
    End Function
    Private Sub IBridgeTrader_Login(ByVal AppName As String, ByVal UserID As String, ByVal Password As String) Implements IBridgeTrader.Login
        Me.privateLogin(AppName, "", UserID, Password)
        ' Set only after privateLogin returns without throwing.
        m_logggedIn = True
    End Sub


    Private Sub LoginWithSession(ByVal AppName As String, ByVal SessionID As String) Implements IBridgeTrader.LoginWithSession

        ' Session login passes empty user and password, the mirror of IBridgeTrader_Login, which
        ' passes an empty session.
        Me.privateLogin(AppName, SessionID, "", "")
    End Sub

    Private Function getServerName(ByVal appName As String) As String
        Dim ServerName As String
        ServerName = appName
        ' The suffix check ignores case, so "Trader.EXE" gives "Trader". A name of Nothing throws
        ' at ToLower.
        If appName.ToLower.EndsWith(".exe") Then
            ServerName = Left(appName, appName.Length - ".exe".Length)
        End If
        Return ServerName
    End Function
    Private Sub privateLogin(ByVal AppName As String, ByVal SessionID As String, ByVal UserID As String, ByVal Password As String)
        ' Both the raw AppName and its ".exe"-stripped form are passed to Li, together with
        ' whichever credentials the caller provided.
        Me.Li("", AppName, getServerName(AppName), SessionID, UserID, Password, True)
    End Sub

End Class
