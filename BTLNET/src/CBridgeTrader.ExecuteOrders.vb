' Builds one request string per order pass, sends it to SiteURL with GetWebPage, and passes the
' raw reply or the caught exception back to the order collection through
' COrders.DeserializeResults. ExecuteOrders reads the collection's type to decide how many passes
' to make. Each request is built from the order's own fields, from close-level settings on the
' collection and from filtered ExtraData pairs. Request and response are logged through SetState,
' which forwards to the optional ThreadLogger in m_Logger. The session ID begins every request but
' is masked in the logged copy.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports System.Collections.Generic

Imports ElsymLogger
Imports IxroLor
Imports FxBRemotingClient
Imports BridgeTraderInterfaces
Imports Synchronizer

Partial Public Class CBridgeTrader
    Implements IBTConnector

    ''' <summary>
    ''' Backing field for Logger; SetState logs nothing while it is Nothing.
    ''' </summary>
    Private m_Logger As ThreadLogger

    ''' <summary>
    ''' Failures inside a pass are caught and reported for that pass, so later passes still run;
    ''' only an unusable collection type or a failed cast to COrders escapes to the caller.
    ''' </summary>
    Private Sub ExecuteOrders(s As IOrders) Implements IBTConnector.ExecuteOrders
        Dim n As Integer = 0
        ' A single order, a group open, a group close or a close collection gives one pass built
        ' from s(0), with groups folding the whole set into that request. An independent
        ' collection gives one pass per order. Example: IOrdersIndependent with 3 orders gives
        ' three GetWebPage calls, while IOrdersGroupOpen with 3 orders gives one.
        If s.Count = 1 OrElse TypeOf s Is IOrdersGroupOpen OrElse TypeOf s Is IOrdersGroupClose OrElse TypeOf s Is IOrdersClose Then
            n = 1
        ElseIf TypeOf s Is IOrdersIndependent Then
            n = s.Count
        End If
        ' Any other collection with more than one order leaves n at 0; this throw sits outside the
        ' per-order Try, so nothing is sent and the caller receives it.
        If n = 0 Then Throw New Exception("No orders to execute")

        For i As Integer = 0 To n - 1
            Dim order As IOrder = s(i)
            ' str and exc are reset each pass so one order's reply or error never reaches the next
            ' order's DeserializeResults call.
            Dim str As String = ""
            Dim exc As Exception = Nothing
            Try
                Dim tmp As String = "[" & SessionID
                ' Any earlier result blocks resending unless its SuccessCode is 2; the throw is
                ' caught below and reported like a send failure.
                If order.ExecutionResult IsNot Nothing AndAlso order.ExecutionResult.SuccessCode <> 2 Then
                    Throw New Exception("Order has already been executed")
                End If

                ' Open orders are detected by the order's own type before the collection type is
                ' checked.
                If TypeOf order Is IOrderOpenOption Or TypeOf order Is IOrderOpenSpot Then
                    Dim ordOpen As IOrderOpen = CType(order, IOrderOpen)
                    tmp = tmp & ",""OrderType"":" & ToPositionType(ordOpen.OrderType, ordOpen.TimeInForce)
                    tmp = tmp & ",""Symbol"":""" & ordOpen.Symbol
                    tmp = tmp & """,""RequestedPrice"":" & modBridgeTraderHelper.FormatNullableDouble(ordOpen.RequestedPrice, 0)
                    tmp = tmp & ",""Quantity"":" & ordOpen.Quantity
                    tmp = tmp & ",""PersonNumber"":""" & ordOpen.PersonNumber
                    tmp = tmp & """,""BuySell"":" & ordOpen.BuyIndicator

                    ' Adds GroupNumber, then a Member entry with person number and quantity for
                    ' every order in s; each element is cast to IOrderOpen.
                    If TypeOf s Is IOrdersGroupOpen Then
                        tmp = tmp & ",""GroupOrderNumber"":""" & CType(s, IOrdersGroupOpen).GroupNumber
                        For Each groupOrder As IOrderOpen In CType(s, IEnumerable)
                            tmp = tmp & """,""Member"":""" & groupOrder.PersonNumber & "," & groupOrder.Quantity
                        Next
                    End If

                    ' A contingent leg is written only when its TimeInForce is non-zero, and a
                    ' zero TimeInForce leaves the leg out.
                    If ordOpen.ContingentStop.TimeInForce <> 0 Then
                        tmp = tmp & ",""StopTimeInForce"":" & ToPositionType(BridgeTraderOrderType.Stop, ordOpen.ContingentStop.TimeInForce)
                        tmp = tmp & ",""StopPrice"":" & modBridgeTraderHelper.FormatNullableDouble(ordOpen.ContingentStop.RequestedPrice, 0)
                    End If

                    If ordOpen.ContingentLimit.TimeInForce <> 0 Then
                        tmp = tmp & ",""LimitTimeInForce"":" & ToPositionType(BridgeTraderOrderType.Limit, ordOpen.ContingentLimit.TimeInForce)
                        tmp = tmp & ",""LimitPrice"":" & modBridgeTraderHelper.FormatNullableDouble(ordOpen.ContingentLimit.RequestedPrice, 0)
                    End If

                    If ordOpen.CommissionOverride.HasValue Then
                        tmp = tmp & ",""Commission"":" & modBridgeTraderHelper.FormatNullableDouble(ordOpen.CommissionOverride, 0)
                    End If

                    If ordOpen.ClerkOverride IsNot Nothing AndAlso ordOpen.ClerkOverride.Length > 0 Then
                        tmp = tmp & ",""OrderNumberOverride"":""" & ordOpen.ClerkOverride
                    End If

                    ' GetValueOrDefault(-1) maps Nothing to -1, so a missing or negative size is
                    ' skipped and zero is sent. For example, Nothing becomes -1 and is skipped,
                    ' while 0 passes 0 >= 0 and is sent.
                    If ordOpen.ContractSizeOverride.GetValueOrDefault(-1) >= 0 Then
                        tmp = tmp & ",""ContractSizeOverride"":" & modBridgeTraderHelper.FormatNullableDouble(ordOpen.ContractSizeOverride, 0)
                    End If

                    If TypeOf order Is IOrderOpenSpot Then
                        tmp = tmp & ",""IsSpot"":"
                        tmp = tmp & "true"
                    End If

                    If TypeOf order Is IOrderOpenOption Then
                        Dim ordOrderOptionItem As IOrderOpenOption = CType(order, IOrderOpenOption)
                        tmp = tmp & ",""Strike"":" & modBridgeTraderHelper.FormatNullableDouble(ordOrderOptionItem.Strike, 0)
                        tmp = tmp & ",""OptionType"":" & ordOrderOptionItem.OptionType
                        tmp = tmp & ",""ExpireDate"":""" & modBridgeTraderHelper.DateToText(ordOrderOptionItem.ExpireDate)
                        tmp = tmp & """"
                        tmp = tmp & vbCrLf
                        If ordOrderOptionItem.HedgeType <> HedgeType.None Then
                            tmp = tmp & ",""HedgeType"":" & ordOrderOptionItem.HedgeType
                        End If
                    End If

                ElseIf TypeOf s Is IOrdersClose Then
                    If TypeOf s Is IOrdersGroupClose Then
                        tmp = tmp & ",""GroupNumber"":""" & CType(s, IOrdersGroupClose).GroupNumber
                    End If
                    tmp = tmp & ",""OrderType"":" & ToPositionType(CType(s, IOrdersClose).OrderType, CType(s, IOrdersClose).TimeInForce)
                    tmp = tmp & vbCrLf
                    ' The override is sent trimmed, and only when it holds non-whitespace text.
                    If Not modBridgeTraderHelper.IsNullOrWhiteSpace(CType(s, IOrdersClose).ClerkOverride) Then
                        tmp = tmp & ",""GroupOrderNumberOverride"":""" & CType(s, IOrdersClose).ClerkOverride.Trim()
                    End If
                    If CType(s, IOrdersClose).CommissionOverride.HasValue Then
                        tmp = tmp & ",""GroupCommissionOverride"":" & modBridgeTraderHelper.FormatNullableDouble(CType(s, IOrdersClose).CommissionOverride, 0)
                    End If

                    ' Each IOrderClose adds its open transaction number, its quantity when set and
                    ' its requested price. Each IOrderCancel adds a Member entry flagged Cancel:1,
                    ' and items of any other type add nothing.
                    For Each closeItem As IOrder In CType(s, IEnumerable)
                        If TypeOf closeItem Is IOrderClose Then
                            Dim itemClose As IOrderClose = CType(closeItem, IOrderClose)
                            tmp = tmp & ",{""OpenTransactionNumber"":"""
                            tmp = tmp & itemClose.OpenTransactionNumber
                            If itemClose.Quantity.HasValue Then
                                tmp = tmp & """,""Quantity"":" & itemClose.Quantity
                            Else
                                tmp = tmp & """"
                            End If
                            tmp = tmp & ",""RequestedPrice"":" & modBridgeTraderHelper.FormatNullableDouble(itemClose.RequestedPrice, 0)
                            tmp = tmp & "},"
                        ElseIf TypeOf closeItem Is IOrderCancel Then
                            Dim itemCancel As IOrderCancel = CType(closeItem, IOrderCancel)
                            tmp = tmp & """,""Member"":"""
                            tmp = tmp & itemCancel.OpenTransactionNumber
                            tmp = tmp & """"
                            tmp = tmp & ",""Cancel"":1"
                        End If
                    Next

                ElseIf TypeOf order Is IOrderClose Then
                    ' A close order outside an IOrdersClose sends RequestedPrice twice, once as
                    ' RequestedPrice and once as MarketPrice.
                    Dim ordClose As IOrderClose = CType(order, IOrderClose)
                    tmp = tmp & ",""OrderType"":" & ToPositionType(ordClose.OrderType, ordClose.TimeInForce)
                    tmp = tmp & vbCrLf
                    tmp = tmp & ",""RequestedPrice"":" & modBridgeTraderHelper.FormatNullableDouble(ordClose.RequestedPrice, 0) & ",""MarketPrice"":" & modBridgeTraderHelper.FormatNullableDouble(ordClose.RequestedPrice, 0)
                    If ordClose.Quantity.HasValue Then
                        tmp = tmp & ",""Quantity"":" & ordClose.Quantity
                    End If
                    tmp = tmp & ",""OpenTransactionNumber"":""" & ordClose.OpenTransactionNumber
                    If Not modBridgeTraderHelper.IsNullOrWhiteSpace(ordClose.ClerkOverride) Then
                        tmp = tmp & ",""OrderNumberOverride"":""" & ordClose.ClerkOverride.Trim()
                    End If
                    If ordClose.CommissionOverride.HasValue Then
                        tmp = tmp & ",""CommissionOverride"":" & modBridgeTraderHelper.FormatNullableDouble(ordClose.CommissionOverride, 0)
                    End If

                ElseIf TypeOf order Is IOrderCancel Then
                    ' A cancel carries only the fixed type and the OpenTransactionNumber.
                    Dim ordCancel As IOrderCancel = CType(order, IOrderCancel)
                    tmp = tmp & ",""OrderType"":""Cancel"""
                    tmp = tmp & ",""OpenTransactionNumber"":""" & ordCancel.OpenTransactionNumber
                    tmp = tmp & """"
                    tmp = tmp & vbCrLf

                Else
                    ' Err.Raise throws, so an unsupported order type lands in the Catch and
                    ' reaches DeserializeResults with str still empty.
                    Err.Raise(-2147211493, modBridgeTraderHelper.ErrorSource, modBridgeTraderHelper.UnsupportedOrderTypeMessage, Nothing, Nothing)
                End If

                If (order.ExtraData.Count > 0) Then
                    Dim e = order.ExtraData.GetEnumerator()

                    Try
                        While e.MoveNext()
                            Dim kvp As KeyValuePair(Of String, String) = e.Current
                            ' A pair is added only when key and value are non-empty, the key has
                            ' no comma or percent sign, and the value has no closing brace or
                            ' double quote. Failing pairs are dropped silently, and trimming
                            ' happens after the checks.
                            If (kvp.Key.Length > 0 And kvp.Value.Length > 0 And Not kvp.Key.Contains(",") And Not kvp.Value.Contains("}") And Not kvp.Key.Contains("%") And Not kvp.Value.Contains("""")) Then
                                tmp = tmp & ",""" & kvp.Key.Trim() & """:""" & kvp.Value.Trim()
                            End If

                        End While
                    Finally
                        ' Disposes the enumerator even when building the string throws mid-loop.
                        e.Dispose()
                    End Try
                End If

                ' Swaps the "[" plus SessionID prefix for "[***", so the log keeps every field
                ' except the session ID.
                SetState("ExecuteOrders request: [***" & tmp.Substring(("[" & SessionID).Length), LogLevel.LOGLEVEL_ERROR, True)

                ' Sent as GET with the instance Timeout; if this throws, str stays empty and exc
                ' holds the error.
                str = GetWebPage(Me.SiteURL, modBridgeTraderHelper.bt_ExecuteOrders, tmp, modBridgeTraderHelper.btlGetPost.btGET, Me.Timeout, "", True)
                SetState("ExecuteOrders response: " & str, LogLevel.LOGLEVEL_ERROR, True)
            Catch ex As Exception
                SetState("ExecuteOrders failed", LogLevel.LOGLEVEL_ERROR, False)
                LogException("ExecuteOrders", ex, LogLevel.LOGLEVEL_ERROR)
                exc = ex
            End Try
            ' Runs on every pass, success or failure, outside the Try. s must be a COrders,
            ' otherwise the cast throws out of the loop and any later orders are not sent.
            DirectCast(s, COrders).DeserializeResults(str, exc, False)

        Next

    End Sub

    ''' <summary>
    ''' When left unset, SetState skips all logging.
    ''' </summary>
    Public Property Logger As ThreadLogger
        Get
            Return m_Logger
        End Get
        Set(value As ThreadLogger)
            m_Logger = value
        End Set
    End Property

    ''' <summary>
    ''' Forwards to the logger with bAsQue passed through unchanged, and does nothing when no logger
    ''' is set.
    ''' </summary>
    Friend Sub SetState(ByVal s As String, ByVal level As LogLevel, Optional ByVal bAsQue As Boolean = False)
        If Not m_Logger Is Nothing Then
            m_Logger.SetState(s, level, bAsQue)
        End If
    End Sub

End Class
