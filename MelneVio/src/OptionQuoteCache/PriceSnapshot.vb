' Holds one snapshot of quote data: prices keyed by PriceValueTypes, modifiers keyed by
' PriceModifierTypes, and descriptive fields, all guarded by a single lock object. Every setter
' that really changes a value advances Revision and discards the copy memoized by GetCachedCopy.
' Price and modifier writes also advance ModifierRevision and discard the spot dictionary built
' lazily by BuildSpotCaches. BuildXmlNode writes the snapshot in one of two layouts chosen by
' _xmlFormat: attributes on an XmlPriceDataNode element, or child elements under XmlPricesNode for
' Version_1. ReadXmlNode and LoadFromXmlText read either layout back through the same setters, so
' loading advances the revisions as well.
Imports MelneVio
Imports IxroLor
Imports MelneVio.modSharedFunctions
Imports System.Xml

Namespace Global.OptionQuoteCache
    Friend Class PriceSnapshot

        ''' <summary>
        ''' Chooses the layout in BuildXmlNode: Version_1 writes child elements and any other value
        ''' writes attributes. The copy constructor does not copy it, and ExportXml briefly imposes
        ''' this instance's value on the other snapshot.
        ''' </summary>
        Friend _xmlFormat As FxBXMLFormat
        Friend IsEnabled As Boolean

        ''' <summary>
        ''' A missing key reads as 0.0 through optValue, so callers and BuildXmlNode cannot tell an
        ''' absent price from a zero one.
        ''' </summary>
        Private _prices As Dictionary(Of PriceValueTypes, Double)
        ''' <summary>
        ''' Nothing means the spot dictionary has not been built yet. BuildSpotCaches fills it, and
        ''' any price write, modifier write, onPXRateUpdate or Initialize resets it to Nothing.
        ''' </summary>
        Private _spotPricesCache As Dictionary(Of PriceValueTypes, CPrices.spotPriceCacheBase)

        ''' <summary>
        ''' Follows the same read rules as _prices: a missing modifier reads as 0.0 through
        ''' GetModifier.
        ''' </summary>
        Private _adjustments As Dictionary(Of PriceModifierTypes, Double)

        ''' <summary>
        ''' Starts at Integer.MinValue and is advanced only by CacheCleared, which wraps from
        ''' MaxValue back to MinValue. Compare revisions for inequality, never for order.
        ''' </summary>
        Private _cacheVersion As Integer = Integer.MinValue
        ''' <summary>
        ''' Advances only on price writes, modifier writes, onPXRateUpdate, and an Initialize that
        ''' clears non-empty dictionaries. Metadata setters leave it alone.
        ''' </summary>
        Private _adjCacheVersion As Integer = Integer.MinValue
        ''' <summary>
        ''' Memoized copy handed out by GetCachedCopy. Setting it to Nothing forces the next call to
        ''' build a fresh copy from the current state.
        ''' </summary>
        Private _next As PriceSnapshot

        Private _timeStamp As Date
        Private _note As String = ""
        Private _valueDate As Date
        Private _currency As String = ""
        Private _source As String = ""
        Private _precision As Integer
        Private _identifier As String = ""
        Private _tag As String = ""

        ''' <summary>
        ''' Every member takes this lock. Monitor locks are reentrant, so nested calls on the same
        ''' thread do not block: BuildXmlNode reading properties, ReadXmlNode calling Initialize,
        ''' BuildSpotCaches calling getSpotPricesCacheFromPrice.
        ''' </summary>
        Private objectLock As New Object

        ''' <summary>
        ''' On a new instance _prices is still Nothing, so Initialize skips its clearing branch.
        ''' Date.FromOADate(0) differs from the default Date value held in _timeStamp and
        ''' _valueDate, so the Timestamp and ValueDate sets each advance the revision. A fresh
        ''' object therefore reports Revision = Integer.MinValue + 2.
        ''' </summary>
        Sub New()
            Initialize()
        End Sub

        Private Sub New(ByRef r As PriceSnapshot)
            Me.New()
            SyncLock r.objectLock
                Me.Identifier = r.Identifier
                Me.Tag = r.Tag
                Me.Source = r.Source
                Me.Timestamp = r.Timestamp
                Me.ValueDate = r.ValueDate
                Me.Currency = r.Currency
                Me.Note = r.Note
                Me.Precision = r.Precision

                ' This must come after the property sets; if moved earlier, those sets would
                ' advance the copied counters past r's values.
                Me._cacheVersion = r._cacheVersion
                Me._adjCacheVersion = r._adjCacheVersion
                ' Entries are copied one by one into new dictionaries, so later writes to either
                ' snapshot do not show in the other. _spotPricesCache is not copied and stays
                ' Nothing.
                Me._prices = New Dictionary(Of PriceValueTypes, Double)
                Me._adjustments = New Dictionary(Of PriceModifierTypes, Double)
                For Each kvp As KeyValuePair(Of PriceValueTypes, Double) In r._prices
                    _prices.Add(kvp.Key, kvp.Value)
                Next
                For Each kvp As KeyValuePair(Of PriceModifierTypes, Double) In r._adjustments
                    _adjustments.Add(kvp.Key, kvp.Value)
                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' The dictionaries are replaced directly rather than through the setters. Clearing prices
        ''' or modifiers that held entries advances both revisions and drops _next; the other fields
        ''' do that only through their property sets, and only when their values differ.
        ''' </summary>
        Private Sub Initialize()
            SyncLock Me.objectLock
                Identifier = ""
                Tag = ""
                Source = ""
                ' Testing _prices for Nothing separates the constructor's first call from a later
                ' reset. _adjustments is only read here once _prices exists, because both are
                ' always assigned together.
                If _prices IsNot Nothing AndAlso (_prices.Count > 0 OrElse _adjustments.Count > 0) Then
                    _next = Nothing
                    AdjustmentsChanged()
                    CacheCleared()
                End If
                _prices = New Dictionary(Of PriceValueTypes, Double)
                _adjustments = New Dictionary(Of PriceModifierTypes, Double)
                ' Precision is not reset here. A ReadXmlNode call with x True therefore keeps the
                ' previous Precision unless the XML supplies one.
                Timestamp = Date.FromOADate(0)
                ValueDate = Date.FromOADate(0)
                Currency = ""
                Note = ""
                ' The spot dictionary is dropped on every call, even when no prices were held.
                _spotPricesCache = Nothing
            End SyncLock
        End Sub

        ''' <summary>
        ''' Repeated calls with no effective change in between return the same instance. After any
        ''' change clears _next, the next call builds a new copy via the private constructor.
        ''' </summary>
        Friend Function GetCachedCopy() As PriceSnapshot
            SyncLock Me.objectLock
                If Me._next Is Nothing Then
                    Me._next = New PriceSnapshot(Me)
                End If
                Return Me._next
            End SyncLock
        End Function

        ''' <summary>
        ''' Does not lock itself and relies on the caller holding objectLock, which every shown
        ''' caller does. Example: at Integer.MaxValue the next call sets Integer.MinValue instead of
        ''' overflowing.
        ''' </summary>
        Private Sub CacheCleared()
            If _cacheVersion = Integer.MaxValue Then
                _cacheVersion = Integer.MinValue
            Else
                _cacheVersion += 1
            End If
        End Sub

        ''' <summary>
        ''' Same wrap rule as CacheCleared, applied to the modifier revision; the caller must hold
        ''' the lock.
        ''' </summary>
        Private Sub AdjustmentsChanged()
            If _adjCacheVersion = Integer.MaxValue Then
                _adjCacheVersion = Integer.MinValue
            Else
                _adjCacheVersion += 1
            End If
        End Sub

        ''' <summary>
        ''' Reading under the lock returns a value consistent with whatever setter last completed.
        ''' </summary>
        Friend ReadOnly Property Revision() As Integer
            Get
                SyncLock Me.objectLock
                    Return _cacheVersion
                End SyncLock
            End Get
        End Property

        Friend ReadOnly Property ModifierRevision() As Integer
            Get
                SyncLock Me.objectLock
                    Return _adjCacheVersion
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Every metadata setter follows this pattern. Assigning the current value does nothing, so
        ''' _next and Revision survive. A real change drops _next and advances only Revision;
        ''' ModifierRevision and the spot dictionary are left as they are.
        ''' </summary>
        Friend Property Timestamp() As Date
            Get
                SyncLock Me.objectLock
                    Return _timeStamp
                End SyncLock
            End Get
            Set(ByVal value As Date)
                SyncLock Me.objectLock
                    If _timeStamp <> value Then
                        _next = Nothing
                        _timeStamp = value
                        CacheCleared()
                    End If
                End SyncLock
            End Set
        End Property

        ''' <summary>
        ''' VB's &lt;&gt; treats Nothing and "" as equal. Assigning Nothing to an empty note is
        ''' therefore a no-op, and the field stays "".
        ''' </summary>
        Friend Property Note() As String
            Get
                SyncLock Me.objectLock
                    Return _note
                End SyncLock
            End Get
            Set(ByVal value As String)
                SyncLock Me.objectLock
                    If _note <> value Then
                        _next = Nothing
                        _note = value
                        CacheCleared()
                    End If
                End SyncLock
            End Set
        End Property

        Friend Property Identifier() As String
            Get
                SyncLock Me.objectLock
                    Return _identifier
                End SyncLock
            End Get
            Set(ByVal value As String)
                SyncLock Me.objectLock
                    If _identifier <> value Then
                        _next = Nothing
                        _identifier = value
                        CacheCleared()
                    End If
                End SyncLock
            End Set
        End Property

        Friend Property Tag() As String
            Get
                SyncLock Me.objectLock
                    Return _tag
                End SyncLock
            End Get
            Set(ByVal value As String)
                SyncLock Me.objectLock
                    If _tag <> value Then
                        _next = Nothing
                        _tag = value
                        CacheCleared()
                    End If
                End SyncLock
            End Set
        End Property

        ''' <summary>
        ''' Assigns before clearing _next, unlike Timestamp. Both happen under the lock, so the
        ''' order has no visible effect.
        ''' </summary>
        Friend Property Currency() As String
            Get
                SyncLock Me.objectLock
                    Return _currency
                End SyncLock
            End Get
            Set(ByVal value As String)
                SyncLock Me.objectLock
                    If _currency <> value Then
                        _currency = value
                        _next = Nothing
                        CacheCleared()
                    End If
                End SyncLock
            End Set
        End Property

        Friend Property ValueDate() As Date
            Get
                SyncLock Me.objectLock
                    Return _valueDate
                End SyncLock
            End Get
            Set(ByVal value As Date)
                SyncLock Me.objectLock
                    If _valueDate <> value Then
                        _valueDate = value
                        _next = Nothing
                        CacheCleared()
                    End If
                End SyncLock
            End Set
        End Property

        Friend Property Source() As String
            Get
                SyncLock Me.objectLock
                    Return _source
                End SyncLock
            End Get
            Set(ByVal value As String)
                SyncLock Me.objectLock
                    If _source <> value Then
                        _source = value
                        _next = Nothing
                        CacheCleared()
                    End If
                End SyncLock
            End Set
        End Property

        ''' <summary>
        ''' No range is enforced, so negative values are stored. Zero counts as unset when
        ''' BuildXmlNode writes XML.
        ''' </summary>
        Friend Property Precision() As Integer
            Get
                SyncLock Me.objectLock
                    Return _precision
                End SyncLock
            End Get
            Set(ByVal value As Integer)
                SyncLock Me.objectLock
                    If _precision <> value Then
                        _next = Nothing
                        _precision = value
                        CacheCleared()
                    End If
                End SyncLock
            End Set
        End Property

        ''' <summary>
        ''' Builds the six entries (Ask, Mid, Last, LoAsk, Bid, HiBid) from hPrice only when no
        ''' dictionary exists. Later calls return the stored dictionary whatever hPrice is passed,
        ''' until a reset. Settlement and Spread get no entry, so indexing the result with them
        ''' throws KeyNotFoundException. The internal dictionary itself is returned, and a caller
        ''' holding it keeps the old one after a reset.
        ''' </summary>
        Friend Function BuildSpotCaches(ByRef hPrice As CPrices) As Dictionary(Of PriceValueTypes, CPrices.spotPriceCacheBase)
            SyncLock Me.objectLock
                If Me._spotPricesCache Is Nothing Then
                    Me._spotPricesCache = New Dictionary(Of PriceValueTypes, CPrices.spotPriceCacheBase)
                    Me._spotPricesCache(PriceValueTypes.Ask) = getSpotPricesCacheFromPrice(hPrice, PriceValueTypes.Ask)
                    Me._spotPricesCache(PriceValueTypes.Mid) = getSpotPricesCacheFromPrice(hPrice, PriceValueTypes.Mid)
                    Me._spotPricesCache(PriceValueTypes.Last) = getSpotPricesCacheFromPrice(hPrice, PriceValueTypes.Last)
                    Me._spotPricesCache(PriceValueTypes.LoAsk) = getSpotPricesCacheFromPrice(hPrice, PriceValueTypes.LoAsk)
                    Me._spotPricesCache(PriceValueTypes.Bid) = getSpotPricesCacheFromPrice(hPrice, PriceValueTypes.Bid)
                    Me._spotPricesCache(PriceValueTypes.HiBid) = getSpotPricesCacheFromPrice(hPrice, PriceValueTypes.HiBid)
                End If
                Return Me._spotPricesCache
            End SyncLock
        End Function

        ''' <summary>
        ''' Advances both revisions and drops the spot dictionary even when nothing else changed. It
        ''' leaves _next alone, so GetCachedCopy keeps returning the copy made before the update.
        ''' </summary>
        Friend Sub onPXRateUpdate()
            SyncLock Me.objectLock
                Me._spotPricesCache = Nothing
                Me.AdjustmentsChanged()
                Me.CacheCleared()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Runs under the lock already held by BuildSpotCaches, which reentrancy allows. Each entry
        ''' combines the three readings r gives for x.
        ''' </summary>
        Private Function getSpotPricesCacheFromPrice(ByRef r As CPrices, ByVal x As PriceValueTypes) As CPrices.spotPriceCacheBase
            SyncLock Me.objectLock
                Return New CPrices.spotPriceCacheBase(r.GetPriceValue(x), r.GetRawPriceValue(x), r.GetCorePriceValue(x))
            End SyncLock
        End Function

        ''' <summary>
        ''' Reading a key that was never set returns 0.0 without adding it.
        ''' </summary>
        Default Friend Property optValue(ByVal x As PriceValueTypes) As Double
            Get
                SyncLock Me.objectLock
                    Dim r As Double = 0.0#

                    If Me._prices.TryGetValue(x, r) Then
                        Return r
                    Else
                        Return 0.0#
                    End If
                End SyncLock
            End Get
            Set(ByVal value As Double)
                SyncLock Me.objectLock
                    Dim o As Double

                    ' The short-circuit OrElse compares o only when the key exists. Example: with
                    ' Bid absent, writing 0.0 stores an entry and advances both revisions; writing
                    ' 0.0 again changes nothing. NaN never equals itself, so writing NaN always
                    ' counts as a change.
                    If Not Me._prices.TryGetValue(x, o) OrElse o <> value Then
                        Me._next = Nothing
                        Me.AdjustmentsChanged()
                        Me.CacheCleared()
                        ' The value is stored after the revisions advance. All of this runs under
                        ' the lock, so readers never see the new value paired with the old
                        ' revision.
                        Me._prices(x) = value
                        Me._spotPricesCache = Nothing
                    End If
                End SyncLock
            End Set
        End Property

        ''' <summary>
        ''' Same read rule as optValue: an unknown modifier reads as 0.0 and is not added.
        ''' </summary>
        Friend Function GetModifier(ByVal x As PriceModifierTypes) As Double
            SyncLock Me.objectLock
                Dim r As Double = 0.0#

                If Me._adjustments.TryGetValue(x, r) Then
                    Return r
                Else
                    Return 0.0#
                End If
            End SyncLock
        End Function

        Friend Sub SetModifier(ByVal x As PriceModifierTypes, ByVal value As Double)
            SyncLock Me.objectLock
                Dim o As Double

                ' Same change test as the optValue setter, with the same effects: both revisions
                ' advance, and _next and the spot dictionary are dropped.
                If Not Me._adjustments.TryGetValue(x, o) OrElse o <> value Then
                    Me._adjustments(x) = value
                    Me.AdjustmentsChanged()
                    Me._next = Nothing
                    Me._spotPricesCache = Nothing
                    Me.CacheCleared()
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' An empty r returns immediately, without even the reset that x True would request. A
        ''' Nothing r throws at r.Length. LoadXml exceptions for malformed text are not caught here.
        ''' </summary>
        Friend Sub LoadFromXmlText(ByVal r As String, ByVal x As Boolean)
            SyncLock Me.objectLock
                Dim hDoc As New XmlDocument
                ' With no resolver, XmlDocument does not fetch external DTDs or entities while
                ' parsing.
                hDoc.XmlResolver = Nothing
                Dim hNode As XmlNode = Nothing
                If r.Length > 0 Then
                    hDoc.LoadXml(r)
                    If hDoc.ChildNodes.Count > 0 Then
                        ' Only the root element is read, so a leading XML declaration or comment
                        ' is passed over.
                        hNode = hDoc.DocumentElement
                    End If
                    ' When no root element is found hNode stays Nothing, and ReadXmlNode then only
                    ' performs the reset requested by x.
                    ReadXmlNode(hNode, x)
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Zero numbers, empty strings and the Date.FromOADate(0) sentinel are all omitted. Reading
        ''' the result back therefore leaves those fields at their reset or previous values. Any
        ''' exception is caught and discarded: the caller gets the element as far as it was filled,
        ''' or Nothing if creating it threw.
        ''' </summary>
        Friend Function BuildXmlNode(ByRef hDocument As XmlDocument) As XmlNode
            SyncLock Me.objectLock
                Dim hRes As XmlNode = Nothing
                Try
                    If Me._xmlFormat <> FxBXMLFormat.Version_1 Then
                        hRes = CreateXmlElement(hDocument, XmlPriceDataNode)

                        ' Each property read here re-enters objectLock on the same thread, which
                        ' the reentrant lock allows.
                        If Me.Identifier.Length > 0 Then
                            SetXmlAttribute(hRes, XmlAttrPriceIdentifier, Me.Identifier)
                        End If

                        If Me.Tag.Length > 0 Then
                            SetXmlAttribute(hRes, XmlAttrPriceTag, Me.Tag)
                        End If

                        If Me.Source.Length > 0 Then
                            SetXmlAttribute(hRes, XmlAttrPriceSource, Me.Source)
                        End If

                        ' Date.FromOADate(0) is the value Initialize assigns, so it marks an unset
                        ' date and is not written.
                        If Me.Timestamp <> Date.FromOADate(0) Then
                            SetXmlAttribute(hRes, XmlAttrPriceTimestamp, FormatDateKey(Me.Timestamp))
                        End If

                        If Me.ValueDate <> Date.FromOADate(0) Then
                            SetXmlAttribute(hRes, XmlAttrPriceValueDate, FormatDateKey(Me.ValueDate))
                        End If

                        If Me.Currency.Length > 0 Then
                            SetXmlAttribute(hRes, XmlAttrPriceCurrency, Me.Currency)
                        End If

                        If Me.Note.Length > 0 Then
                            SetXmlAttribute(hRes, XmlAttrPriceNote, Me.Note)
                        End If

                        ' In this layout Precision goes to SetXmlAttribute as an Integer. The
                        ' Version_1 branch converts it with CStr first.
                        If Me.Precision <> 0 Then
                            SetXmlAttribute(hRes, XmlAttrPricePrecision, Me.Precision)
                        End If

                        If Me.optValue(PriceValueTypes.Bid) <> 0.0# Then
                            SetXmlAttribute(hRes, XmlAttrPriceBid, Me.optValue(PriceValueTypes.Bid))
                        End If

                        If Me.optValue(PriceValueTypes.Mid) <> 0.0# Then
                            SetXmlAttribute(hRes, XmlAttrPriceMid, Me.optValue(PriceValueTypes.Mid))
                        End If

                        If Me.optValue(PriceValueTypes.Ask) <> 0.0# Then
                            SetXmlAttribute(hRes, XmlAttrPriceAsk, Me.optValue(PriceValueTypes.Ask))
                        End If

                        If Me.optValue(PriceValueTypes.HiBid) <> 0.0# Then
                            SetXmlAttribute(hRes, XmlAttrPriceHiBid, Me.optValue(PriceValueTypes.HiBid))
                        End If

                        If Me.optValue(PriceValueTypes.LoAsk) <> 0.0# Then
                            SetXmlAttribute(hRes, XmlAttrPriceLoAsk, Me.optValue(PriceValueTypes.LoAsk))
                        End If

                        If Me.optValue(PriceValueTypes.Last) <> 0.0# Then
                            SetXmlAttribute(hRes, XmlAttrPriceLast, Me.optValue(PriceValueTypes.Last))
                        End If

                        If Me.optValue(PriceValueTypes.Settlement) <> 0.0# Then
                            SetXmlAttribute(hRes, XmlAttrPriceSettlement, Me.optValue(PriceValueTypes.Settlement))
                        End If

                        If Me.optValue(PriceValueTypes.Spread) <> 0.0# Then
                            SetXmlAttribute(hRes, XmlAttrPriceSpread, Me.optValue(PriceValueTypes.Spread))
                        End If

                        ' Only the RefBid and DeviationPerc modifiers are written. Other
                        ' PriceModifierTypes entries in _adjustments are not serialized.
                        If GetModifier(PriceModifierTypes.RefBid) <> 0.0# Then
                            SetXmlAttribute(hRes, XmlAttrPriceRefBid, GetModifier(PriceModifierTypes.RefBid))
                        End If

                        If GetModifier(PriceModifierTypes.DeviationPerc) <> 0.0# Then
                            SetXmlAttribute(hRes, XmlAttrPriceDeviationPerc, GetModifier(PriceModifierTypes.DeviationPerc))
                        End If
                    Else
                        ' Version_1 writes each field as a named child element under
                        ' XmlPricesNode, in the same order as the attribute layout.
                        hRes = CreateXmlElement(hDocument, XmlPricesNode)

                        If Me.Identifier.Length > 0 Then
                            AppendXmlText(hDocument, hRes, XmlNodePriceIdentifier, Me.Identifier)
                        End If

                        If Me.Tag.Length > 0 Then
                            AppendXmlText(hDocument, hRes, XmlNodePriceTag, Me.Tag)
                        End If

                        If Me.Source.Length > 0 Then
                            AppendXmlText(hDocument, hRes, XmlNodePriceSource, Me.Source)
                        End If

                        If Me.Timestamp <> Date.FromOADate(0) Then
                            AppendXmlText(hDocument, hRes, XmlNodePriceTimestamp, FormatDateKey(Me.Timestamp))
                        End If

                        If Me.ValueDate <> Date.FromOADate(0) Then
                            AppendXmlText(hDocument, hRes, XmlNodePriceValueDate, FormatDateKey(Me.ValueDate))
                        End If

                        If Me.Currency.Length > 0 Then
                            AppendXmlText(hDocument, hRes, XmlNodePriceCurrency, Me.Currency)
                        End If

                        If Me.Note.Length > 0 Then
                            AppendXmlText(hDocument, hRes, XmlNodePriceNote, Me.Note)
                        End If

                        If Me.Precision <> 0 Then
                            AppendXmlText(hDocument, hRes, XmlNodePricePrecision, CStr(Me.Precision))
                        End If

                        ' Numbers in this layout go through AppendXmlNumber, while strings and
                        ' Precision go through AppendXmlText.
                        If Me.optValue(PriceValueTypes.Bid) <> 0.0# Then
                            AppendXmlNumber(hDocument, hRes, XmlNodePriceBid, Me.optValue(PriceValueTypes.Bid))
                        End If

                        If Me.optValue(PriceValueTypes.Mid) <> 0.0# Then
                            AppendXmlNumber(hDocument, hRes, XmlNodePriceMid, Me.optValue(PriceValueTypes.Mid))
                        End If

                        If Me.optValue(PriceValueTypes.Ask) <> 0.0# Then
                            AppendXmlNumber(hDocument, hRes, XmlNodePriceAsk, Me.optValue(PriceValueTypes.Ask))
                        End If

                        If Me.optValue(PriceValueTypes.HiBid) <> 0.0# Then
                            AppendXmlNumber(hDocument, hRes, XmlNodePriceHiBid, Me.optValue(PriceValueTypes.HiBid))
                        End If

                        If Me.optValue(PriceValueTypes.LoAsk) <> 0.0# Then
                            AppendXmlNumber(hDocument, hRes, XmlNodePriceLoAsk, Me.optValue(PriceValueTypes.LoAsk))
                        End If

                        If Me.optValue(PriceValueTypes.Last) <> 0.0# Then
                            AppendXmlNumber(hDocument, hRes, XmlNodePriceLast, Me.optValue(PriceValueTypes.Last))
                        End If

                        If Me.optValue(PriceValueTypes.Settlement) <> 0.0# Then
                            AppendXmlNumber(hDocument, hRes, XmlNodePriceSettlement, Me.optValue(PriceValueTypes.Settlement))
                        End If

                        If Me.optValue(PriceValueTypes.Spread) <> 0.0# Then
                            AppendXmlNumber(hDocument, hRes, XmlNodePriceSpread, Me.optValue(PriceValueTypes.Spread))
                        End If

                        If GetModifier(PriceModifierTypes.RefBid) <> 0.0# Then
                            AppendXmlNumber(hDocument, hRes, XmlNodePriceRefBid, GetModifier(PriceModifierTypes.RefBid))
                        End If

                        If GetModifier(PriceModifierTypes.DeviationPerc) <> 0.0# Then
                            AppendXmlNumber(hDocument, hRes, XmlNodePriceDeviationPerc, GetModifier(PriceModifierTypes.DeviationPerc))
                        End If
                    End If
                Catch ex As Exception
                End Try
                Return hRes
            End SyncLock
        End Function

        ''' <summary>
        ''' Both snapshots are serialized in this instance's format so the two trees share one
        ''' layout before MergeXmlDocuments combines them. r's own format is restored afterwards.
        ''' Only Me's lock is held here; r.BuildXmlNode takes r's lock separately.
        ''' </summary>
        Friend Function ExportXml(ByRef r As PriceSnapshot) As XmlNode
            SyncLock Me.objectLock
                Dim hDoc As New XmlDocument
                Dim hDoc1 As New XmlDocument
                Dim hFormat As FxBXMLFormat = r._xmlFormat
                r._xmlFormat = Me._xmlFormat

                ' Each node is built against its own XmlDocument, so each tree belongs to the
                ' document it is appended to.
                hDoc.AppendChild(Me.BuildXmlNode(hDoc))
                hDoc1.AppendChild(r.BuildXmlNode(hDoc1))
                Dim hRes As XmlNode = MergeXmlDocuments(hDoc, hDoc1)
                r._xmlFormat = hFormat

                Return hRes
            End SyncLock
        End Function

        ''' <summary>
        ''' With x False, fields missing from the XML keep their current values, so the XML is
        ''' merged onto the snapshot. With x True, Initialize clears everything except Precision
        ''' first. Every assignment goes through a setter, so each field that really changes
        ''' advances the revisions.
        ''' </summary>
        Friend Sub ReadXmlNode(ByRef r As XmlNode, ByVal x As Boolean)
            SyncLock Me.objectLock
                If x Then
                    Initialize()
                End If

                If r IsNot Nothing Then
                    ' Any root name other than XmlPriceDataNode is read as the child-element
                    ' layout, including XmlPricesNode and unrelated elements. Unrecognized
                    ' attributes or children are ignored.
                    If r.Name = XmlPriceDataNode Then

                        Dim hAttr As XmlAttribute
                        For Each hAttr In r.Attributes
                            Select Case hAttr.Name
                                Case XmlAttrPriceIdentifier
                                    Identifier = hAttr.Value
                                Case XmlAttrPriceTag
                                    Tag = hAttr.Value
                                Case XmlAttrPriceSource
                                    Source = hAttr.Value
                                Case XmlAttrPriceTimestamp
                                    Timestamp = ParseDateTimeText(hAttr.Value)
                                Case XmlAttrPriceValueDate
                                    ValueDate = ParseDateTimeText(hAttr.Value)
                                Case XmlAttrPriceCurrency
                                    Currency = hAttr.Value
                                Case XmlAttrPriceNote
                                    Note = hAttr.Value
                                Case XmlAttrPricePrecision
                                    Precision = ParseInt32(hAttr.Value)
                                Case XmlAttrPriceBid
                                    ' Going through optValue means a parsed 0.0 for a key not yet
                                    ' present still adds an entry and advances both revisions.
                                    Me.optValue(PriceValueTypes.Bid) = ParseDoubleOrDefault(hAttr.Value, 0.0#)
                                Case XmlAttrPriceMid
                                    Me.optValue(PriceValueTypes.Mid) = ParseDoubleOrDefault(hAttr.Value, 0.0#)
                                Case XmlAttrPriceAsk
                                    Me.optValue(PriceValueTypes.Ask) = ParseDoubleOrDefault(hAttr.Value, 0.0#)
                                Case XmlAttrPriceHiBid
                                    Me.optValue(PriceValueTypes.HiBid) = ParseDoubleOrDefault(hAttr.Value, 0.0#)
                                Case XmlAttrPriceLoAsk
                                    Me.optValue(PriceValueTypes.LoAsk) = ParseDoubleOrDefault(hAttr.Value, 0.0#)
                                Case XmlAttrPriceLast
                                    Me.optValue(PriceValueTypes.Last) = ParseDoubleOrDefault(hAttr.Value, 0.0#)
                                Case XmlAttrPriceSettlement
                                    Me.optValue(PriceValueTypes.Settlement) = ParseDoubleOrDefault(hAttr.Value, 0.0#)
                                Case XmlAttrPriceSpread
                                    Me.optValue(PriceValueTypes.Spread) = ParseDoubleOrDefault(hAttr.Value, 0.0#)
                                Case XmlAttrPriceRefBid
                                    SetModifier(PriceModifierTypes.RefBid, ParseDoubleOrDefault(hAttr.Value, 0.0#))
                                Case XmlAttrPriceDeviationPerc
                                    SetModifier(PriceModifierTypes.DeviationPerc, ParseDoubleOrDefault(hAttr.Value, 0.0#))
                            End Select
                        Next
                    Else

                        Dim hNode As XmlNode
                        ' If a child element repeats, each occurrence is assigned in document
                        ' order, so the last one wins.
                        For Each hNode In r.ChildNodes
                            Select Case hNode.Name
                                Case XmlNodePriceIdentifier
                                    Identifier = hNode.InnerText
                                Case XmlNodePriceTag
                                    Tag = hNode.InnerText
                                Case XmlNodePriceSource
                                    Source = hNode.InnerText
                                Case XmlNodePriceTimestamp
                                    Timestamp = ParseDateTimeText(hNode.InnerText)
                                Case XmlNodePriceValueDate
                                    ValueDate = ParseDateTimeText(hNode.InnerText)
                                Case XmlNodePriceCurrency
                                    Currency = hNode.InnerText
                                Case XmlNodePriceNote
                                    Note = hNode.InnerText
                                Case XmlNodePricePrecision
                                    Precision = ParseInt32(hNode.InnerText)
                                Case XmlNodePriceBid
                                    Me.optValue(PriceValueTypes.Bid) = ParseDoubleOrDefault(hNode.InnerText, 0.0#)
                                Case XmlNodePriceMid
                                    Me.optValue(PriceValueTypes.Mid) = ParseDoubleOrDefault(hNode.InnerText, 0.0#)
                                Case XmlNodePriceAsk
                                    Me.optValue(PriceValueTypes.Ask) = ParseDoubleOrDefault(hNode.InnerText, 0.0#)
                                Case XmlNodePriceHiBid
                                    Me.optValue(PriceValueTypes.HiBid) = ParseDoubleOrDefault(hNode.InnerText, 0.0#)
                                Case XmlNodePriceLoAsk
                                    Me.optValue(PriceValueTypes.LoAsk) = ParseDoubleOrDefault(hNode.InnerText, 0.0#)
                                Case XmlNodePriceLast
                                    Me.optValue(PriceValueTypes.Last) = ParseDoubleOrDefault(hNode.InnerText, 0.0#)
                                Case XmlNodePriceSettlement
                                    Me.optValue(PriceValueTypes.Settlement) = ParseDoubleOrDefault(hNode.InnerText, 0.0#)
                                Case XmlNodePriceSpread
                                    Me.optValue(PriceValueTypes.Spread) = ParseDoubleOrDefault(hNode.InnerText, 0.0#)
                                Case XmlNodePriceRefBid
                                    SetModifier(PriceModifierTypes.RefBid, ParseDoubleOrDefault(hNode.InnerText, 0.0#))
                                Case XmlNodePriceDeviationPerc
                                    SetModifier(PriceModifierTypes.DeviationPerc, ParseDoubleOrDefault(hNode.InnerText, 0.0#))
                            End Select
                        Next
                    End If
                End If
            End SyncLock
        End Sub

    End Class
End Namespace
