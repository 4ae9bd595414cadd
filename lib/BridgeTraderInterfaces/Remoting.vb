Imports System.Xml

''' <summary>The client side of the server's push channel: events, settings and requests.</summary>
Public Interface IBTRemotingClient
    Event AccountUpdateEvent As AccountUpdateEventHandler
    Function Configuration() As IConfiguration
    Event ConfigurationEvent As ConfigurationEventHandler
    ReadOnly Property ConfigurationLoaded As Boolean
    Event DealCreated As DealCreatedEventHandler
    ReadOnly Property DealFlowSubscribed As Boolean
    Sub ExecuteAsync(ByVal Orders As IOrders)
    Function GetConfiguration(ByVal AccountNumber As Integer, ByVal Symbol As String, ByVal Category As String, ByVal Tag As String) As String
    Function LiquidityProviders() As Hashtable
    Function LoadAccountInfo(ByVal AccountData As String) As Boolean
    Function LoadAccountInfo(ByVal AccountReader As XmlReader) As Boolean
    Function LoadConfiguration(ByVal ConfigurationData As String, ByVal checkCalendarVersion As Boolean) As Boolean
    Function LoadConfiguration(ByVal ConfigurationReader As XmlReader, ByVal checkCalendarVersion As Boolean) As Boolean
    Function LoadLiquidityProviders(ByVal LPData As String) As Boolean
    Sub LoadSpreads(ByVal SpreadData As String)
    Event LPConfigurationEvent As LPConfigurationEventHandler
    ReadOnly Property LPs As ILiquidityProviders
    Event PersonMarginUpdate As PersonMarginUpdateEventHandler
    Function RunReport(ByVal reportName As String, ByVal personNumber As String, ByVal referenceDate As String, ByVal dateCoverage As String, ByVal reportFormat As BridgeTraderReportFormats) As String
    Event ServerEvent As ServerEventHandler
    Function Spreads() As ISpreads
    Event SpreadsEvent As SpreadsEventHandler
    Sub SubscribeDealFlow(ByVal settings As Hashtable)
    Sub UnsubscribeDealFlow()
End Interface

''' <summary>The broker server's remoting object, as the client calls it.</summary>
Public Interface IBTRemotingServer
    Sub AttachClient(ByVal sessionID As String, ByVal clientCallbackName As String, ByVal settings As Hashtable)
    Sub AttachClient(ByVal sessionID As String, ByVal clientCallbackName As String)
    Sub SubscribeDealFlow(ByVal sessionID As String, ByVal settings As Hashtable)
    Sub SubscribeDealFlow(ByVal settings As Hashtable)
    Sub UnsubscribeDealFlow(ByVal sessionID As String)
    Sub UnsubscribeDealFlow()
    Function DealFlowSubscribed(ByVal sessionID As String) As Boolean
    Function ServerDateTime() As Date
    Function RunReportAsync(ByVal sessionID As String, ByVal reportName As String, ByVal personNumber As String, ByVal referenceDate As String, ByVal dateCoverage As String, ByVal reportFormat As BridgeTraderReportFormats) As String
    Function RunReport(ByVal sessionID As String, ByVal reportName As String, ByVal personNumber As String, ByVal referenceDate As String, ByVal dateCoverage As String, ByVal reportFormat As BridgeTraderReportFormats) As String
    Sub SendInstruction(ByVal sessionID As String, ByVal instruction As Hashtable)
    Sub ExecuteAsync(ByVal sessionID As String, ByVal orders As String)
    Sub QuoteRequest(ByVal sessionID As String, ByVal orders As String, ByVal requestSettings As Hashtable)
    Sub QuoteCancel(ByVal sessionID As String, ByVal quoteId As Guid)
    Sub ReportStats(ByVal sessionID As String, ByVal stats As String)
End Interface

Public Interface IAccountInfoList
    Function GetAccounts() As Hashtable
End Interface

Public Interface ISpreads
    Function OptionAskIncrement(ByVal AccountNumber As String, ByVal Symbol As String) As Double
    Function OptionBidIncrement(ByVal AccountNumber As String, ByVal Symbol As String) As Double
    Function SpotAskIncrement(ByVal AccountNumber As String, ByVal Symbol As String) As Double
    Function SpotBidIncrement(ByVal AccountNumber As String, ByVal Symbol As String) As Double
End Interface

Public Interface ILiquidityProviders
    Function GetLiquidityProviders() As Hashtable
    Function LiquidityProvider(ByVal lpID As Integer) As lpRowStruct
End Interface

''' <summary>
''' Settings by account, symbol, category and tag, each valid from a time on. A lookup takes the
''' value valid at the time given (by default the latest).
''' </summary>
Public Interface IConfiguration
    Function GetConfigurationString(ByVal AccountNumber As Integer, ByVal Symbol As String, ByVal Category As String, ByVal Tag As String, Optional ByVal DefaultValue As String = "", Optional ByVal Time As Date = #9/9/9999#) As String
    Function GetConfigurationDouble(ByVal AccountNumber As Integer, ByVal Symbol As String, ByVal Category As String, ByVal Tag As String, ByVal DefaultValue As Double, Optional ByVal Time As Date = #9/9/9999#) As Double
    Function GetConfigurationInt(ByVal AccountNumber As Integer, ByVal Symbol As String, ByVal Category As String, ByVal Tag As String, ByVal DefaultValue As Integer, Optional ByVal Time As Date = #9/9/9999#) As Integer
    Function GetConfigurationArrayList(ByVal AccountNumber As Integer, ByVal Symbol As String, ByVal Category As String, ByVal Tag As String, ByVal DefaultValue As String, Optional ByVal Time As Date = #9/9/9999#) As ArrayList
End Interface

''' <summary>A liquidity provider row (txnType 0 normal, 1 auto cover).</summary>
<Serializable()> Public Structure lpRowStruct
    Public lpID As Integer
    Public lpName As String
    Public active As Integer
    Public serviceReady As Integer
    Public txnType As Integer
    Public prefSettingsFeed As Integer
    Public dealerEnabled As Integer
End Structure

<Serializable()> Public Structure accountInfoStruct
    Public PersonType As Integer
    Public PersonNumber As Integer
    Public OfficeNumber As Integer
    Public IsDemoAccount As Boolean
    Public GroupNumber As Integer
    Public Multiplier As Integer
    Public PersonLevel As Integer
    Public IsErrorAccount As Boolean
    Public RestrictedAccess As List(Of String)
End Structure

Public Delegate Sub DealCreatedEventHandler(ByVal deal As String)
Public Delegate Sub PersonMarginUpdateEventHandler(ByVal personNumber As Integer)
Public Delegate Sub ServerEventHandler(ByVal eventType As BridgeTraderServerEvents)
Public Delegate Sub SpreadsEventHandler()
Public Delegate Sub LPConfigurationEventHandler()
Public Delegate Sub AccountUpdateEventHandler()
Public Delegate Sub ConfigurationEventHandler()
