' Implements the ICompanyPrices members of the class, which expose its prices, settings models and
' symbol and move them to and from XML. Export builds one root element, named according to the XML
' format, and appends a prices node and a settings node as the export options allow. When another
' ICompanyPrices is passed, each part is written as a diff instead, and an empty diff is left out.
' Import parses a string, takes its root element and hands each recognised child to the prices
' object or the settings collection, either replacing or merging. Settings lookups and
' BuildSettings both work from the first entry of the settings collection.
Imports IxroLor
Imports System.Xml

Partial Public Class CCompanyPrices
    Implements ICompanyPrices, IDisposable

#Region "Interface ICompanyPrices"
    ''' <summary>
    ''' Takes the symbol from the first settings model and falls back to the prices' symbol when
    ''' that is empty. The name is then looked up in the remote's full symbol table, so the result
    ''' is Nothing when there is no symbol or no remote.
    ''' </summary>
    Private ReadOnly Property Symbol() As ISymbol Implements IxroLor.ICompanyPrices.Symbol
        Get
            Dim vResult As ISymbol

            Dim vSymbol As String = ""
            If Not _settingsCollection Is Nothing Then
                If Not (_settingsCollection(0) Is Nothing) Then vSymbol = _settingsCollection(0).Symbol
            End If
            If vSymbol.Length = 0 And Not _prices Is Nothing Then
                vSymbol = _prices.Symbol
            End If
            If String.IsNullOrEmpty(vSymbol) Then
                vResult = Nothing
            Else
                vResult = _remote?.GetAllSymbols()(vSymbol)
            End If
            Return vResult
        End Get
    End Property

    Private Property ExportOptions() As ExportOptionValues Implements IxroLor.ICompanyPrices.ExportOptions
        Get
            ExportOptions = _exportOptions
        End Get
        Set(ByVal Value As ExportOptionValues)
            _exportOptions = Value
        End Set
    End Property

    Private Property UseSettingsModel() As Integer Implements IxroLor.ICompanyPrices.UseSettingsModel
        Get
            ' Both accessors always throw with the mConstObsolete message, so callers must not
            ' touch this member.
            Throw New Exception(mConstObsolete)
        End Get
        Set(ByVal Value As Integer)
            Throw New Exception(mConstObsolete)
        End Set
    End Property

    Private Property Prices() As IPrices Implements IxroLor.ICompanyPrices.Prices
        Get
            Return _prices
        End Get
        Set(ByVal Value As IPrices)
            _prices = Value
        End Set
    End Property

    Private Property Settings() As ICompanySettings Implements IxroLor.ICompanyPrices.Settings
        Get
            Dim vSetting As ICompanySettings
            ' The indexer can yield Nothing even when the collection holds items, so the first
            ' enumerated item is taken as a fallback.
            vSetting = _settingsCollection(0)
            If vSetting Is Nothing Then
                If _settingsCollection.Count > 0 Then
                    For Each vSetting In CType(_settingsCollection, CCompanySettingsCollection)
                        Exit For
                    Next
                End If
            End If
            ' With no settings at all, a default CCompanySettings owned by this instance is added
            ' and the collection refreshed, so later reads find it instead of creating another.
            If vSetting Is Nothing Then
                Dim vownSettings As ICompanySettings = New CCompanySettings(Me)
                _settingsCollection.Add(vownSettings)
                CType(_settingsCollection, CCompanySettingsCollection).Refresh()
                Return vownSettings
            Else
                Return vSetting
            End If

        End Get
        Set(ByVal Value As ICompanySettings)
            ' The setter appends to the collection rather than replacing the current first entry.
            _settingsCollection.Add(Value)
        End Set
    End Property

    Private Property SettingsModels() As ICompanySettingsCollection Implements IxroLor.ICompanyPrices.SettingsModels
        Get
            Return _settingsCollection
        End Get
        Set(ByVal Value As ICompanySettingsCollection)
            _settingsCollection = Value
        End Set
    End Property

    Private Property XMLFormat() As FxBXMLFormat Implements IxroLor.ICompanyPrices.XMLFormat
        Get
            XMLFormat = _xmlFormat
        End Get
        Set(ByVal Value As FxBXMLFormat)
            _xmlFormat = Value
        End Set
    End Property

    Private Function ICompanyPrices_ExportXml() As String Implements IxroLor.ICompanyPrices.ExportXml
        Dim vDoc As New XmlDocument
        Dim vNode As XmlNode
        vNode = Me.ExportNode(vDoc)
        Return vNode.OuterXml
    End Function

    Private Function ICompanyPrices_ExportXmlDiff(CompanyPrices As IxroLor.ICompanyPrices) As String Implements IxroLor.ICompanyPrices.ExportXmlDiff
        Dim vDoc As New XmlDocument
        Dim vNode As XmlNode
        vNode = Me.ExportNode(vDoc, CompanyPrices)
        Return vNode.OuterXml
    End Function

    Private Sub ICompanyPrices_ImportXml(ByVal Xml As String) Implements IxroLor.ICompanyPrices.ImportXml
        ImportXmlCore(Xml, True)
    End Sub

    Private Sub ICompanyPrices_ImportXmlMerge(ByVal Xml As String) Implements IxroLor.ICompanyPrices.ImportXmlMerge
        ImportXmlCore(Xml, False)
    End Sub

    ''' <summary>
    ''' Only the root element of the document is imported. Empty or Nothing xml still calls
    ''' ImportNode with Nothing, which changes nothing.
    ''' </summary>
    Private Sub ImportXmlCore(ByVal xml As String, ByVal replaceAll As Boolean)
        Dim vDoc As New XmlDocument
        ' With no resolver, LoadXml does not fetch external DTDs or entities named in the input.
        vDoc.XmlResolver = Nothing
        Dim vNodes As XmlNode = Nothing
        If Len(xml) > 0 Then
            vDoc.LoadXml(xml)
            ' Only the document element is passed on; with empty input vNodes stays Nothing and
            ' ImportNode does nothing.
            If vDoc.ChildNodes.Count > 0 Then
                vNodes = vDoc.DocumentElement
            End If
        End If
        ImportNode(vNodes, replaceAll)
    End Sub

    ''' <summary>
    ''' Returns the root element created in doc. Diff mode requires compareTo's prices and settings
    ''' to be the concrete CPrices and CCompanySettingsCollection, because of the casts.
    ''' </summary>
    Friend Function ExportNode(ByRef doc As XmlDocument, Optional ByRef compareTo As ICompanyPrices = Nothing) As XmlNode
        Dim vResult As XmlNode = Nothing
        Dim vRoot As XmlNode
        Dim vNode As XmlNode
        Dim vPrices As CPrices
        Dim vSettings As CCompanySettingsCollection

        If _xmlFormat = FxBXMLFormat.FXBFORMAT Then
            vRoot = CreateXmlElement(doc, mConstMelneVio)
        Else
            vRoot = CreateXmlElement(doc, mConstCompanyPrices)
        End If

        ' All covers both sections, while PricesOnly and SettingsOnly each enable one. Any other
        ' option value yields a bare root element.
        If _exportOptions = ExportOptionValues.All Or _exportOptions = ExportOptionValues.PricesOnly Then
            ' The format is pushed down before exporting so the child node is written in the same
            ' format as the root.
            _prices.XMLFormat = _xmlFormat
            vPrices = CType(_prices, CPrices)
            If compareTo IsNot Nothing Then
                vNode = vPrices.PriceData.ExportXml(CType(compareTo.Prices, CPrices).PriceData)
                ' A diff with no children and no attributes means nothing changed, so no prices
                ' element is emitted.
                If vNode.ChildNodes.Count = 0 And vNode.Attributes.Count = 0 Then
                    vNode = Nothing
                End If
            Else
                vNode = vPrices.PriceData.BuildXmlNode(doc)
            End If
            If vNode IsNot Nothing Then
                ' The child node may belong to another XmlDocument, and AppendChild rejects
                ' foreign nodes, so a deep copy is imported into doc first.
                vRoot.AppendChild(doc.ImportNode(vNode, True))
            End If
        End If

        If _exportOptions = ExportOptionValues.All Or _exportOptions = ExportOptionValues.SettingsOnly Then
            _settingsCollection.XMLFormat = _xmlFormat
            vSettings = CType(_settingsCollection, CCompanySettingsCollection)
            If compareTo IsNot Nothing Then
                vNode = vSettings.BuildDiffXmlNode(compareTo.SettingsModels)
                ' As with prices, an empty settings diff is dropped rather than written as an
                ' empty element.
                If vNode.ChildNodes.Count = 0 And vNode.Attributes.Count = 0 Then
                    vNode = Nothing
                End If
            Else
                vNode = vSettings.BuildXmlNode(doc, False)
            End If
            If vNode IsNot Nothing Then
                vRoot.AppendChild(doc.ImportNode(vNode, True))
            End If
        End If

        vResult = vRoot
        Return vResult
    End Function

    ''' <summary>
    ''' Children with any other name are ignored. In replace mode the prices object is rebuilt from
    ''' scratch, discarding the old data. In merge mode the existing prices object merges the
    ''' child's XML text.
    ''' </summary>
    Friend Sub ImportNode(ByRef node As XmlNode, ByVal replaceAll As Boolean)
        Dim vNon As XmlNode
        Dim vName As String
        If node IsNot Nothing Then
            For Each vNon In node.ChildNodes
                vName = vNon.Name
                Select Case vName
                    Case mConstPrices, mConstPriceData
                        If replaceAll Then
                            _prices = New CPrices(Me)
                            CType(_prices, CPrices).PriceData.ReadXmlNode(vNon, replaceAll)
                        Else
                            _prices.ImportXmlMerge(vNon.OuterXml)
                        End If
                    Case mConstSettingsModels, mConstSettings, mConstCompanySettings, mConstSettingsCollection
                        CType(_settingsCollection, CCompanySettingsCollection).ImportXmlNode(vNon, replaceAll)
                End Select
            Next
        End If
    End Sub
