''' <summary>
''' Holds one trading symbol's settings behind the IxroLor.ISymbol interface. It derives the two
''' currency legs, a G10 check and pip size from those settings, and saves and loads itself as XML.
''' Export runs ExportXML → BuildXmlNode, which writes either child elements or attributes depending
''' on XMLFormat and skips any field still at its Clear default. Import runs ImportXML →
''' ReadXmlNode, which resets through Clear first, so a field missing from the XML gets that same
''' default back. ReadXmlNode picks the layout from the node name, not from XMLFormat, and CCY1,
''' CCY2 and IsG10 are recomputed from SymbolLongName and BaseCurrency on every read.
''' </summary>
Public Class CSymbol
    Implements IxroLor.ISymbol
    Private mvarSymbol As String
    Private mvarSymbolLongName As String
    Private mvarFSSymbol As String
    Private mvarFSUseReciprocal As Boolean
    Private mvarFSMultiplier As Double
    Private mvarDXWeight As Short
    Private mvarProcessClass As String
    Private mvarSortKey As Short
    Private mvarDRateFlag As String
    Private mvarFRateFlag As String
    Private mvarTFSymbol As String
    Private mvarID As Integer
    ''' <summary>
    ''' Chooses which layout BuildXmlNode writes. Clear does not touch it, so it keeps its value
    ''' across ReadXmlNode.
    ''' </summary>
    Private mvarXMLFormat As IxroLor.FxBXMLFormat
    Private mvarDecimalPlaces As Integer
    Private mvarArielSymbol As String
    Private mvarAssetType As IxroLor.AssetTypes
    Private mvarSymbolDescription As String
    Private mvarBaseCurrency As String
    ''' <summary>
    ''' Items read from XML are strings; on export they are joined with commas into one value.
    ''' </summary>
    Private mvarProcessSourceIDs As ArrayList
    ''' <summary>
    ''' Used only by IsG10. The match is exact and case-sensitive, so "usd" is not treated as a G10
    ''' code.
    ''' </summary>
    Private ReadOnly _g10 As String() = {"USD", "EUR", "JPY", "GBP", "AUD", "NZD", "CAD", "CHF", "SEK", "NOK"}

    Public Sub New()
        ' Starting through Clear gives a new instance the same defaults that ReadXmlNode starts
        ' from.
        Clear()
    End Sub

    ''' <summary>
    ''' These defaults are the values BuildXmlNode treats as "nothing to write", so the two must
    ''' stay in step. ID and XMLFormat are not reset here, so ReadXmlNode keeps the previous ID when
    ''' the XML carries none.
    ''' </summary>
    Private Sub Clear()
        mvarSymbol = ""
        mvarSymbolLongName = ""
        mvarFSSymbol = ""
        mvarFSUseReciprocal = False
        mvarFSMultiplier = 0
        mvarDXWeight = 0
        mvarProcessClass = ""
        mvarSortKey = 0
        mvarDRateFlag = ""
        mvarFRateFlag = ""
        mvarTFSymbol = ""
        ' The default of 4 matches the `<> 4` tests in BuildXmlNode. A symbol with 4 places is
        ' never written and comes back as 4 on read, so changing one value needs the other changed
        ' too.
        mvarDecimalPlaces = 4
        mvarArielSymbol = ""
        ' BuildXmlNode tests AssetType with `>= 0`, so this default of 0 is still written out.
        mvarAssetType = CType(0, IxroLor.AssetTypes)
        mvarSymbolDescription = ""
        mvarBaseCurrency = ""
        ' A fresh list on every reset means a list handed out earlier through ProcessSourceIDs is
        ' not emptied or shared after a re-read.
        mvarProcessSourceIDs = New ArrayList
    End Sub

    Public Function GetPipSize(ByVal blnIgnoreMultiplier As Boolean) As Double

        Dim dblP As Double = 0
        ' The exponent drops an odd last digit. DecimalPlaces 5 gives 5 - 1 = 4, so 1/10^4 =
        ' 0.0001. DecimalPlaces 4 also gives 0.0001, and DecimalPlaces 3 gives 1/10^2 = 0.01.
        dblP = 1 / (10 ^ (Me.DecimalPlaces - (Me.DecimalPlaces Mod 2)))
        ' FSMultiplier defaults to 0, so unless it has been set, only the blnIgnoreMultiplier =
        ' True path returns a non-zero size. With 5 places and multiplier 10, the result is 0.0001
        ' * 10 = 0.001.
        If Not blnIgnoreMultiplier Then
            dblP = dblP * Me.FSMultiplier
        End If

        Return dblP

    End Function

#Region " Properties "

    Public Property ArielSymbol As String Implements IxroLor.ISymbol.ArielSymbol
        Get
            Return mvarArielSymbol
        End Get
        Set(ByVal Value As String)
            mvarArielSymbol = Value
        End Set
    End Property

    Public Property AssetType As IxroLor.AssetTypes Implements IxroLor.ISymbol.AssetType
        Get
            Return mvarAssetType
        End Get
        Set(ByVal Value As IxroLor.AssetTypes)
            mvarAssetType = Value
        End Set
    End Property

    Public Property SymbolDescription As String Implements IxroLor.ISymbol.SymbolDescription
        Get
            Return mvarSymbolDescription
        End Get

        Set(ByVal Value As String)
            mvarSymbolDescription = Value
        End Set
    End Property

    Public Property BaseCurrency As String Implements IxroLor.ISymbol.BaseCurrency
        Get
            Return mvarBaseCurrency
        End Get
        Set(ByVal Value As String)
            mvarBaseCurrency = Value
        End Set
    End Property

    Public Property DecimalPlaces() As Integer Implements IxroLor.ISymbol.DecimalPlaces
        Get
            Return mvarDecimalPlaces
        End Get
        Set(ByVal Value As Integer)
            mvarDecimalPlaces = Value
        End Set
    End Property

    Public Property DRateFlag As String Implements IxroLor.ISymbol.DRateFlag
        Get
            Return mvarDRateFlag
        End Get
        Set(ByVal Value As String)
            mvarDRateFlag = Value
        End Set
    End Property

    Public Property DXWeight As Short Implements IxroLor.ISymbol.DXWeight
        Get
            Return mvarDXWeight
        End Get
        Set(ByVal Value As Short)
            mvarDXWeight = Value
        End Set
    End Property

    Public Property FRateFlag As String Implements IxroLor.ISymbol.FRateFlag
        Get
            Return mvarFRateFlag
        End Get
        Set(ByVal Value As String)
            mvarFRateFlag = Value
        End Set
    End Property

    Public Property FSMultiplier() As Double Implements IxroLor.ISymbol.FSMultiplier
        Get
            Return mvarFSMultiplier
        End Get
        Set(ByVal Value As Double)
            mvarFSMultiplier = Value
        End Set
    End Property

    Public Property FSSymbol As String Implements IxroLor.ISymbol.FSSymbol
        Get
            Return mvarFSSymbol
        End Get
        Set(ByVal Value As String)
            mvarFSSymbol = Value
        End Set
    End Property

    Public Property FSUseReciprocal As Boolean Implements IxroLor.ISymbol.FSUseReciprocal
        Get
            Return mvarFSUseReciprocal
        End Get
        Set(ByVal Value As Boolean)
            mvarFSUseReciprocal = Value
        End Set
    End Property

    Public Property ID As Integer Implements IxroLor.ISymbol.ID
        Get
            Return mvarID
        End Get
        Set(ByVal Value As Integer)
            mvarID = Value
        End Set
    End Property

    Public Property ProcessClass As String Implements IxroLor.ISymbol.ProcessClass
        Get
            Return mvarProcessClass
        End Get
        Set(ByVal Value As String)
            mvarProcessClass = Value
        End Set
    End Property

    Public Property SortKey As Short Implements IxroLor.ISymbol.SortKey
        Get
            Return mvarSortKey
        End Get
        Set(ByVal Value As Short)
            mvarSortKey = Value
        End Set
    End Property

    Public Property Symbol As String Implements IxroLor.ISymbol.Symbol
        Get
            Return mvarSymbol
        End Get
        Set(ByVal Value As String)
            mvarSymbol = Value
        End Set
    End Property

    Public Property SymbolLongName As String Implements IxroLor.ISymbol.SymbolLongName
        Get
            Return mvarSymbolLongName
        End Get
        Set(ByVal Value As String)
            mvarSymbolLongName = Value
        End Set
    End Property

    ReadOnly Property [CCY1] As String Implements IxroLor.ISymbol.CCY1
        Get
            Dim ret As String = ""
            ' With no slash, the whole long name is treated as the first currency; an empty long
            ' name gives "".
            If Not Me.SymbolLongName.Contains("/") Then
                ret = Me.SymbolLongName
            Else
                ' Takes the text before the first slash, so "EUR/USD" gives "EUR".
                ret = Me.SymbolLongName.Substring(0, Me.SymbolLongName.IndexOf("/"))
            End If
            Return ret
        End Get
    End Property

    ReadOnly Property [CCY2] As String Implements IxroLor.ISymbol.CCY2
        Get
            Dim ret As String = ""
            If Not Me.SymbolLongName.Contains("/") Then
                ' A long name without a slash falls back to BaseCurrency for the second leg, even
                ' when BaseCurrency is "".
                ret = Me.BaseCurrency
            Else
                ' Takes everything after the first slash, so "EUR/USD" gives "USD" and "EUR/USD/X"
                ' gives "USD/X".
                ret = Me.SymbolLongName.Substring(Me.SymbolLongName.IndexOf("/") + 1)
            End If
            Return ret
        End Get
    End Property

    Public ReadOnly Property IsG10() As Boolean Implements IxroLor.ISymbol.IsG10
        Get
            ' Both legs must be in _g10. "EUR/USD" passes; "EUR/TRY" fails. A slash-less name
            ' passes only if both the long name and BaseCurrency are G10 codes.
            If Me._g10.Contains(Me.CCY1) AndAlso Me._g10.Contains(Me.CCY2) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property PipSize As Double Implements IxroLor.ISymbol.PipSize
        Get
            ' Same formula as GetPipSize(False), computed separately, so a change to one must be
            ' copied to the other.
            Return 1 / (10 ^ (Me.DecimalPlaces - (Me.DecimalPlaces Mod 2))) * Me.FSMultiplier
        End Get
    End Property

    Public Property TFSymbol As String Implements IxroLor.ISymbol.TFSymbol
        Get
            Return mvarTFSymbol
        End Get
        Set(ByVal Value As String)
            mvarTFSymbol = Value
        End Set
    End Property

    Public Property XMLFormat As IxroLor.FxBXMLFormat Implements IxroLor.ISymbol.XMLFormat
        Get
            Return mvarXMLFormat
        End Get
        Set(ByVal Value As IxroLor.FxBXMLFormat)
            mvarXMLFormat = Value
        End Set
    End Property

    Public Property ProcessSourceIDs As ArrayList Implements IxroLor.ISymbol.ProcessSourceIDs
        Get
            ' Returns the stored list itself, so callers that add to or remove from it change what
            ' BuildXmlNode exports.
            Return mvarProcessSourceIDs
        End Get
        Set(ByVal Value As ArrayList)
            mvarProcessSourceIDs = Value
        End Set
    End Property

#End Region

#Region "Persistence"

    Public Function ExportXML() As String Implements IxroLor.ISymbol.ExportXML

        Dim oXMLDoc As New System.Xml.XmlDocument

        ' The element is built from a fresh document and never appended to it. OuterXml therefore
        ' returns only the symbol's own markup, with no XML declaration.
        ExportXML = BuildXmlNode(oXMLDoc).OuterXml
    End Function

    Public Overloads Sub ImportXML(ByVal Xml As String) Implements IxroLor.ISymbol.ImportXML

        Dim oXMLDoc As New System.Xml.XmlDocument
        Dim oXMLNode As System.Xml.XmlNode = Nothing

        ' An empty or Nothing string (Len gives 0 for both) leaves the object completely
        ' unchanged, without even calling Clear.
        If Len(Xml) > 0 Then
            ' With no resolver, LoadXml does not fetch external DTDs or entities named in the
            ' input.
            oXMLDoc.XmlResolver = Nothing
            ' Malformed input makes LoadXml throw before ReadXmlNode runs, so the current field
            ' values stay as they were.
            oXMLDoc.LoadXml(Xml)

            If oXMLDoc.DocumentElement IsNot Nothing Then
                'Root node je DocumentElement
                oXMLNode = oXMLDoc.DocumentElement
            End If

            ' ReadXmlNode clears the object first, so any field the XML omits ends up at its Clear
            ' default rather than its old value.
            ReadXmlNode(oXMLNode)
        End If

    End Sub

    ''' <summary>
    ''' The document r is used only as the factory for new nodes; the returned node is not attached
    ''' to it.
    ''' </summary>
    Friend Function BuildXmlNode(ByRef r As System.Xml.XmlDocument) As System.Xml.XmlNode

        Dim nodeTmp As System.Xml.XmlNode = Nothing

        ' Only Version_1 gives the element layout. Every other XMLFormat value, including an unset
        ' one, gives the attribute layout below.
        If XMLFormat = IxroLor.FxBXMLFormat.Version_1 Then
            nodeTmp = CreateXmlElement(r, XML_ELEM_SYMBOL_NODE)

            If Me.ID <> 0 Then
                Call AppendXmlNumber(r, nodeTmp, XML_ELEM_ID, Me.ID)
            End If
            If Len(Me.Symbol) > 0 Then
                Call AppendXmlText(r, nodeTmp, XML_ELEM_SYMBOL, Me.Symbol)
            End If
            If Len(Me.SymbolLongName) > 0 Then
                Call AppendXmlText(r, nodeTmp, XML_ELEM_SYMBOL_LONG_NAME, Me.SymbolLongName)
            End If
            If Len(Me.DRateFlag) > 0 Then
                Call AppendXmlText(r, nodeTmp, XML_ELEM_DRATE_FLAG, Me.DRateFlag)
            End If
            If Len(Me.FRateFlag) > 0 Then
                Call AppendXmlText(r, nodeTmp, XML_ELEM_FRATE_FLAG, Me.FRateFlag)
            End If
            If Me.DXWeight <> 0 Then
                Call AppendXmlNumber(r, nodeTmp, XML_ELEM_DX_WEIGHT, Me.DXWeight)
            End If
            If Me.FSMultiplier <> 0 Then
                Call AppendXmlNumber(r, nodeTmp, XML_ELEM_FS_MULTIPLIER, Me.FSMultiplier)
            End If
            If Len(Me.FSSymbol) > 0 Then
                Call AppendXmlText(r, nodeTmp, XML_ELEM_FS_SYMBOL, Me.FSSymbol)
            End If
            If Me.FSUseReciprocal Then
                ' The element form stores the flag as the number 1, while the attribute form
                ' stores "True". ReadXmlNode passes either text to CBool, which accepts both.
                Call AppendXmlNumber(r, nodeTmp, XML_ELEM_FS_USE_RECIPROCAL, CDbl("1.0"))
            End If
            If Len(Me.ProcessClass) > 0 Then
                Call AppendXmlText(r, nodeTmp, XML_ELEM_PROCESS_CLASS, Me.ProcessClass)
            End If
            If Me.SortKey <> 0 Then
                Call AppendXmlNumber(r, nodeTmp, XML_ELEM_SORT_KEY, Me.SortKey)
            End If
            If Len(Me.TFSymbol) > 0 Then
                Call AppendXmlText(r, nodeTmp, XML_ELEM_TF_SYMBOL, Me.TFSymbol)
            End If
            ' Skipping 4 relies on Clear restoring 4 on read. The element form writes the text
            ' through CStr, whereas the attribute form passes the integer as-is.
            If Me.DecimalPlaces <> 4 Then
                Call AppendXmlText(r, nodeTmp, XML_ELEM_DECIMAL_PLACES, CStr(Me.DecimalPlaces))
            End If
            If Len(Me.ArielSymbol) > 0 Then
                Call AppendXmlText(r, nodeTmp, XML_ELEM_ARIEL_SYMBOL, Me.ArielSymbol)
            End If
            ' Unlike the other fields, this is written even at its default of 0; only negative
            ' values are left out.
            If CInt(Me.AssetType) >= 0 Then
                Call AppendXmlNumber(r, nodeTmp, XML_ELEM_ASSET_TYPE, CInt(Me.AssetType))
            End If
            If Len(Me.SymbolDescription) > 0 Then
                Call AppendXmlText(r, nodeTmp, XML_ELEM_SYMBOL_DESCRIPTION, Me.SymbolDescription)
            End If
            If Len(Me.BaseCurrency) > 0 Then
                Call AppendXmlText(r, nodeTmp, XML_ELEM_BASE_CURRENCY, Me.BaseCurrency)
            End If
            If Me.ProcessSourceIDs.Count > 0 Then
                ' The items are joined with commas, so a list holding 3 and 7 becomes "3,7". An
                ' item that itself contains a comma would split into two on read.
                Call AppendXmlText(r, nodeTmp, XML_ELEM_PROCESS_SOURCE_IDS, Join(Me.ProcessSourceIDs.ToArray(), ","))
            End If
        Else
            ' The attribute layout uses a different node name. That name is how ReadXmlNode later
            ' tells the two layouts apart.
            nodeTmp = CreateXmlElement(r, XML_ATTR_SYMBOL_NODE)

            If Me.ID <> 0 Then
                Call SetXmlAttribute(nodeTmp, XML_ATTR_ID, Me.ID)
            End If
            If Len(Me.Symbol) > 0 Then
                Call SetXmlAttribute(nodeTmp, XML_ATTR_SYMBOL, Me.Symbol)
            End If
            If Len(Me.SymbolLongName) > 0 Then
                Call SetXmlAttribute(nodeTmp, XML_ATTR_SYMBOL_LONG_NAME, Me.SymbolLongName)
            End If
            If Len(Me.DRateFlag) > 0 Then
                Call SetXmlAttribute(nodeTmp, XML_ATTR_DRATE_FLAG, Me.DRateFlag)
            End If
            If Len(Me.FRateFlag) > 0 Then
                Call SetXmlAttribute(nodeTmp, XML_ATTR_FRATE_FLAG, Me.FRateFlag)
            End If
            If Me.DXWeight <> 0 Then
                Call SetXmlAttribute(nodeTmp, XML_ATTR_DX_WEIGHT, Me.DXWeight)
            End If
            If Me.FSMultiplier <> 0 Then
                Call SetXmlAttribute(nodeTmp, XML_ATTR_FS_MULTIPLIER, Me.FSMultiplier)
            End If
            If Len(Me.FSSymbol) > 0 Then
                Call SetXmlAttribute(nodeTmp, XML_ATTR_FS_SYMBOL, Me.FSSymbol)
            End If
            If Me.FSUseReciprocal Then
                Call SetXmlAttribute(nodeTmp, XML_ATTR_FS_USE_RECIPROCAL, "True")
            End If
            If Len(Me.ProcessClass) > 0 Then
                Call SetXmlAttribute(nodeTmp, XML_ATTR_PROCESS_CLASS, Me.ProcessClass)
            End If
            If Me.SortKey <> 0 Then
                Call SetXmlAttribute(nodeTmp, XML_ATTR_SORT_KEY, Me.SortKey)
            End If
            If Len(Me.TFSymbol) > 0 Then
                Call SetXmlAttribute(nodeTmp, XML_ATTR_TF_SYMBOL, Me.TFSymbol)
            End If
            If Me.DecimalPlaces <> 4 Then
                Call SetXmlAttribute(nodeTmp, XML_ATTR_DECIMAL_PLACES, Me.DecimalPlaces)
            End If
            If Len(Me.ArielSymbol) > 0 Then
                Call SetXmlAttribute(nodeTmp, XML_ATTR_ARIEL_SYMBOL, Me.ArielSymbol)
            End If
            If CInt(Me.AssetType) >= 0 Then
                Call SetXmlAttribute(nodeTmp, XML_ATTR_ASSET_TYPE, Me.AssetType)
            End If
            If Len(Me.SymbolDescription) > 0 Then
                Call SetXmlAttribute(nodeTmp, XML_ATTR_SYMBOL_DESCRIPTION, Me.SymbolDescription)
            End If
            If Len(Me.BaseCurrency) > 0 Then
                Call SetXmlAttribute(nodeTmp, XML_ATTR_BASE_CURRENCY, Me.BaseCurrency)
            End If
            If Me.ProcessSourceIDs.Count > 0 Then
                Call SetXmlAttribute(nodeTmp, XML_ATTR_PROCESS_SOURCE_IDS, Join(Me.ProcessSourceIDs.ToArray(), ","))
            End If
        End If

        Return nodeTmp

    End Function

    Friend Sub ReadXmlNode(ByRef r As System.Xml.XmlNode)

        Dim x As System.Xml.XmlNode
        Dim a As System.Xml.XmlAttribute
        ' Clear runs before the Nothing check, so a Nothing node still resets the object to
        ' defaults.
        Clear()

        If r Is Nothing Then Exit Sub

        ' The layout is detected from the node name alone. A node with any other name is read as
        ' the element layout.
        If r.Name = XML_ATTR_SYMBOL_NODE Then
            'Nacist atributy symbolu
            For Each a In r.Attributes
                ' Attribute names that match no case are skipped without error.
                Select Case a.Name
                    Case XML_ATTR_ID
                        Me.ID = ParseInt32(a.Value)
                    Case XML_ATTR_SYMBOL
                        Me.Symbol = a.Value
                    Case XML_ATTR_SYMBOL_LONG_NAME
                        Me.SymbolLongName = a.Value
                    Case XML_ATTR_DRATE_FLAG
                        Me.DRateFlag = a.Value
                    Case XML_ATTR_FRATE_FLAG
                        Me.FRateFlag = a.Value
                    Case XML_ATTR_DX_WEIGHT
                        Me.DXWeight = ParseInt16(a.Value)
                    Case XML_ATTR_FS_MULTIPLIER
                        ' Falls back to 0 on bad text, the same value Clear sets, so BuildXmlNode
                        ' then omits it again.
                        Me.FSMultiplier = ParseDoubleOrDefault(a.Value, 0)
                    Case XML_ATTR_FS_SYMBOL
                        Me.FSSymbol = a.Value
                    Case XML_ATTR_FS_USE_RECIPROCAL
                        ' CBool accepts "True"/"False" and numeric text, and throws on anything
                        ' else.
                        Me.FSUseReciprocal = CBool(a.Value)
                    Case XML_ATTR_PROCESS_CLASS
                        Me.ProcessClass = a.Value
                    Case XML_ATTR_SORT_KEY
                        Me.SortKey = ParseInt16(a.Value)
                    Case XML_ATTR_TF_SYMBOL
                        Me.TFSymbol = a.Value
                    Case XML_ATTR_DECIMAL_PLACES
                        Me.DecimalPlaces = ParseInt32(a.Value)
                    Case XML_ATTR_ARIEL_SYMBOL
                        Me.ArielSymbol = a.Value
                    Case XML_ATTR_ASSET_TYPE
                        ' CInt throws on non-numeric text. The number is cast to AssetTypes
                        ' without checking it is a defined member.
                        Me.AssetType = CType(CInt(a.Value), IxroLor.AssetTypes)
                    Case XML_ATTR_SYMBOL_DESCRIPTION
                        Me.SymbolDescription = a.Value
                    Case XML_ATTR_BASE_CURRENCY
                        Me.BaseCurrency = a.Value
                    Case XML_ATTR_PROCESS_SOURCE_IDS
                        ' An empty attribute value splits into one empty-string item, not an empty
                        ' list.
                        Dim str() As String = a.Value.Split(","c)
                        ' The split items are copied into a new list, so Add and Remove work on
                        ' the resulting list.
                        mvarProcessSourceIDs = New ArrayList(str)
                End Select
            Next
        Else
            'Nacist data objektu
            For Each x In r.ChildNodes
                ' Child names that match no case, including comments and whitespace nodes, are
                ' ignored. If an element repeats, the last one wins.
                Select Case x.Name
                    Case XML_ELEM_ID
                        Me.ID = ParseInt32(x.InnerText)
                    Case XML_ELEM_SYMBOL
                        Me.Symbol = x.InnerText
                    Case XML_ELEM_SYMBOL_LONG_NAME
                        Me.SymbolLongName = x.InnerText
                    Case XML_ELEM_DRATE_FLAG
                        Me.DRateFlag = x.InnerText
                    Case XML_ELEM_FRATE_FLAG
                        Me.FRateFlag = x.InnerText
                    Case XML_ELEM_DX_WEIGHT
                        Me.DXWeight = ParseInt16(x.InnerText)
                    Case XML_ELEM_FS_MULTIPLIER
                        Me.FSMultiplier = ParseDoubleOrDefault(x.InnerText, 0)
                    Case XML_ELEM_FS_SYMBOL
                        Me.FSSymbol = x.InnerText
                    Case XML_ELEM_FS_USE_RECIPROCAL
                        ' Reads the numeric 1 that the element form writes for True; CBool treats
                        ' any non-zero number as True.
                        Me.FSUseReciprocal = CBool(x.InnerText)
                    Case XML_ELEM_PROCESS_CLASS
                        Me.ProcessClass = x.InnerText
                    Case XML_ELEM_SORT_KEY
                        Me.SortKey = ParseInt16(x.InnerText)
                    Case XML_ELEM_TF_SYMBOL
                        Me.TFSymbol = x.InnerText
                    Case XML_ELEM_DECIMAL_PLACES
                        Me.DecimalPlaces = ParseInt32(x.InnerText)
                    Case XML_ELEM_ARIEL_SYMBOL
                        Me.ArielSymbol = x.InnerText
                    Case XML_ELEM_ASSET_TYPE
                        ' Same cast as in the attribute branch: non-numeric text throws, and
                        ' out-of-range numbers are kept as they are.
                        Me.AssetType = CType(CInt(x.InnerText), IxroLor.AssetTypes)
                    Case XML_ELEM_SYMBOL_DESCRIPTION
                        Me.SymbolDescription = x.InnerText
                    Case XML_ELEM_BASE_CURRENCY
                        Me.BaseCurrency = x.InnerText
                    Case XML_ELEM_PROCESS_SOURCE_IDS
                        Dim str() As String = x.InnerText.Split(","c)
                        ' This builds the list the same way as the attribute branch: the list can
                        ' grow and all of its items are strings.
                        mvarProcessSourceIDs = New ArrayList(str)
                End Select
            Next
        End If

    End Sub

#End Region

End Class
