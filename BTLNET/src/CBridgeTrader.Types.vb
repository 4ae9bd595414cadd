' Defines helper types shared across the partial CBridgeTrader class, which acts as both the
' IBridgeTrader implementation and an IBTConnector. One type bundles an HTTP request, its response
' stream, a read buffer and a text decoder, another records an exclusion with timestamp and
' interval, and a delegate describes handing an IOrders collection to a method.
Imports System.Web
Imports System.IO
Imports Newtonsoft.Json
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml.Serialization

Partial Public Class CBridgeTrader
    Implements BridgeTraderInterfaces.IBridgeTrader
    Implements System.IDisposable
    Implements IBTConnector
    ''' <summary>
    ''' Being private but bound to the interface event, handlers can attach only through an
    ''' IBridgeTrader reference.
    ''' </summary>
    Private Event QuoteRequestStatus As BridgeTraderInterfaces.QuoteRequestStatusEventHandler Implements BridgeTraderInterfaces.IBridgeTrader.QuoteRequestStatus

    Private Class PrepareDataForOnNextReceivedDataBuffer
        Public bufferSB As System.Text.StringBuilder = New System.Text.StringBuilder("")
        ''' <summary>
        ''' The VB upper bound 1024 yields 1025 bytes.
        ''' </summary>
        Public DownloadBuff() As Byte = New Byte(1024) {}
        Public request As System.Net.HttpWebRequest
        Public resStream As System.IO.Stream
        Public quantEnded As Boolean = False
        Public premError As Exception = Nothing
        ''' <summary>
        ''' The UTF-8 decoder keeps incomplete multibyte sequences between calls, so a character
        ''' split across two reads still decodes correctly.
        ''' </summary>
        Public udecoder As System.Text.Decoder = System.Text.Encoding.UTF8.GetDecoder
        Public str As System.Net.HttpStatusCode
    End Class

    Private Structure ExcludedLP
        Public ID As String
        Public BridgeID As String
        Public TimeStamp As Date
        Public Excluded As Boolean
        Public Interval As Double
    End Structure

    Private Delegate Sub ExecuteOrdersDelegate(ByVal Orders As BridgeTraderInterfaces.IOrders)

End Class
