' Cancel request for an existing order, adding only the transaction number of the order to cancel
' to the COrder base members.
Imports BridgeTraderInterfaces
Imports Newtonsoft.Json
Imports System.Runtime.Serialization

<DataContract()> <JsonObject(MemberSerialization.OptIn)> Public Class COrderCancel
    Inherits COrder
    Implements BridgeTraderInterfaces.IOrderCancel

    ''' <summary>
    ''' JsonRequired makes Newtonsoft reject JSON that lacks this field.
    ''' </summary>
    <DataMember(Name:="open_transaction_number"), JsonRequired> Private _openTransactionNumber As String = ""
    Private Property OpenTransactionNumber As String Implements IOrderCancel.OpenTransactionNumber
        Get
            Return _openTransactionNumber
        End Get
        Set(value As String)
            _openTransactionNumber = value
        End Set
    End Property


End Class
