' Sends batches of orders for execution and either blocks until a result comes back or returns at
' once and reports through the ExecutionStatus event. The private Execute(orders, doAsync) chooses
' between a remoting path and a local ExecuteOrders call, which runs directly or through a
' delegate's BeginInvoke. A blocking remoting caller registers an AutoResetEvent in m_waitHandles
' under the batch's ClientOrdersID. ReTranslateEventArgs stores the returned batch in m_orders
' under that key, removes the handle and signals it, and the waiter then takes the batch out.
' ReadCallback separately drains a stream asynchronously into a state object.
Option Strict Off
Option Explicit On

Imports System.IO
Imports BridgeTraderInterfaces
Imports MelneVio.MelneVioRemote

Partial Public Class CBridgeTrader
    Implements IBridgeTrader, IDisposable, IBTConnector
    Private m_xdConf As Xml.XmlDocument
    Private m_btlRemote As IBTConnector
    ''' <summary>
    ''' Byte count requested by each BeginRead in ReadCallback; the decode buffer is sized from it
    ''' as well.
    ''' </summary>
    Private Const BUFFER_READ As Integer = 1024
    Private m_dictWaitingRequests As Dictionary(Of System.Guid, System.Threading.AutoResetEvent)
    Private m_dictProcessedRequests As Dictionary(Of System.Guid, IOrders)

    Public Event ExecutionStatus As BridgeTraderInterfaces.ExecutionStatusEventHandler Implements BridgeTraderInterfaces.IBridgeTrader.ExecutionStatus

    ''' <summary>
    ''' Each pass decodes the bytes just read, appends them and starts the next read with the same
    ''' state object, so the chain runs until EndRead returns zero. Completed is set either at end
    ''' of stream or after an exception, and LastError is filled only in the exception case.
    ''' </summary>
    Private Sub ReadCallback(ByVal s As System.IAsyncResult)
        Dim lngReadBytes As Integer
        Dim chTempBuffer() As Char
        Dim lngCharacters As Integer
        Dim TempString As String
        With CType(s.AsyncState, CBTAsyncState)
            Dim st As Stream
            Try
                st = .mySourceStream
                lngReadBytes = st.EndRead(s)
                If lngReadBytes > 0 Then
                    ' Attempt to decode data
                    ReDim chTempBuffer(0 To BUFFER_READ)
                    ' The decoder lives in the state object, so a multi-byte character split
                    ' across two reads is carried into the next GetChars call instead of being
                    ' lost.
                    lngCharacters = .myDecoder.GetChars(.myBuffer, 0, lngReadBytes, chTempBuffer, 0)
                    TempString = New String(chTempBuffer, 0, lngCharacters)

                    ' Add temp string to our output
                    .myData.Append(TempString)

                    ' Reinitiate a new read to continue processing input
                    st.BeginRead(.myBuffer, 0, BUFFER_READ, AddressOf ReadCallback, s.AsyncState)
                Else
                    ' EOS or error
                    .Completed = True
                    st.Close()
                End If
            Catch ex As Exception
                .LastError = ex
                Try
                    If Not .mySourceStream Is Nothing Then .mySourceStream.Close()
                Catch
                End Try
                ' An error occurred
                .Completed = True
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Len of Nothing is 0, so both an empty string and Nothing load BTConnector.TabPrivs. Clearing
    ''' XmlResolver stops external entities from being fetched while parsing.
    ''' </summary>
    Private Sub LoadConfiguration(ByVal s As String)
        m_xdConf = New Xml.XmlDocument()
        m_xdConf.XmlResolver = Nothing
        If Len(s) = 0 Then s = BTConnector.TabPrivs
        m_xdConf.LoadXml(s)
    End Sub

    ' This is a blocking call that waits for the order placement to be completed or failed
    ' Note: require UserID to be set by caller
    Private Sub PlaceOrder(Order As BridgeTraderInterfaces.IOrder) Implements BridgeTraderInterfaces.IBridgeTrader.PlaceOrder
        ' Wraps the single order in a new batch so the batch path does all the work.
        Dim lo As IOrders = New COrders
        ' The body ends in Exit While, so it runs exactly once.
        While True
            lo.Add(Order)
            lo = Execute(lo)
            If Not lo.Item(0).ExecutionResult Is Nothing AndAlso Not String.IsNullOrEmpty(lo(0).ExecutionResult.ExceptionMessage) Then
                Throw New Exception("BridgeTrader.PlaceOrder failed: " & lo.Item(0).ExecutionResult.ExceptionMessage)
            End If
            ' The caller's order must be a COrder, because the result is copied back onto it.
            CType(Order, COrder).SetExecutionResult(lo(0).ExecutionResult)
            Exit While
        End While

    End Sub

    ''' <summary>
    ''' The inner Execute takes its argument ByRef, so orders may be replaced by the batch that
    ''' ReTranslateEventArgs stored, and that instance is returned.
    ''' </summary>
    Private Function Execute(ByVal orders As BridgeTraderInterfaces.IOrders) As BridgeTraderInterfaces.IOrders Implements BridgeTraderInterfaces.IBridgeTrader.Execute
        Execute(orders, False)
        Return orders
    End Function

    ''' <summary>
    ''' Returns once the work is started; the outcome arrives through ExecutionStatus.
    ''' </summary>
    Private Sub ExecuteAsync(ByVal orders As BridgeTraderInterfaces.IOrders) Implements BridgeTraderInterfaces.IBridgeTrader.ExecuteAsync
        Execute(orders, True)
    End Sub

    ''' <summary>
    ''' Handles completion of the BeginInvoke started in Execute, which passes the batch itself as
    ''' the state object.
    ''' </summary>
    Private Sub ExecuteCallback(ByVal s As IAsyncResult)
        Dim Results As List(Of IOrderResult)
        With CType(s, System.Runtime.Remoting.Messaging.AsyncResult)
            ' EndInvoke completes the delegate call, and an exception from ExecuteOrders is raised
            ' again here. It is logged, and the status is still raised below.
            Try
                CType(.AsyncDelegate, ExecuteOrdersDelegate).EndInvoke(s)
            Catch ex As Exception
                LogError("BridgeTraderLink.CBridgeTrader.ExecuteCallback: ", ex, ElsymLogger.LogLevel.[Error])
            End Try
            Results = Nothing
            If Not s.AsyncState Is Nothing Then
                Results = CType(s.AsyncState, IOrders).UnknownResults
            End If
            ' Runs even when EndInvoke threw, so subscribers still get a status.
            ReTranslateEventArgs(CType(.AsyncState, IOrders), Results)
        End With
    End Sub

    Friend Sub ReTranslateEventArgs(ByRef s As IOrders, ByRef r As List(Of IOrderResult))
        Dim ClientOrdersID As Guid
        Dim evExecutionStatusEventArgs As New ExecutionStatusEventArgs
        evExecutionStatusEventArgs.Orders = s
        evExecutionStatusEventArgs.UnknownResults = r
        Try
            If Not s Is Nothing Then
                ClientOrdersID = s.ClientOrdersID
            End If
            ' If s is Nothing the key stays Guid.Empty. Results arrive on callback threads, so
            ' both tables are used under the wait handles' lock.
            SyncLock m_waitHandles
                If m_waitHandles.ContainsKey(ClientOrdersID) Then
                    With m_waitHandles.Item(ClientOrdersID)
                        ' The batch is stored before Set, so the woken thread finds it under the
                        ' same key.
                        m_orders(ClientOrdersID) = s
                        m_waitHandles.Remove(s.ClientOrdersID)
                        .Set()
                    End With
                End If
            End SyncLock
            RecordTiming("", "CBridgeTrader.ReTranslatEventArgs", CType(s, COrders).PerformanceVariable, CType(s, COrders).PerformanceLabel, CType(s, COrders).PerformanceStart, Date.UtcNow)
        Catch ex As Exception
            LogError("BridgeTraderLink.CBridgeTrader.ReTranslateEventArgs: ", ex, ElsymLogger.LogLevel.[Error])
        Finally
            ' Raised in Finally so subscribers hear about the batch even when the bookkeeping or
            ' timing above failed.
            ProcessDelegate(ExecutionStatusEvent, Me, evExecutionStatusEventArgs)
        End Try
    End Sub

    Private Sub Execute(ByRef s As IOrders, doAsync As Boolean)
        Dim blCompleted As Boolean
        Dim mreWakeup As System.Threading.AutoResetEvent
        CType(s, COrders).PerformanceStart = Date.UtcNow

        s.ResetResults()
        blCompleted = False
        ' Example: lpID 5 with a non-empty QuoteIdentifier takes the remoting path. With lpID 0,
        ' that path is taken only when the DebugOn setting reads 1.
        If s.QuoteAttributes.lpID > 0 AndAlso s.QuoteAttributes.QuoteIdentifier <> Guid.Empty Then
            blCompleted = True
        ElseIf m_btRemote.Configuration.GetConfigurationInt(CInt(UserID), Nothing, "DebugOn", "", 1) = 1 Then
            blCompleted = True
        End If
        If blCompleted Then
            CType(s, COrders).PerformanceLabel = ""
            mreWakeup = Nothing
            If Not doAsync Then
                ' The handle is registered before the remote call, so a reply that arrives quickly
                ' still finds it.
                mreWakeup = New System.Threading.AutoResetEvent(False)
                SyncLock m_waitHandles
                    m_waitHandles.Item(s.ClientOrdersID) = mreWakeup
                End SyncLock
            End If
            CType(s, COrders).PerformanceLabel &= ""
            RemotingClient.ExecuteAsync(s)
            If Not doAsync Then
                ' False means Timeout elapsed with no reply. On success, s is swapped for the
                ' stored batch, which reaches the caller through ByRef.
                If mreWakeup.WaitOne(Timeout, False) Then
                    SyncLock m_waitHandles
                        If m_orders.TryGetValue(s.ClientOrdersID, s) Then
                            m_orders.Remove(s.ClientOrdersID)
                        Else
                            PrintLog("", ElsymLogger.LogLevel.[Error], False)
                            Throw New Exception("")
                        End If
                    End SyncLock
                Else
                    PrintLog("", ElsymLogger.LogLevel.[Error], False)
                    Throw New Exception("")
                End If
            End If
        Else
            CType(s, COrders).PerformanceLabel = ""
            If Not doAsync Then
                ExecuteOrders(s)
            Else
                CType(s, COrders).PerformanceLabel &= ""
                ' s is passed as the state object so that ExecuteCallback can recover the batch.
                Call New ExecuteOrdersDelegate(AddressOf ExecuteOrders).BeginInvoke(s, AddressOf ExecuteCallback, s)
            End If
        End If
        Try
            ' Failures while recording timing are logged and not passed on to the caller.
            RecordTiming("", "CBridgeTrader.Execute", CType(s, COrders).PerformanceVariable, CType(s, COrders).PerformanceLabel, CType(s, COrders).PerformanceStart, Date.UtcNow)
        Catch ex As Exception
            LogError("Error logging Execute() processing time." & blCompleted, ex, ElsymLogger.LogLevel.[Error])
        End Try
    End Sub

End Class
