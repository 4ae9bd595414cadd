' Parses an XML list of liquidity providers into a Hashtable keyed by lpID, guarded by its
' SyncRoot, and answers lookups from it. LoadLiquidityProviders must run first to fill the table.
' GetLiquidityProviders hands back the table itself, while LiquidityProvider copies out one row
' and returns lpID -1 when the ID is absent.
Imports System.Xml
Imports BridgeTraderInterfaces

Public Class CLiquidityProviders : Implements ILiquidityProviders

    Dim _providers As New Hashtable
    ''' <summary>
    ''' Returns False only for a null string and otherwise True, even when every node is skipped.
    ''' Entries from earlier loads stay unless a node with the same lpID replaces them, and for
    ''' duplicate IDs within one document the last node wins.
    ''' </summary>
    Friend Function LoadLiquidityProviders(ByRef xml As String) As Boolean
        Dim result As Boolean = True
        Dim xmlDoc As XmlDocument = New XmlDocument()
        Dim lpRow As lpRowStruct

        If xml Is Nothing Then Return False
        xmlDoc.LoadXml(xml)

        SyncLock _providers.SyncRoot
            ' Each child of the root element is one provider. A missing element makes InnerText
            ' throw, and so does non-numeric text; both happen inside the Try, so the node is
            ' skipped before it reaches the store below.
            For iz As Integer = 0 To xmlDoc.DocumentElement.ChildNodes.Count - 1
                Try
                    Dim lpNode = xmlDoc.DocumentElement.ChildNodes(iz)

                    With lpRow
                        .lpID = CInt(lpNode.SelectSingleNode("lpID").InnerText)
                        .lpName = CStr(lpNode.SelectSingleNode("lpName").InnerText)
                        .active = CInt(lpNode.SelectSingleNode("active").InnerText)
                        .serviceReady = CInt(lpNode.SelectSingleNode("serviceReady").InnerText)
                        .txnType = CInt(lpNode.SelectSingleNode("txnType").InnerText) '0=Normal, 1=Auto Cover
                        .prefSettingsFeed = CInt(lpNode.SelectSingleNode("prefSettingsFeed").InnerText) 'PC Code Feed
                        .dealerEnabled = CInt(lpNode.SelectSingleNode("dealerEnabled").InnerText)

                    End With
                    _providers(lpRow.lpID) = lpRow

                Catch ex As Exception

                End Try
            Next
        End SyncLock

        Return result
    End Function

    Public Function GetLiquidityProviders() As Hashtable Implements ILiquidityProviders.GetLiquidityProviders
        SyncLock _providers.SyncRoot
            Return _providers
        End SyncLock
    End Function

    Public Function LiquidityProvider(lpID As Integer) As lpRowStruct Implements ILiquidityProviders.LiquidityProvider
        Dim vrRowObject As Object
        Dim lpRow As lpRowStruct = Nothing
        lpRow.lpID = -1

        SyncLock _providers.SyncRoot
            If _providers.ContainsKey(lpID) = True Then
                vrRowObject = _providers(lpID)
                lpRow = CType(vrRowObject, BridgeTraderInterfaces.lpRowStruct)
            End If
        End SyncLock

        Return lpRow
    End Function


End Class
