''' <summary>
''' Symbols Collection
''' </summary>
Public Class CSymbolCollection
    Implements IxroLor.ISymbolCollection
    ''' <summary>
    ''' Symbol keys in the order they were first added; slot 0 holds Nothing, so positions start at
    ''' 1 for both export order and numeric lookups.
    ''' </summary>
    Private mcolSymbols As ArrayList
    ''' <summary>
    ''' Maps each symbol key to its ISymbol object; this table, not the list, holds the current
    ''' object for a key.
    ''' </summary>
    Private mcolSymHash As Hashtable
    ''' <summary>
    ''' Maps a symbol's long name to its symbol key, so a lookup by long name can find the symbol.
    ''' </summary>
    Private mcolLNameXRef As Hashtable

#Region "Custom Properites"
    Private mFormat As IxroLor.FxBXMLFormat
#End Region

#Region "Load/Unload Objects"
    Public Sub New()
        mcolSymbols = New ArrayList
        ' Placeholder at index 0, so the first real symbol is at position 1, where ExportXML
        ' starts its loop.
        mcolSymbols.Add(Nothing)

        mcolSymHash = New Hashtable
        mcolLNameXRef = New Hashtable

    End Sub
#End Region

    Private mThisLock As New Object

    Private Sub ISymbolCollection_Add(ByVal Symbol As IxroLor.ISymbol) Implements IxroLor.ISymbolCollection.Add

        SyncLock mThisLock
            ' Adding a key that already exists replaces the stored object, but the key keeps its
            ' first position in the ordered list.
            mcolSymHash.Item(Symbol.Symbol) = Symbol
            If mcolSymbols.Contains(Symbol.Symbol) = False Then
                mcolSymbols.Add(Symbol.Symbol)          'add the index of the sym
            End If

            ' Empty long names get no cross-reference. If two symbols share a long name, the later
            ' one wins.
            If Len(Symbol.SymbolLongName) > 0 Then
                mcolLNameXRef.Item(Symbol.SymbolLongName) = Symbol.Symbol
            End If
        End SyncLock

    End Sub

    Private Function ISymbolCollection_Count() As Integer Implements IxroLor.ISymbolCollection.Count
        SyncLock mThisLock
            ' Counts the hash table rather than the list, so the Nothing placeholder is not
            ' counted.
            ISymbolCollection_Count = mcolSymHash.Count
        End SyncLock
    End Function

    Private Function ISymbolCollection_ExportXML() As String Implements IxroLor.ISymbolCollection.ExportXML
        Dim xmldoc As New Xml.XmlDocument
        Dim node As Xml.XmlNode
        node = CreateXmlElement(xmldoc, XML_ROOT)
        Dim Sym As CSymbol
        Dim max, i As Integer
        SyncLock mThisLock
            max = mcolSymbols.Count - 1
            i = 1
            Do While i <= max
                ' Walks keys in insertion order and fetches each object from the hash table, which
                ' gives a stable export order.
                Sym = mcolSymHash(CStr(mcolSymbols(i)))
                ' hard set auto sim format so that we get the xml upline
                Sym.XMLFormat = mFormat
                node.AppendChild(Sym.BuildXmlNode(xmldoc))
                i = i + 1
            Loop
        End SyncLock
        xmldoc.AppendChild(node)
        Return xmldoc.OuterXml
    End Function

    Private Sub ISymbolCollection_ImportXML(ByVal Xml As String) Implements IxroLor.ISymbolCollection.ImportXML
        Dim xmldoc As New System.Xml.XmlDocument
        Dim root As System.Xml.XmlNode = Nothing
        Dim node As System.Xml.XmlNode
        Dim Sym As IxroLor.ISymbol
        Dim i As Short
        Dim max As Short

        If Len(Xml) > 0 Then

            ' With no resolver, LoadXml does not fetch external resources such as DTDs or
            ' entities.
            xmldoc.XmlResolver = Nothing
            xmldoc.LoadXml(Xml)
            If xmldoc.ChildNodes.Count > 0 Then
                root = xmldoc.DocumentElement
            End If

            ' Importing replaces all contents: the list, its placeholder and both tables are
            ' rebuilt. Empty input leaves the collection unchanged.
            SyncLock mThisLock
            mcolSymbols = New ArrayList
            mcolSymbols.Add(Nothing)
            mcolSymHash = New Hashtable
            mcolLNameXRef = New Hashtable
            max = root.ChildNodes.Count - 1
            i = 0
            Do While i <= max
                node = root.ChildNodes(i)
                Sym = New CSymbol
                Sym.ImportXML(node.OuterXml)
                ' Calling Add here takes mThisLock again on the same thread. SyncLock is
                ' re-entrant, so this does not deadlock.
                ISymbolCollection_Add(Sym)
                i = i + 1
            Loop
            End SyncLock
        End If

    End Sub

    Private ReadOnly Property ISymbolCollection_Item(ByVal Index As Object) As IxroLor.ISymbol Implements IxroLor.ISymbolCollection.Item
        Get
            SyncLock mThisLock
                Dim tKey As String = ResolveSymbolKey(Index)
                ' Leaves the result as Nothing when the index resolves to no key or to a key that
                ' is not stored.
                If tKey IsNot Nothing Then ISymbolCollection_Item = mcolSymHash(tKey)
            End SyncLock
        End Get
    End Property

    Private Function ISymbolCollection_Contains(ByVal Index As Object) As Boolean Implements IxroLor.ISymbolCollection.Contains
        Dim tSym As IxroLor.ISymbol
        SyncLock mThisLock
            Dim tKey As String = ResolveSymbolKey(Index)
            ' True only when the resolved key maps to a stored symbol.
            If tKey IsNot Nothing Then tSym = mcolSymHash.Item(tKey)
            If tSym Is Nothing Then
                ISymbolCollection_Contains = False
            Else
                ISymbolCollection_Contains = True
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' The format chosen here is written onto every symbol during ExportXML.
    ''' </summary>
    Private Property ISymbolCollection_XMLFormat() As IxroLor.FxBXMLFormat Implements IxroLor.ISymbolCollection.XMLFormat
        Get
            ISymbolCollection_XMLFormat = mFormat
        End Get
        Set(ByVal Value As IxroLor.FxBXMLFormat)
            mFormat = Value
        End Set
    End Property

    Private Sub CreateRootDocument(ByRef doc As Xml.XmlDocument)
        ' The parameter is ByRef, so the caller's variable receives a new document containing only
        ' the root element.
        doc = New Xml.XmlDocument
        Dim e = CreateXmlElement(doc, XML_ROOT)
        doc.AppendChild(e)
    End Sub

    ''' <summary>
    ''' A string index is first tried as a long name and otherwise used as a symbol key. For
    ''' example, if the long name "Alpha" maps to key "A", then "Alpha" resolves to "A". Any other
    ''' index is a position in the ordered list, so 1 gives the first symbol added and 0 gives
    ''' Nothing.
    ''' </summary>
    Private Function ResolveSymbolKey(ByVal Index As Object) As String
        SyncLock mThisLock
            Dim tSymbol As String
            Dim tKey As String
            If VarType(Index) = VariantType.String Then
                tKey = Index
                If mcolLNameXRef.ContainsKey(tKey) Then
                    tSymbol = mcolLNameXRef.Item(tKey)
                Else
                    tSymbol = tKey
                End If
            Else
                tSymbol = mcolSymbols(Index)
            End If
            Return tSymbol
        End SyncLock
    End Function
End Class
