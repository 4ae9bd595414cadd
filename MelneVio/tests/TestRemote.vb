Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports BridgeTraderInterfaces

''' <summary>
''' What the price service hands a company prices object: the calendar (with the shipped holiday
''' file), the symbols, the server time, and a broker link whose account configuration holds the
''' values a test sets (every other key reads as its default) and no spreads or providers.
''' </summary>
Friend Class TestRemote
    Implements IMelneVioRemote2

    Public ReadOnly Config As New Dictionary(Of String, String)
    Public ReadOnly Symbols As ISymbolCollection = New CSymbolCollection()
    Public Shared ReadOnly SharedCalendar As New CFXCalendar(True)
    Public Now As Date = #7/3/2024 12:00:00 PM#
    Private ReadOnly _link As IBridgeTrader

    Public Sub New(ByVal symbolsXml As String)
        Symbols.ImportXML(symbolsXml)
        Dim answers As New Dictionary(Of String, Object)
        answers("Configuration") = New TestConfiguration(Config)
        answers("Spreads") = New TestSpreads()
        answers("LiquidityProviders") = New Hashtable()
        Dim client As Object = New Answers(GetType(IBTRemotingClient), answers).GetTransparentProxy()
        _link = DirectCast(New Answers(GetType(IBridgeTrader), New Dictionary(Of String, Object) From {{"get_UserID", "1001"}, {"get_RemotingClient", client}}).GetTransparentProxy(), IBridgeTrader)
    End Sub

    Public ReadOnly Property BridgeTraderLink As IBridgeTrader Implements IMelneVioRemote2.BridgeTraderLink
        Get
            Return _link
        End Get
    End Property

    Public ReadOnly Property Calendar As IFXCalendar Implements IMelneVioRemote2.Calendar
        Get
            Return SharedCalendar
        End Get
    End Property

    Public Function GetAllSymbols() As ISymbolCollection Implements IMelneVioRemote2.GetAllSymbols
        Return Symbols
    End Function

    Public Function GetExchangeRate(ByVal Symbol As String, ByVal BaseCurrency As String, ByVal dateRequest As Date) As IPrices Implements IMelneVioRemote2.GetExchangeRate
        Throw New NotSupportedException()
    End Function

    Public ReadOnly Property ServerTime As Date Implements IMelneVioRemote2.ServerTime
        Get
            Return Now
        End Get
    End Property

    ''' <summary>An interface whose members answer from a table; events are accepted and ignored.</summary>
    Private Class Answers
        Inherits RealProxy
        Private ReadOnly _answers As Dictionary(Of String, Object)

        Public Sub New(ByVal type As Type, ByVal answers As Dictionary(Of String, Object))
            MyBase.New(type)
            _answers = answers
        End Sub

        Public Overrides Function Invoke(ByVal msg As IMessage) As IMessage
            Dim callMsg As IMethodCallMessage = DirectCast(msg, IMethodCallMessage)
            Dim result As Object = Nothing
            If Not _answers.TryGetValue(callMsg.MethodName, result) AndAlso Not callMsg.MethodName.StartsWith("add_") AndAlso Not callMsg.MethodName.StartsWith("remove_") Then
                Return New ReturnMessage(New NotSupportedException(callMsg.MethodName), callMsg)
            End If
            Return New ReturnMessage(result, Nothing, 0, callMsg.LogicalCallContext, callMsg)
        End Function
    End Class

    Private Class TestConfiguration
        Implements IConfiguration
        Private ReadOnly _values As Dictionary(Of String, String)

        Public Sub New(ByVal values As Dictionary(Of String, String))
            _values = values
        End Sub

        Private Function Lookup(ByVal category As String, ByVal tag As String, ByVal defaultValue As String) As String
            Dim value As String = Nothing
            If _values.TryGetValue(category & "/" & tag, value) Then Return value
            Return defaultValue
        End Function

        Public Function GetConfigurationString(ByVal AccountNumber As Integer, ByVal Symbol As String, ByVal Category As String, ByVal Tag As String, Optional ByVal DefaultValue As String = "", Optional ByVal Time As Date = #9/9/9999#) As String Implements IConfiguration.GetConfigurationString
            Return Lookup(Category, Tag, DefaultValue)
        End Function

        Public Function GetConfigurationDouble(ByVal AccountNumber As Integer, ByVal Symbol As String, ByVal Category As String, ByVal Tag As String, ByVal DefaultValue As Double, Optional ByVal Time As Date = #9/9/9999#) As Double Implements IConfiguration.GetConfigurationDouble
            Return Double.Parse(Lookup(Category, Tag, DefaultValue.ToString("R", System.Globalization.CultureInfo.InvariantCulture)), System.Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Function GetConfigurationInt(ByVal AccountNumber As Integer, ByVal Symbol As String, ByVal Category As String, ByVal Tag As String, ByVal DefaultValue As Integer, Optional ByVal Time As Date = #9/9/9999#) As Integer Implements IConfiguration.GetConfigurationInt
            Return Integer.Parse(Lookup(Category, Tag, DefaultValue.ToString()))
        End Function

        Public Function GetConfigurationArrayList(ByVal AccountNumber As Integer, ByVal Symbol As String, ByVal Category As String, ByVal Tag As String, ByVal DefaultValue As String, Optional ByVal Time As Date = #9/9/9999#) As ArrayList Implements IConfiguration.GetConfigurationArrayList
            Dim text As String = Lookup(Category, Tag, DefaultValue)
            If String.IsNullOrEmpty(text) Then Return New ArrayList()
            Return New ArrayList(text.Split(";"c))
        End Function
    End Class

    Private Class TestSpreads
        Implements ISpreads
        Public Function OptionAskIncrement(ByVal AccountNumber As String, ByVal Symbol As String) As Double Implements ISpreads.OptionAskIncrement
            Return 0
        End Function
        Public Function OptionBidIncrement(ByVal AccountNumber As String, ByVal Symbol As String) As Double Implements ISpreads.OptionBidIncrement
            Return 0
        End Function
        Public Function SpotAskIncrement(ByVal AccountNumber As String, ByVal Symbol As String) As Double Implements ISpreads.SpotAskIncrement
            Return 0
        End Function
        Public Function SpotBidIncrement(ByVal AccountNumber As String, ByVal Symbol As String) As Double Implements ISpreads.SpotBidIncrement
            Return 0
        End Function
    End Class
End Class
