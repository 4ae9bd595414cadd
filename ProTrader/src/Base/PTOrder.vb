Imports BridgeTraderInterfaces

Namespace Base
''' <summary>
''' Places a batch of orders through the broker link (IBridgeTrader.Execute) and tells the result
''' with BTLPlaceOrderStatus: the batch as it came back (each order's ExecutionResult), or the
''' failure's message. Each order first gets the extra data of the screen that placed it.
''' </summary>
Public Class PTOrder
    Implements IDisposable

    ''' <summary>The screen an order was placed from.</summary>
    Public Enum orderMethods
        unspecified
        spot_ticket
        option_ticket
    End Enum

    ''' <summary>The extra data that goes with each order of a batch.</summary>
    Public Class extraDataParams
        ''' <summary>The extra data key naming the screen the order was placed from.</summary>
        Public Const OrderMethodKey As String = "order_method"

        Public ReadOnly method As orderMethods

        Public Sub New(ByVal method As orderMethods)
            Me.method = method
        End Sub

        ''' <summary>Writes the extra data into the order.</summary>
        Public Sub Apply(ByVal order As IOrder)
            order.ExtraData(OrderMethodKey) = method.ToString()
        End Sub
    End Class

    Public Class BTLPlaceOrderStatusEventArgs
        Inherits EventArgs

        ''' <summary>The batch, with each order's result when the server's results came back.</summary>
        Public Property Orders As IOrders
        ''' <summary>"" when the batch was executed, else the failure's message.</summary>
        Public Property ExceptionMessage As String = ""
    End Class

    ''' <summary>The batch was placed, or placing it failed (raised on the thread that placed it).</summary>
    Public Event BTLPlaceOrderStatus(ByVal sender As Object, ByVal e As BTLPlaceOrderStatusEventArgs)

    Private ReadOnly mApplication As PTApplication
    Private mDisposed As Boolean

    Public Sub New(ByVal app As PTApplication)
        mApplication = app
    End Sub

    ''' <summary>
    ''' Places the orders; with async the call returns at once and the work goes on a pool thread.
    ''' BTLPlaceOrderStatus tells the outcome either way (not once disposed).
    ''' </summary>
    Public Sub BTLPlaceOrder(ByVal orders As IOrders, ByVal params As extraDataParams, ByVal async As Boolean)
        For Each order As IOrder In orders
            params.Apply(order)
        Next
        If async Then
            Threading.ThreadPool.QueueUserWorkItem(Sub(state) Place(orders))
        Else
            Place(orders)
        End If
    End Sub

    Private Sub Place(ByVal orders As IOrders)
        Dim e As New BTLPlaceOrderStatusEventArgs With {.Orders = orders}
        Try
            e.Orders = mApplication.bridgeTrader.Execute(orders)
        Catch ex As Exception
            Models.Application.ApplicationModel.AppMsgBox.LogErrorMsg("BTLPlaceOrder", ex)
            e.ExceptionMessage = ex.Message
        End Try
        If Not mDisposed Then RaiseEvent BTLPlaceOrderStatus(Me, e)
    End Sub

    ''' <summary>
    ''' The text of an order's failure code: the string table's "order.result.{code}", else the
    ''' general failure text with the code.
    ''' </summary>
    Public Shared Function ResultToString(ByVal code As Integer, ByVal strings As Strings.PTStrings) As String
        Dim key As String = "order.result." & code
        Dim text As String = strings.GetValue(key)
        If text <> key Then Return text
        Return strings.GetValueWithParms("order.result.code", New Object() {code})
    End Function

    ''' <summary>No outcome is told after this.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        mDisposed = True
    End Sub

End Class
End Namespace
