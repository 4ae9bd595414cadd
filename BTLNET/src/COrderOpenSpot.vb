Option Strict On
Option Explicit On 

Imports System.Runtime.Serialization
Imports System.Web
Imports Newtonsoft.Json
Imports BridgeTraderInterfaces

'''<summary>The Spot order class</summary>
<JsonObject(MemberSerialization.OptIn), DataContract()> _
Public Class COrderOpenSpot

   Inherits COrderOpen
   Implements IOrderOpenSpot
   
#Region " IOrderOpenSpot Interface Implementation "

#End Region

End Class