#End Region

    Public Property GUID() As System.Guid
        Get
            Return _guid
        End Get
        Set(ByVal Value As System.Guid)
            _guid = Value
        End Set
    End Property

    Public ReadOnly Property ConfiguredTenors() As ICompanySettings
        Get
            Dim vTenors As ArrayList = Nothing
            ' The tenor list is read from configuration only when both the remote and its link
            ' exist. Otherwise it stays Nothing and BuildSettings keeps the copied entries.
            If _remote IsNot Nothing Then
                If _remote.BridgeTraderLink IsNot Nothing Then
                    vTenors = GetConfigurationArrayList2("", "", "")
                End If
            End If
            Return BuildSettings(vTenors, GetNow())
        End Get
    End Property

    ''' <summary>
    ''' Works on a copy of the first settings model, made by an XML round trip, so the stored model
    ''' is not changed. That first entry must exist. Given tenors {"1M","3M"} where only 1M has
    ''' settings at asOf, the result holds one entry tagged "1M".
    ''' </summary>
    Friend Function BuildSettings(ByVal tenors As ArrayList, ByVal asOf As DateTime) As ICompanySettings
        Dim vResult As ICompanySettings
        Dim vTenor As String
        Dim vPricesSettings As IPricesSettings
        Dim vIndex As Integer

        vResult = New CCompanySettings(Me)
        vResult.ImportXml(_settingsCollection(0).ExportXml())
        If tenors IsNot Nothing AndAlso tenors.Count > 0 Then
            vResult.ClearSettings()
            For Each vTenor In tenors
                vPricesSettings = _settingsCollection(0).PricesSettings(vTenor, asOf)
                If vPricesSettings IsNot Nothing Then
                    CType(vPricesSettings, CPricesSettings).Tenor = vTenor
                    vResult.Add(vPricesSettings)
                End If
            Next
        Else
            vIndex = 0
            ' Without a tenor list, the copied entries are tagged by position: three entries
            ' become "1", "2" and "3".
            For Each vSetting As IPricesSettings In DirectCast(vResult, IEnumerable)
                vIndex += 1
                CType(vSetting, CPricesSettings).Tenor = CStr(vIndex) & ""
            Next
        End If
        Return vResult
    End Function

    Private ReadOnly Property ICompanyPrices_AccountNumber() As String Implements IxroLor.ICompanyPrices.AccountNumber
        Get
            Dim vResult As String = Nothing
            ' An explicitly set account number wins. Otherwise the link's UserID is used, which is
            ' Nothing when the link is absent; with no remote the stored value, possibly Nothing,
            ' is returned.
            If _accountNumber Is Nothing And Not (_remote Is Nothing) Then
                If _remote.BridgeTraderLink IsNot Nothing Then
                    vResult = _remote.BridgeTraderLink.UserID
                End If
            Else
                vResult = _accountNumber
            End If
            Return vResult
        End Get
    End Property

    Friend Property AccountNumber() As String
        Get
            Return ICompanyPrices_AccountNumber
        End Get
        Set(ByVal Value As String)
            _accountNumber = Value
            ' The account cache is reset whenever the number changes, so values built for the
            ' previous account are not reused.
            _accountCache.Reset()
        End Set
    End Property

    Friend Function ResetSymbol(Optional ByVal refresh As Boolean = True) As Boolean
        Dim vSymbol As String = Nothing
        ' Passes an unset symbol and Nothing to TryResolveAccount and returns its result
        ' unchanged.
        Return TryResolveAccount(vSymbol, Nothing, refresh)
    End Function

End Class
