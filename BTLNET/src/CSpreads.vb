' Holds per-account price spreads for spot and option trades, loaded from XML and resolved on
' demand through an account hierarchy. ImportXML replaces all state and passes each entry through
' AddSpread into a table keyed first by marketplace and symbol, then by account and transaction
' type. The four ISpreads getters call GetSpread, which answers from a cache or calls
' CalculateSpreads. CalculateSpreads sums the account's own entry with those of its office, its
' group or account "0", chosen by the account's PersonType. Whether that chain is walked depends
' on soChangesMade, which the last imported element sets.
Imports BridgeTraderInterfaces
Imports System.Xml
Imports System.Globalization
Imports IxroLor

Public Class CSpreads
    Implements ISpreads

    ''' <summary>
    ''' Outer key of soSpread; AddSpread also registers it in soSymbol under its symbol and under
    ''' its marketplace number as text.
    ''' </summary>
    Private Structure spIndex
        Dim iMarketPlace As Integer
        Dim sSymbol As String
    End Structure

    ''' <summary>
    ''' Inner key of soSpread, so each marketplace and symbol holds at most one entry per account
    ''' and transaction type.
    ''' </summary>
    Private Structure spSpreadIndex
        Dim sAccountNumber As String
        Dim oTransactionType As BridgeTraderInterfaces.BridgeTraderTxnTypes
    End Structure

    ''' <summary>
    ''' Bid and ask adjustments; GetSpread returns one of the two, and CalculateSpreads adds several
    ''' of these together.
    ''' </summary>
    Private Structure spSpread
        Dim sAccountNumber As String
        Dim oTransactionType As BridgeTraderInterfaces.BridgeTraderTxnTypes
        Dim dSpotBidSpread As Double
        Dim dSpotAskSpread As Double
    End Structure


    ''' <summary>
    ''' spSpreadDD, spSpreadList and spSpreadD nest marketplace, then account number, then
    ''' transaction type for the cache in soReceivedSpreads.
    ''' </summary>
    Private Class spSpreadList
        Inherits Dictionary(Of String, spSpreadD)
    End Class

    Private Class spSpreadD
        Inherits Dictionary(Of BridgeTraderInterfaces.BridgeTraderTxnTypes, spSpread)
    End Class

    Private Class spSpreadDD
        Inherits Dictionary(Of Integer, spSpreadList)
    End Class


    ''' <summary>
    ''' True lets CalculateSpreads walk up the account hierarchy. ImportXML sets it False for each
    ''' Spread element and True for each SpreadList element, so the last element read decides.
    ''' </summary>
    Private soChangesMade As Boolean = True
    Private soSpread As New Dictionary(Of spIndex, Dictionary(Of spSpreadIndex, spSpread))
    ''' <summary>
    ''' Both a symbol and a marketplace number written as text map to the same index.
    ''' </summary>
    Private soSymbol As New Dictionary(Of String, spIndex)
    Private soAccounts As BridgeTraderInterfaces.IAccountInfoList
    ''' <summary>
    ''' Cache of summed results, keyed by marketplace rather than symbol, then by account and type;
    ''' only ImportXML clears it.
    ''' </summary>
    Private soReceivedSpreads As New spSpreadDD

    Public Sub New(ByRef s As BridgeTraderInterfaces.IAccountInfoList)
        soAccounts = s
    End Sub

    ''' <summary>
    ''' Emits two Spread elements per configured index, spot then option, for the given account.
    ''' Each value comes from GetSpread, so exporting also fills the cache. Numbers become text
    ''' through string concatenation, which follows the current culture, while ImportXML parses with
    ''' the invariant culture.
    ''' </summary>
    Public Function ExportSingleXML(ByVal AccountNumber As String) As String
        Dim b As New Text.StringBuilder("<Spreads>")
        For Each i As spIndex In soSpread.Keys
            b.Append("<Spread>" & "<AccountNumber>" & AccountNumber & "</AccountNumber>" & "<SpotAskIncrement>" & SpotAskIncrement(AccountNumber, i.sSymbol) & "</SpotAskIncrement>" & "<SpotBidIncrement>" & SpotBidIncrement(AccountNumber, i.sSymbol) & "</SpotBidIncrement>" & "<MarketPlace>" & i.iMarketPlace & "</MarketPlace>" & "<Symbol>" & i.sSymbol & "</Symbol>" & "</Spread>")
            b.Append("<Spread>" & "<AccountNumber>" & AccountNumber & "</AccountNumber>" & "<OptionAskIncrement>" & OptionAskIncrement(AccountNumber, i.sSymbol) & "</OptionAskIncrement>" & "<OptionBidIncrement>" & OptionBidIncrement(AccountNumber, i.sSymbol) & "</OptionBidIncrement>" & "<MarketPlace>" & i.iMarketPlace & "</MarketPlace>" & "<Symbol>" & i.sSymbol & "</Symbol>" & "</Spread>")
        Next
        b.Append("</Spreads>")
        Return b.ToString
    End Function

    ''' <summary>
    ''' An empty string leaves everything unchanged. Otherwise the old tables and the cache are
    ''' discarded before LoadXml runs, so malformed XML throws and leaves them empty.
    ''' </summary>
    Friend Sub ImportXML(ByVal s As String)
        If s.Length > 0 Then
            soSpread = New Dictionary(Of spIndex, Dictionary(Of spSpreadIndex, spSpread))
            soSymbol = New Dictionary(Of String, spIndex)
            soReceivedSpreads = New spSpreadDD
            Dim b As New XmlDocument
            ' With no resolver, external entities and DTDs referenced by the text are not fetched.
            b.XmlResolver = Nothing
            b.LoadXml(s)
            ' The root element is read directly, so a leading XML declaration is passed over.
            For Each i As XmlNode In b.DocumentElement.ChildNodes
                Dim iMarketPlace As Integer = 0
                Dim sSymbol As String = ""
                ' A Spread element carries one entry with its own marketplace and symbol; each
                ' named child must exist, since InnerText on a missing node throws.
                If i.Name = "Spread" Then
                    Dim c As New spSpread
                    soChangesMade = False
                    iMarketPlace = CInt(i.SelectSingleNode("MarketPlaceNumber").InnerText)
                    sSymbol = i.SelectSingleNode("SymbolThrough").InnerText
                    c.sAccountNumber = i.SelectSingleNode("AccountNumber").InnerText
                    c.oTransactionType = CType(CInt(i.SelectSingleNode("TransactionTypes").InnerText), BridgeTraderInterfaces.BridgeTraderTxnTypes)
                    c.dSpotAskSpread = Double.Parse(i.SelectSingleNode("FwAskSpreadSpot").InnerText, CultureInfo.InvariantCulture)
                    c.dSpotBidSpread = Double.Parse(i.SelectSingleNode("FwBidSpreadSpot").InnerText, CultureInfo.InvariantCulture)
                    AddSpread(iMarketPlace, sSymbol, c)
                ElseIf i.Name = "SpreadList" Then
                    ' A SpreadList names its marketplace and symbol once, and every other child is
                    ' one entry read with the defaults passed to GetNodeText.
                    soChangesMade = True
                    iMarketPlace = CInt(GetNodeText(i, "MarketPlace", "0"))
                    sSymbol = GetNodeText(i, "Symbol", "")
                    For Each j As XmlNode In i.ChildNodes
                        ' Skips the shared MarketPlace and Symbol children so they are not read as
                        ' entries.
                        If j.Name = "MarketPlace" OrElse j.Name = "Symbol" Then Continue For
                        Dim d As New spSpread
                        With d
                            d.sAccountNumber = GetNodeText(j, "AccountNumber", "")
                            d.oTransactionType = CType(CInt(GetNodeText(j, "TransactionTypes", -1)), BridgeTraderInterfaces.BridgeTraderTxnTypes)
                            d.dSpotAskSpread = Double.Parse(GetNodeText(j, "FwAskSpreadSpot", "0"), CultureInfo.InvariantCulture)
                            d.dSpotBidSpread = Double.Parse(GetNodeText(j, "FwBidSpreadSpot", "0"), CultureInfo.InvariantCulture)
                            AddSpread(iMarketPlace, sSymbol, d)
                        End With
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Files c under its marketplace and symbol, then under its account and type. Dictionary.Add
    ''' throws on a duplicate key. That happens with the same account and type twice for one index,
    ''' or with a new index whose symbol or marketplace number text is already in soSymbol.
    ''' </summary>
    Private Sub AddSpread(ByVal iMarketPlace As Integer, ByVal sSymbol As String, ByVal c As spSpread)
        With c
            Dim l As New spIndex
            With l
                .iMarketPlace = iMarketPlace
                .sSymbol = sSymbol
            End With
            Dim sir As New spSpreadIndex
            With sir
                .sAccountNumber = c.sAccountNumber
                .oTransactionType = c.oTransactionType
            End With
            Dim soD As Dictionary(Of spSpreadIndex, spSpread)
            If Not soSpread.ContainsKey(l) Then
                soD = New Dictionary(Of spSpreadIndex, spSpread)
                soSpread.Add(l, soD)
                ' Registering the marketplace number as well lets GetspIndex resolve either form:
                ' marketplace 3 with symbol EURUSD is found by "EURUSD" or by "3".
                soSymbol.Add(l.sSymbol, l)
                soSymbol.Add(l.iMarketPlace.ToString, l)
            Else
                soD = soSpread(l)
            End If

            soD.Add(sir, c)
            soSpread(l) = soD
        End With
    End Sub

    ''' <summary>
    ''' An unknown key gives a default index with marketplace 0 and a Nothing symbol, so such
    ''' lookups share the marketplace 0 cache.
    ''' </summary>
    Private Function GetspIndex(ByVal s As String) As spIndex
        If soSymbol.ContainsKey(s) Then
            Return soSymbol(s)
        Else
            Return New spIndex
        End If
    End Function

    Private Function GetSpread(ByVal sAccountNumber As String, ByVal sSymbol As String, ByVal oTxnType As BridgeTraderInterfaces.BridgeTraderTxnTypes, ByVal oValueType As IxroLor.PriceValueTypes) As Double
        Dim h As New spSpread
        Dim v As Double = 0
        Dim g As spIndex = GetspIndex(sSymbol)
        Dim e As spSpreadList = Nothing
        Dim f As spSpreadD = Nothing
        Dim bFound As Boolean = False

        ' A miss at any level leaves e or f at Nothing and h at its default, so later steps reuse
        ' only the levels that exist.
        soReceivedSpreads.TryGetValue(g.iMarketPlace, e)
        If e IsNot Nothing Then
            e.TryGetValue(sAccountNumber, f)
        End If
        If f IsNot Nothing Then
            If f.TryGetValue(oTxnType, h) Then
                bFound = True
            End If
        End If

        ' On a miss, h starts at zero and CalculateSpreads adds into it by reference. The result
        ' is stored, so later calls for the same marketplace, account and type skip the walk, even
        ' for another symbol on that marketplace.
        If Not bFound Then
            h.sAccountNumber = sAccountNumber
            h.oTransactionType = oTxnType
            CalculateSpreads(sAccountNumber, sSymbol, oTxnType, h)
            If f Is Nothing Then
                f = New spSpreadD
            End If
            f(oTxnType) = h
            If e Is Nothing Then
                e = New spSpreadList
            End If
            e(sAccountNumber) = f
            soReceivedSpreads(g.iMarketPlace) = e
        End If

        ' Every value type other than Ask reads the bid figure.
        Select Case oValueType
            Case IxroLor.PriceValueTypes.Ask
                v = h.dSpotAskSpread
            Case Else
                v = h.dSpotBidSpread
        End Select
        Return v
    End Function

    ''' <summary>
    ''' Adds the account's own entry for the symbol's index to oSpread, then, while soChangesMade is
    ''' True, recurses into a parent account so the amounts stack. Example: account 1001 has
    ''' PersonType 4, GroupNumber 20 and spot bid 0.5. Group 20 has bid 0.3 and a type matching no
    ''' branch, so the spot bid is 0.8.
    ''' </summary>
    Private Sub CalculateSpreads(ByVal sAccountNumber As String, ByVal sSymbol As String, ByVal oTxnType As BridgeTraderInterfaces.BridgeTraderTxnTypes, ByRef oSpread As spSpread)
        Dim j As accountInfoStruct
        If soAccounts IsNot Nothing Then
            Dim o As Collections.Hashtable = soAccounts.GetAccounts()
            ' With no account table, not even the account's own entry is added.
            If o Is Nothing Then Exit Sub
            ' CInt throws when the account text is not numeric.
            If o.ContainsKey(CInt(sAccountNumber)) Then
                j = CType(o(CInt(sAccountNumber)), accountInfoStruct)
            End If
        End If

        Dim u As spIndex = GetspIndex(sSymbol)
        Dim sir As New spSpreadIndex
        With sir
            .sAccountNumber = sAccountNumber
            .oTransactionType = oTxnType

            If soSpread.ContainsKey(u) Then
                Dim soD As Dictionary(Of spSpreadIndex, spSpread) = soSpread(u)
                If soD.ContainsKey(sir) Then
                    Dim oS As spSpread = soD(sir)
                    oSpread.dSpotBidSpread += oS.dSpotBidSpread
                    oSpread.dSpotAskSpread += oS.dSpotAskSpread
                End If
            End If
        End With

        ' After a Spread-only import, only the account's own entry counts.
        If Not soChangesMade Then Exit Sub

        ' Types 1 and 6, and type 4 without a group, inherit from the office number; these checks
        ' use Or, so every condition is evaluated.
        If j.PersonType = 1 Or (j.PersonType = 4 And j.GroupNumber <= 0) Or j.PersonType = 6 Then
            CalculateSpreads(j.OfficeNumber.ToString, sSymbol, oTxnType, oSpread)
        ElseIf j.PersonType = 2 Or j.PersonType = 5 Then
            CalculateSpreads("0", sSymbol, oTxnType, oSpread)
        ElseIf j.PersonType = 4 And j.GroupNumber > 0 Then
            CalculateSpreads(j.GroupNumber.ToString, sSymbol, oTxnType, oSpread)
        End If
    End Sub

    ''' <summary>
    ''' The four getters differ only in the transaction type and price side passed to GetSpread.
    ''' </summary>
    Public Function SpotBidIncrement(ByVal AccountNumber As String, ByVal Symbol As String) As Double Implements BridgeTraderInterfaces.ISpreads.SpotBidIncrement
        Return GetSpread(AccountNumber, Symbol, BridgeTraderInterfaces.BridgeTraderTxnTypes.Spot, IxroLor.PriceValueTypes.Bid)
    End Function

    Public Function SpotAskIncrement(ByVal AccountNumber As String, ByVal Symbol As String) As Double Implements BridgeTraderInterfaces.ISpreads.SpotAskIncrement
        Return GetSpread(AccountNumber, Symbol, BridgeTraderInterfaces.BridgeTraderTxnTypes.Spot, IxroLor.PriceValueTypes.Ask)
    End Function

    Public Function OptionBidIncrement(ByVal AccountNumber As String, ByVal Symbol As String) As Double Implements BridgeTraderInterfaces.ISpreads.OptionBidIncrement
        Return GetSpread(AccountNumber, Symbol, BridgeTraderInterfaces.BridgeTraderTxnTypes.Option, IxroLor.PriceValueTypes.Bid)
    End Function

    Public Function OptionAskIncrement(ByVal AccountNumber As String, ByVal Symbol As String) As Double Implements BridgeTraderInterfaces.ISpreads.OptionAskIncrement
        Return GetSpread(AccountNumber, Symbol, BridgeTraderInterfaces.BridgeTraderTxnTypes.Option, IxroLor.PriceValueTypes.Ask)
    End Function

End Class
