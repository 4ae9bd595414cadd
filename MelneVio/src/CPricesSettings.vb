' Holds one set of pricing settings (an identifier, entry and expiry dates, a tenor and numeric
' setting values) and moves it to and from XML in one of two layouts: attributes on a single
' element, or one child element per value, chosen by XMLFormat. Imports pass through
' ImportXmlCommon into ImportXmlNode, which writes through the property setters, while exports
' pass through BuildXmlNode, which skips values at their defaults. The setters for the identifier,
' dates and tenor bump a wrapping version counter and drop a lazily built copy returned by
' GetCachedSettings. One lock object serializes imports, initialization, copy creation and diff
' building. A calendar, when present, supplies the cutoff time for expiry dates that carry no time
' of day.
Imports IxroLor
Imports System.Xml

Partial Public Class CPricesSettings
    Implements IPricesSettings


    Private mstrSettingsGID As String
    Private m_dtExpirationDate As Date
    Private m_dtEntryDate As Date
    ''' <summary>
    ''' Non-zero setting values keyed by the SettingValueTypes member cast to Byte; in this file
    ''' only the copying constructor fills it, and Initialize replaces it with an empty list.
    ''' </summary>
    Private m_previousValues As SortedList(Of Byte, Double) = New SortedList(Of Byte, Double)
    ''' <summary>
    ''' When set, BuildXmlNode writes only the identifier and the expiration setting and skips every
    ''' other value.
    ''' </summary>
    Private m_OnlyExportGIDs As Boolean
    ''' <summary>
    ''' Chooses between the attribute layout and the FullSettings child-element layout for export;
    ''' changing it neither bumps the version nor drops the cached copy.
    ''' </summary>
    Private m_XMLFormat As FxBXMLFormat


    ''' <summary>
    ''' Empty by default; BuildXmlNode writes the tenor only when it is non-empty.
    ''' </summary>
    Private m_strTenor As String = ""
    Private m_ParentPricesSettings As ICompanyPrices
    Private m_Calendar As IFXCalendar   ' informazioni sul calendario se esiste una corrispondente su PricesSettings
    ''' <summary>
    ''' Lock object shared by imports, Initialize, GetCachedSettings and BuildDiffXmlNode; Monitor
    ''' locks are re-entrant, so ImportXmlNode can call Initialize while it already holds this lock.
    ''' </summary>
    Private m_Sync As Object = New Object
    ''' <summary>
    ''' Copy built on demand by GetCachedSettings; it is set back to Nothing whenever a tracked
    ''' setter changes a value or Initialize runs, so the next request rebuilds it.
    ''' </summary>
    Private m_ValorizedSettingsInstance As CPricesSettings = Nothing
    ''' <summary>
    ''' Change counter that starts at Integer.MinValue and advances through DoVersionIncr; copies
    ''' carry the value of the instance they were taken from.
    ''' </summary>
    Private m_iVersion As Integer = Integer.MinValue

    ''' <summary>
    ''' Takes the calendar from the parent when one is given and then resets all state through
    ''' Initialize, so a Nothing parent leaves the calendar empty.
    ''' </summary>
    Public Sub New(ByRef r As ICompanyPrices)
        m_ParentPricesSettings = r
        If Not r Is Nothing Then
            m_Calendar = r.Calendar
        End If
        Initialize()
    End Sub

    ''' <summary>
    ''' The given calendar is used only as a fallback when the parent supplies none.
    ''' </summary>
    Friend Sub New(ByRef r As ICompanyPrices, x As IFXCalendar)
        Me.New(r)
        If m_Calendar Is Nothing Then
            m_Calendar = x
        End If
    End Sub

    ''' <summary>
    ''' Builds the detached copy returned by GetCachedSettings; the argument must be a
    ''' CPricesSettings, or the DirectCast calls throw InvalidCastException. The calendar comes only
    ''' from the source's parent, so a fallback calendar passed to the Friend constructor is not
    ''' carried over.
    ''' </summary>
    Private Sub New(ByRef r As IPricesSettings)
        Me.New(DirectCast(r, CPricesSettings).m_ParentPricesSettings)    ' initialize this settings
        m_ParentPricesSettings = Nothing    ' clear references to parent object since that doesn't should be considered as part of PricesSetting object.

        mstrSettingsGID = r.SettingsGID
        m_dtExpirationDate = r.ExpirationDate
        m_dtEntryDate = r.EntryDate
        m_OnlyExportGIDs = r.OnlyExportGIDs
        m_XMLFormat = r.XMLFormat
        m_strTenor = r.Tenor
        m_iVersion = DirectCast(r, CPricesSettings).m_iVersion
        Dim iSettingType As Integer
        Dim dblSettingValue As Double
        ' Reads each SettingValueTypes member through the interface SettingsData view and keeps
        ' only non-zero results; CByte requires every member value to lie between 0 and 255, or it
        ' raises OverflowException.
        For Each iSettingType In [Enum].GetValues(GetType(SettingValueTypes))
            dblSettingValue = r.SettingsData(CType(iSettingType, SettingValueTypes))
            If dblSettingValue <> 0 Then
                m_previousValues.Add(CByte(iSettingType), dblSettingValue)
            End If
        Next
        ' Trims spare capacity down to the number of stored values; for example, 4 stored values
        ' in a list grown to capacity 8 leave capacity 4.
        If m_previousValues.Capacity > m_previousValues.Count Then m_previousValues.Capacity = m_previousValues.Count
    End Sub
    Friend ReadOnly Property Version As Integer
        Get
            Return m_iVersion
        End Get
    End Property
    ''' <summary>
    ''' Wraps from Integer.MaxValue back to Integer.MinValue, because a plain += 1 at MaxValue would
    ''' throw OverflowException under Visual Basic's default checked arithmetic; after a wrap, a
    ''' newer version compares lower than an older one.
    ''' </summary>
    Private Sub DoVersionIncr()
        If m_iVersion = Integer.MaxValue Then
            m_iVersion = Integer.MinValue
        Else
            m_iVersion += 1
        End If
    End Sub

#Region " IPricesSettings Interface "

    Private Property EntryDate As Date Implements IPricesSettings.EntryDate
        Get
            Return m_dtEntryDate
        End Get
        Set(value As Date)
            ' Only a real change drops the cached copy and bumps the version, so assigning the
            ' same date again changes nothing.
            If m_dtEntryDate <> value Then
                m_ValorizedSettingsInstance = Nothing
                DoVersionIncr()
                m_dtEntryDate = value
            End If
        End Set
    End Property
    Private Property ExpirationDate As Date Implements IPricesSettings.ExpirationDate
        Get
            Return m_dtExpirationDate
        End Get
        Set(value As Date)
            ' As with EntryDate, an unchanged value keeps the cache and the version.
            If m_dtExpirationDate <> value Then
                m_ValorizedSettingsInstance = Nothing
                m_dtExpirationDate = value
                DoVersionIncr()
            End If
            ' Runs even when the value is unchanged; it writes m_dtExpirationDate directly, so a
            ' time added here neither bumps the version nor drops the cached copy.
            ApplyCalendarCutoff()
        End Set
    End Property
    ''' <summary>
    ''' Returns the expiry time of day. When the expiry time matches the calendar's HongKongCutoff
    ''' time for the expiry date, it returns the cutoff time for the requested date r instead. For
    ''' example, with an expiry at 16:00 and a calendar cutoff of 16:00 for that day, the result is
    ''' the cutoff the calendar gives for r; with an expiry at 12:30, the result stays 12:30. The
    ''' calendar must be a CFXCalendar.
    ''' </summary>
    Default Friend ReadOnly Property DefaultCutTime(r As Date) As TimeSpan
        Get
            Dim calendarCutoff As Date
            Dim cutTime As Date = m_dtExpirationDate
            If Not m_Calendar Is Nothing Then
                calendarCutoff = DirectCast(m_Calendar, CFXCalendar).HongKongCutoff(m_dtExpirationDate)
                If calendarCutoff.TimeOfDay = cutTime.TimeOfDay Then
                    cutTime = DirectCast(m_Calendar, CFXCalendar).HongKongCutoff(r)
                End If
            End If
            Return cutTime.TimeOfDay
        End Get
    End Property

    Private Property OnlyExportGIDs As Boolean Implements IPricesSettings.OnlyExportGIDs
        Get
            Return m_OnlyExportGIDs
        End Get
        Set(value As Boolean)
            ' Changes here neither bump the version nor drop the cached copy.
            m_OnlyExportGIDs = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the same copy on every call until a tracked setter or Initialize clears it; the lock
    ''' keeps concurrent first callers from each building their own copy.
    ''' </summary>
    Friend Function GetCachedSettings() As IPricesSettings
        SyncLock m_Sync
            If m_ValorizedSettingsInstance Is Nothing Then
                m_ValorizedSettingsInstance = New CPricesSettings(Me)
            End If
            Return m_ValorizedSettingsInstance
        End SyncLock
    End Function

    Private ReadOnly Property SettingsData(settingType As SettingValueTypes) As Double Implements IPricesSettings.SettingsData
        Get
            ' Interface view of the setting values; it calls _SettingsData with False as the
            ' second argument, while the XML export paths pass True.
            Return Me._SettingsData(settingType, False)
        End Get
    End Property
    Private Property SettingsGID As String Implements IPricesSettings.SettingsGID
        Get
            Return mstrSettingsGID
        End Get
        Set(ByVal Value As String)
            ' Exits early on an equal string, so the version and the cached copy change only on a
            ' real change.
            If mstrSettingsGID = Value Then Exit Property
            m_ValorizedSettingsInstance = Nothing
            DoVersionIncr()
            mstrSettingsGID = Value
        End Set
    End Property
    Private Property XMLFormat As FxBXMLFormat Implements IPricesSettings.XMLFormat
        Get
            Return m_XMLFormat
        End Get
        Set(Value As FxBXMLFormat)
            m_XMLFormat = Value
        End Set
    End Property
    ''' <summary>
    ''' The node is created in a fresh document but never appended to it; the OuterXml of the
    ''' detached node is returned.
    ''' </summary>
    Private Function ExportXml() As String Implements IPricesSettings.ExportXml
        Dim xmlDoc As New XmlDocument
        Return Me.BuildXmlNode(xmlDoc).OuterXml
    End Function
    ''' <summary>
    ''' Serializes the node built by BuildDiffXmlNode against the given settings.
    ''' </summary>
    Private Function ExportXmlDiff(PricesSettings As IPricesSettings) As String Implements IPricesSettings.ExportXmlDiff
        Return Me.BuildDiffXmlNode(PricesSettings).OuterXml
    End Function
    Friend Function BuildDiffXmlNode(ByRef r As IPricesSettings) As XmlNode
        Dim ret As XmlNode
        Dim other As CPricesSettings
        Dim otherDoc As XmlDocument
        Dim diffNode As XmlNode
        Dim expirationNode As XmlNode
        Dim savedFormat As FxBXMLFormat
        Dim thisDoc As New XmlDocument
        otherDoc = New XmlDocument
        SyncLock m_Sync
            ' esporta le differenze tra le due strutture 
            savedFormat = r.XMLFormat
            r.XMLFormat = Me.XMLFormat
            ' The argument must be a CPricesSettings, because its BuildXmlNode is called directly.
            other = DirectCast(r, CPricesSettings)
            ' While both trees are built, a non-zero expiration setting on this instance is raised
            ' by one and lowered again afterwards, so the stored value ends where it started; for
            ' example, 3 is written as 4 into thisDoc and is 3 again on return. A zero value is
            ' left untouched both times.
            If _SettingsData(SettingValueTypes.ExpirationDate, True) <> 0 Then
                Me._SettingsData(SettingValueTypes.ExpirationDate) = Me._SettingsData(SettingValueTypes.ExpirationDate) + 1
            End If
            thisDoc.AppendChild(BuildXmlNode(thisDoc))
            otherDoc.AppendChild(other.BuildXmlNode(otherDoc))
            ' The result of MergeXmlDocuments is what gets returned; it counts as holding
            ' differences when it has any child node or attribute, and only then is the expiry
            ' added.
            diffNode = MergeXmlDocuments(thisDoc, otherDoc)
            If diffNode.ChildNodes.Count > 0 Or diffNode.Attributes.Count > 0 Then
                ' export differences with the expiration date
                If m_XMLFormat = FxBXMLFormat.FullSettings Then
                    expirationNode = diffNode.OwnerDocument.ImportNode(CreateXmlElement(otherDoc, XmlNodeExpiryDate), True)
                    expirationNode.InnerText = CStr(m_dtExpirationDate)
                    diffNode.AppendChild(expirationNode)
                Else
                    ' In the attribute layout, the expiry is set from the Date value itself.
                    SetXmlAttribute(diffNode, XmlAttrExpiryDate, m_dtExpirationDate)
                End If
            End If
            If _SettingsData(SettingValueTypes.ExpirationDate, True) <> 0 Then
                Me._SettingsData(SettingValueTypes.ExpirationDate) = Me._SettingsData(SettingValueTypes.ExpirationDate) - 1
            End If
            ret = diffNode
            r.XMLFormat = savedFormat
        End SyncLock
        Return ret
    End Function


    ''' <summary>
    ''' Replace mode: ImportXmlNode resets the instance through Initialize before reading.
    ''' </summary>
    Private Sub ImportXml(ByVal Xml As String) Implements IPricesSettings.ImportXml
        ImportXmlCommon(Xml, True)
    End Sub
    ''' <summary>
    ''' Merge mode: values absent from the XML keep their current contents.
    ''' </summary>
    Private Sub ImportXmlMerge(Xml As String) Implements IPricesSettings.ImportXmlMerge
        ImportXmlCommon(Xml, False)
    End Sub

    Private Sub ImportXmlCommon(xml1 As String, Overwrite As Boolean)
        Dim x As XmlNode
        Dim xmlIn As New XmlDocument()
        ' Turns off resolution of external resources such as DTDs while loading.
        xmlIn.XmlResolver = Nothing
        x = Nothing
        ' An empty or Nothing string does nothing, so importing an empty string in replace mode
        ' does not reset the contents; malformed XML makes LoadXml throw XmlException before any
        ' state changes.
        If Len(xml1) > 0 Then
            xmlIn.LoadXml(xml1)
            If xmlIn.ChildNodes.Count > 0 Then
                ' Only the root element is passed on, so a leading XML declaration or comment
                ' is passed over.
                x = xmlIn.DocumentElement
            End If
            ' With no child nodes, x stays Nothing, and replace mode still resets the instance
            ' before returning.
            ImportXmlNode(x, Overwrite)
        End If

    End Sub

    ''' <summary>
    ''' Applies one root node. With x True, Initialize first clears the identifier, dates, setting
    ''' values, version and cached copy, while the tenor, OnlyExportGIDs, XMLFormat and calendar
    ''' survive. A Nothing node then returns at once, and Exit Sub inside SyncLock still releases
    ''' the lock.
    ''' </summary>
    Friend Sub ImportXmlNode(ByRef r As XmlNode, x As Boolean)
        Dim myNode As XmlNode
        Dim specificAttribute As XmlAttribute
        Dim AttrName As String
        Dim myNodeName As String
        SyncLock m_Sync
            If x Then Initialize() ' an import replace the entire content while a merge will preserve all other values
            If r Is Nothing Then Exit Sub
            ' A root named XmlPricesSettingsNode is read from its attributes; any other root name,
            ' including the FullSettings one, is read from its child elements. Unknown names in
            ' either form are ignored.
            If r.Name = XmlPricesSettingsNode Then
                For Each specificAttribute In r.Attributes
                    AttrName = specificAttribute.Name
                    Select Case AttrName
                        Case XmlAttrSettingsGID
                            ' Goes through the property setters so that identifier, date and tenor
                            ' changes bump the version and drop the cached copy.
                            Me.SettingsGID = specificAttribute.Value
                        Case XmlAttrSpreadPerc
                            Me._SettingsData(SettingValueTypes.SpreadPerc) = ParseDoubleOrDefault(specificAttribute.Value, 0)
                        Case XmlAttrTenor
                            Tenor = specificAttribute.Value
                        Case XmlAttrMinimumDistance
                            Me._SettingsData(SettingValueTypes.MinimumDistance) = ParseDoubleOrDefault(specificAttribute.Value, 0)
                        Case XmlAttrExpirationSetting
                            Me._SettingsData(SettingValueTypes.ExpirationDate) = ParseDoubleOrDefault(specificAttribute.Value, 0)
                        Case XmlAttrMinSpreadPerc
                            Me._SettingsData(SettingValueTypes.MinSpreadPerc) = ParseDoubleOrDefault(specificAttribute.Value, 0)
                        Case XmlAttrPriorityRatio
                            Me._SettingsData(SettingValueTypes.PriorityRatio) = ParseDoubleOrDefault(specificAttribute.Value, 0)
                        Case XmlAttrMinimumStrike
                            Me._SettingsData(SettingValueTypes.MinimumStrike) = ParseDoubleOrDefault(specificAttribute.Value, 0)
                        Case XmlAttrMaximumStrike
                            Me._SettingsData(SettingValueTypes.MaximumStrike) = ParseDoubleOrDefault(specificAttribute.Value, 0)
                        Case XmlAttrMaxSpreadValue
                            Me._SettingsData(SettingValueTypes.MaxSpreadValue) = ParseDoubleOrDefault(specificAttribute.Value, 0)
                        Case XmlAttrEntryDate
                            Me.EntryDate = ParseDateTimeText(specificAttribute.Value)
                        Case XmlAttrMaxBidMargin
                            Me._SettingsData(SettingValueTypes.MaxBidMargin) = ParseDoubleOrDefault(specificAttribute.Value, 0)
                        Case XmlAttrMinimumRate
                            Me._SettingsData(SettingValueTypes.MinimumRate) = ParseDoubleOrDefault(specificAttribute.Value, 0)
                        Case XmlAttrMinimumSpadaValue
                            Me._SettingsData(SettingValueTypes.MinimumSpadaValue) = ParseDoubleOrDefault(specificAttribute.Value, 0)
                        Case XmlAttrLeverage
                            Me._SettingsData(SettingValueTypes.Leverage) = ParseDoubleOrDefault(specificAttribute.Value, 0)
                        Case XmlAttrExpiryDate
                            ' In the attribute form, ApplyCalendarCutoff runs only inside this
                            ' setter, so whether the cutoff time is added depends on the
                            ' expiration setting already held when this attribute is reached;
                            ' attribute order can therefore change the result.
                            Me.ExpirationDate = ParseDateTimeText(specificAttribute.Value)
                        Case XmlAttrForceHedgingFullRange
                            ' The default passed here is 1 rather than the 0 used elsewhere,
                            ' matching BuildXmlNode, which leaves this value out when it equals 1.
                            Me._SettingsData(SettingValueTypes.ForceHedgingFullRange) = ParseDoubleOrDefault(specificAttribute.Value, 1)
                        Case XmlAttrMinTradeableFXQty
                            Me._SettingsData(SettingValueTypes.MinTradeableFXQty) = ParseDoubleOrDefault(specificAttribute.Value, 0)
                        Case XmlAttrMinSpreadValue
                            Me._SettingsData(SettingValueTypes.MinSpreadValue) = ParseDoubleOrDefault(specificAttribute.Value, 0)
                    End Select
                Next
            Else
                ' Child elements are matched by name, so their order does not affect the expiry
                ' date, which is finalized once after the loop.
                For Each myNode In r.ChildNodes
                    myNodeName = myNode.Name
                    Select Case myNodeName
                        Case XmlNodeMinimumDistance
                            Me._SettingsData(SettingValueTypes.MinimumDistance) = ParseDoubleOrDefault(myNode.InnerText, 0)
                        Case XmlNodeSpreadPerc
                            Me._SettingsData(SettingValueTypes.SpreadPerc) = ParseDoubleOrDefault(myNode.InnerText, 0)
                        Case XmlNodeExpiryDate
                            Me.ExpirationDate = ParseDateTimeText(myNode.InnerText)
                        Case XmlNodeTenor
                            Tenor = myNode.InnerText
                        Case XmlNodeForceHedgingFullRange
                            Me._SettingsData(SettingValueTypes.ForceHedgingFullRange) = ParseDoubleOrDefault(myNode.InnerText, 1)
                        Case XmlNodeMaxSpreadValue
                            Me._SettingsData(SettingValueTypes.MaxSpreadValue) = ParseDoubleOrDefault(myNode.InnerText, 0)
                        Case XmlNodeMaximumStrike
                            Me._SettingsData(SettingValueTypes.MaximumStrike) = ParseDoubleOrDefault(myNode.InnerText, 0)
                        Case XmlNodeLeverage
                            Me._SettingsData(SettingValueTypes.Leverage) = ParseDoubleOrDefault(myNode.InnerText, 0)
                        Case XmlNodeMinTradeableFXQty
                            Me._SettingsData(SettingValueTypes.MinTradeableFXQty) = ParseDoubleOrDefault(myNode.InnerText, 0)
                        Case XmlNodeMaxBidMargin
                            Me._SettingsData(SettingValueTypes.MaxBidMargin) = ParseDoubleOrDefault(myNode.InnerText, 0)
                        Case XmlNodeEntryDate
                            Me.EntryDate = ParseDateTimeText(myNode.InnerText)
                        Case XmlNodePriorityRatio
                            Me._SettingsData(SettingValueTypes.PriorityRatio) = ParseDoubleOrDefault(myNode.InnerText, 0)
                        Case XmlNodeMinSpreadValue
                            Me._SettingsData(SettingValueTypes.MinSpreadValue) = ParseDoubleOrDefault(myNode.InnerText, 0)
                        Case XmlNodeMinSpreadPerc
                            Me._SettingsData(SettingValueTypes.MinSpreadPerc) = ParseDoubleOrDefault(myNode.InnerText, 0)
                        Case XmlNodeMinimumStrike
                            Me._SettingsData(SettingValueTypes.MinimumStrike) = ParseDoubleOrDefault(myNode.InnerText, 0)
                        Case XmlNodeMinimumRate
                            Me._SettingsData(SettingValueTypes.MinimumRate) = ParseDoubleOrDefault(myNode.InnerText, 0)
                        Case XmlNodeExpirationSetting
                            Me._SettingsData(SettingValueTypes.ExpirationDate) = ParseDoubleOrDefault(myNode.InnerText, 0)
                        Case XmlNodeSettingsGID
                            Me.SettingsGID = myNode.InnerText
                        Case XmlNodeMinimumSpadaValue
                            Me._SettingsData(SettingValueTypes.MinimumSpadaValue) = ParseDoubleOrDefault(myNode.InnerText, 0)
                    End Select
                Next
                ApplyCalendarCutoff()  ' aggiorna l'expirationdate in funzione del tempo giornaliero del calendario
            End If
        End SyncLock
    End Sub

#End Region
    ''' <summary>
    ''' applica l'orario di cut-off del calendario alla data di scadenza se questa non ha orario
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ApplyCalendarCutoff()
        ' Adds the calendar's cutoff time only when a calendar is present, the expiration setting
        ' is positive and the expiry has no time part. For example, an expiry at midnight gets the
        ' HongKongCutoff time for that date, while one already at 10:15 is left alone. And does
        ' not short-circuit, so both conditions are always evaluated.
        If Not m_Calendar Is Nothing Then
            If _SettingsData(SettingValueTypes.ExpirationDate) > 0 And m_dtExpirationDate.Date = m_dtExpirationDate Then
                m_dtExpirationDate = DirectCast(m_Calendar, CFXCalendar).HongKongCutoff(m_dtExpirationDate)
            End If
        End If
    End Sub
#Region " Formatted XML "

    ''' <summary>
    ''' Builds, without appending it to doc, the root node for the current XMLFormat. Both branches
    ''' write the same values in the same order, one as child elements and one as attributes, and
    ''' each name must match its case in ImportXmlNode for a round trip to work.
    ''' </summary>
    Friend Function BuildXmlNode(ByRef doc As XmlDocument) As XmlNode
        Dim PricesSettingRoot As XmlNode

        If m_XMLFormat = FxBXMLFormat.FullSettings Then
            ' collect all informations as child nodes
            PricesSettingRoot = CreateXmlElement(doc, XmlFullPricesSettingsNode)

            ' The identifier and expiration setting are written even when OnlyExportGIDs is set.
            If Len(mstrSettingsGID) > 0 Then
                AppendXmlText(doc, PricesSettingRoot, XmlNodeSettingsGID, mstrSettingsGID)
            End If

            If Me._SettingsData(SettingValueTypes.ExpirationDate, True) <> 0 Then
                AppendXmlNumber(doc, PricesSettingRoot, XmlNodeExpirationSetting, Me._SettingsData(SettingValueTypes.ExpirationDate, True))
            End If

            ' Dates equal to Date.FromOADate(0), the value Initialize assigns, count as unset and
            ' are skipped, as are zero setting values.
            If Not m_OnlyExportGIDs Then

                ' scadenza
                If m_dtExpirationDate <> Date.FromOADate(0) Then
                    AppendXmlText(doc, PricesSettingRoot, XmlNodeExpiryDate, FormatDateKey(m_dtExpirationDate))
                End If

                If m_dtEntryDate <> Date.FromOADate(0) Then
                    AppendXmlText(doc, PricesSettingRoot, XmlNodeEntryDate, FormatDateKey(m_dtEntryDate))
                End If

                If Me._SettingsData(SettingValueTypes.MinSpreadValue, True) <> 0 Then
                    AppendXmlNumber(doc, PricesSettingRoot, XmlNodeMinSpreadValue, Me._SettingsData(SettingValueTypes.MinSpreadValue, True))
                End If

                If Me._SettingsData(SettingValueTypes.MinimumRate, True) <> 0 Then
                    AppendXmlNumber(doc, PricesSettingRoot, XmlNodeMinimumRate, Me._SettingsData(SettingValueTypes.MinimumRate, True))
                End If

                If Me._SettingsData(SettingValueTypes.MinimumDistance, True) <> 0 Then
                    AppendXmlNumber(doc, PricesSettingRoot, XmlNodeMinimumDistance, Me._SettingsData(SettingValueTypes.MinimumDistance, True))
                End If

                If Me._SettingsData(SettingValueTypes.MinSpreadPerc, True) <> 0 Then
                    AppendXmlNumber(doc, PricesSettingRoot, XmlNodeMinSpreadPerc, Me._SettingsData(SettingValueTypes.MinSpreadPerc, True))
                End If

                If Me._SettingsData(SettingValueTypes.MinTradeableFXQty, True) <> 0 Then
                    AppendXmlNumber(doc, PricesSettingRoot, XmlNodeMinTradeableFXQty, Me._SettingsData(SettingValueTypes.MinTradeableFXQty, True))
                End If

                If Me._SettingsData(SettingValueTypes.PriorityRatio, True) <> 0 Then
                    AppendXmlNumber(doc, PricesSettingRoot, XmlNodePriorityRatio, Me._SettingsData(SettingValueTypes.PriorityRatio, True))
                End If

                If Me._SettingsData(SettingValueTypes.Leverage, True) <> 0 Then
                    AppendXmlNumber(doc, PricesSettingRoot, XmlNodeLeverage, Me._SettingsData(SettingValueTypes.Leverage, True))
                End If

                If Me._SettingsData(SettingValueTypes.MaximumStrike, True) <> 0 Then
                    AppendXmlNumber(doc, PricesSettingRoot, XmlNodeMaximumStrike, Me._SettingsData(SettingValueTypes.MaximumStrike, True))
                End If

                If Me._SettingsData(SettingValueTypes.SpreadPerc, True) <> 0 Then
                    AppendXmlNumber(doc, PricesSettingRoot, XmlNodeSpreadPerc, Me._SettingsData(SettingValueTypes.SpreadPerc, True))
                End If

                If Me._SettingsData(SettingValueTypes.MaxBidMargin, True) <> 0 Then
                    AppendXmlNumber(doc, PricesSettingRoot, XmlNodeMaxBidMargin, Me._SettingsData(SettingValueTypes.MaxBidMargin, True))
                End If

                If Me._SettingsData(SettingValueTypes.MinimumSpadaValue, True) <> 0 Then
                    AppendXmlNumber(doc, PricesSettingRoot, XmlNodeMinimumSpadaValue, Me._SettingsData(SettingValueTypes.MinimumSpadaValue, True))
                End If

                If Me._SettingsData(SettingValueTypes.MinimumStrike, True) <> 0 Then
                    AppendXmlNumber(doc, PricesSettingRoot, XmlNodeMinimumStrike, Me._SettingsData(SettingValueTypes.MinimumStrike, True))
                End If

                ' ForceHedgingFullRange is left out when it equals 1 rather than 0, so a stored 0
                ' is written explicitly.
                If Me._SettingsData(SettingValueTypes.ForceHedgingFullRange, True) <> 1 Then
                    AppendXmlNumber(doc, PricesSettingRoot, XmlNodeForceHedgingFullRange, Me._SettingsData(SettingValueTypes.ForceHedgingFullRange, True))
                End If

                If Me._SettingsData(SettingValueTypes.MaxSpreadValue, True) <> 0 Then
                    AppendXmlNumber(doc, PricesSettingRoot, XmlNodeMaxSpreadValue, Me._SettingsData(SettingValueTypes.MaxSpreadValue, True))
                End If

                If m_strTenor <> "" Then
                    AppendXmlText(doc, PricesSettingRoot, XmlNodeTenor, m_strTenor)
                End If

            End If
        Else
            ' collect all informations as attributes
            PricesSettingRoot = CreateXmlElement(doc, XmlPricesSettingsNode)

            ' The attribute layout mirrors the FullSettings branch above, with numeric values
            ' handed to SetXmlAttribute as Double.
            If Len(mstrSettingsGID) > 0 Then
                SetXmlAttribute(PricesSettingRoot, XmlAttrSettingsGID, mstrSettingsGID)
            End If

            If Me._SettingsData(SettingValueTypes.ExpirationDate, True) <> 0 Then
                SetXmlAttribute(PricesSettingRoot, XmlAttrExpirationSetting, Me._SettingsData(SettingValueTypes.ExpirationDate, True))
            End If

            If Not m_OnlyExportGIDs Then

                ' scadenza
                If m_dtExpirationDate <> Date.FromOADate(0) Then
                    SetXmlAttribute(PricesSettingRoot, XmlAttrExpiryDate, FormatDateKey(m_dtExpirationDate))
                End If

                If m_dtEntryDate <> Date.FromOADate(0) Then
                    SetXmlAttribute(PricesSettingRoot, XmlAttrEntryDate, FormatDateKey(m_dtEntryDate))
                End If

                If Me._SettingsData(SettingValueTypes.MinSpreadValue, True) <> 0 Then
                    SetXmlAttribute(PricesSettingRoot, XmlAttrMinSpreadValue, Me._SettingsData(SettingValueTypes.MinSpreadValue, True))
                End If

                If Me._SettingsData(SettingValueTypes.MinimumRate, True) <> 0 Then
                    SetXmlAttribute(PricesSettingRoot, XmlAttrMinimumRate, Me._SettingsData(SettingValueTypes.MinimumRate, True))
                End If

                If Me._SettingsData(SettingValueTypes.MinimumDistance, True) <> 0 Then
                    SetXmlAttribute(PricesSettingRoot, XmlAttrMinimumDistance, Me._SettingsData(SettingValueTypes.MinimumDistance, True))
                End If

                If Me._SettingsData(SettingValueTypes.MinSpreadPerc, True) <> 0 Then
                    SetXmlAttribute(PricesSettingRoot, XmlAttrMinSpreadPerc, Me._SettingsData(SettingValueTypes.MinSpreadPerc, True))
                End If

                If Me._SettingsData(SettingValueTypes.MinTradeableFXQty, True) <> 0 Then
                    SetXmlAttribute(PricesSettingRoot, XmlAttrMinTradeableFXQty, Me._SettingsData(SettingValueTypes.MinTradeableFXQty, True))
                End If

                If Me._SettingsData(SettingValueTypes.PriorityRatio, True) <> 0 Then
                    SetXmlAttribute(PricesSettingRoot, XmlAttrPriorityRatio, Me._SettingsData(SettingValueTypes.PriorityRatio, True))
                End If

                If Me._SettingsData(SettingValueTypes.Leverage, True) <> 0 Then
                    SetXmlAttribute(PricesSettingRoot, XmlAttrLeverage, Me._SettingsData(SettingValueTypes.Leverage, True))
                End If

                If Me._SettingsData(SettingValueTypes.MaximumStrike, True) <> 0 Then
                    SetXmlAttribute(PricesSettingRoot, XmlAttrMaximumStrike, Me._SettingsData(SettingValueTypes.MaximumStrike, True))
                End If

                If Me._SettingsData(SettingValueTypes.SpreadPerc, True) <> 0 Then
                    SetXmlAttribute(PricesSettingRoot, XmlAttrSpreadPerc, Me._SettingsData(SettingValueTypes.SpreadPerc, True))
                End If

                If Me._SettingsData(SettingValueTypes.MaxBidMargin, True) <> 0 Then
                    SetXmlAttribute(PricesSettingRoot, XmlAttrMaxBidMargin, Me._SettingsData(SettingValueTypes.MaxBidMargin, True))
                End If

                If Me._SettingsData(SettingValueTypes.MinimumSpadaValue, True) <> 0 Then
                    SetXmlAttribute(PricesSettingRoot, XmlAttrMinimumSpadaValue, Me._SettingsData(SettingValueTypes.MinimumSpadaValue, True))
                End If

                If Me._SettingsData(SettingValueTypes.MinimumStrike, True) <> 0 Then
                    SetXmlAttribute(PricesSettingRoot, XmlAttrMinimumStrike, Me._SettingsData(SettingValueTypes.MinimumStrike, True))
                End If

                If Me._SettingsData(SettingValueTypes.ForceHedgingFullRange, True) <> 1 Then
                    SetXmlAttribute(PricesSettingRoot, XmlAttrForceHedgingFullRange, Me._SettingsData(SettingValueTypes.ForceHedgingFullRange, True))
                End If

                If Me._SettingsData(SettingValueTypes.MaxSpreadValue, True) <> 0 Then
                    SetXmlAttribute(PricesSettingRoot, XmlAttrMaxSpreadValue, Me._SettingsData(SettingValueTypes.MaxSpreadValue, True))
                End If

                If m_strTenor <> "" Then
                    SetXmlAttribute(PricesSettingRoot, XmlAttrTenor, m_strTenor)
                End If

            End If
        End If
        Return PricesSettingRoot
    End Function

    ''' <summary>
    ''' output the root node with the expiration setting only
    ''' </summary>
    ''' <param name="doc"></param>
    ''' <remarks></remarks>
    Friend Function BuildCompactXmlNode(ByRef doc As Xml.XmlDocument) As Xml.XmlNode
        ' Uses the same root names as BuildXmlNode, so ImportXmlNode reads the result like a full
        ' export that carries only the expiration setting.
        Dim PricesSettingRoot As XmlNode
        If m_XMLFormat = FxBXMLFormat.FullSettings Then
            PricesSettingRoot = CreateXmlElement(doc, XmlFullPricesSettingsNode)
            If Me._SettingsData(SettingValueTypes.ExpirationDate, True) <> 0 Then
                AppendXmlNumber(doc, PricesSettingRoot, XmlNodeExpirationSetting, Me._SettingsData(SettingValueTypes.ExpirationDate, True))
            End If
        Else
            PricesSettingRoot = CreateXmlElement(doc, XmlPricesSettingsNode)
            If Me._SettingsData(SettingValueTypes.ExpirationDate, True) <> 0 Then
                SetXmlAttribute(PricesSettingRoot, XmlAttrExpirationSetting, Me._SettingsData(SettingValueTypes.ExpirationDate, True))
            End If
        End If
        Return PricesSettingRoot
    End Function

#End Region

    ''' <summary>
    ''' Resets only the fields listed here; the tenor, OnlyExportGIDs, XMLFormat, calendar and
    ''' parent keep their values. Because the lock is re-entrant, calls from ImportXmlNode, which
    ''' already holds it, do not block.
    ''' </summary>
    Private Sub Initialize()
        ' inizializza la struttura

        SyncLock m_Sync
            m_previousValues = New SortedList(Of Byte, Double)
            m_dtEntryDate = Date.FromOADate(0)
            m_dtExpirationDate = Date.FromOADate(0)
            mstrSettingsGID = ""
            m_ValorizedSettingsInstance = Nothing
            ' Resetting the version to Integer.MinValue lets an instance report, after Initialize,
            ' the same version it had before its first change.
            m_iVersion = Integer.MinValue
        End SyncLock

    End Sub

    ''' <summary>
    ''' Public as well as part of the interface; like the other tracked setters, it drops the cached
    ''' copy and bumps the version only on a real change.
    ''' </summary>
    Public Property Tenor As String Implements IPricesSettings.Tenor
        Get
            Return m_strTenor
        End Get
        Set(Value As String)
            If m_strTenor = Value Then Exit Property
            m_ValorizedSettingsInstance = Nothing
            m_strTenor = Value
            DoVersionIncr()

        End Set
    End Property

#Region " Price To IPricesSetting cast (optimized) "
    ''' <summary>
    ''' equivale a StrikeMin della classe riferimento laddove indissolubilmente definiti
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function MinimumStrike(feedType As FeedTypes) As Double Implements IPricesSettings.MinimumStrike
        ' The setting is returned only for feed types whose numeric value lies from NewBar to
        ' NewImpliedVol inclusive, so inserting or renumbering FeedTypes members changes which
        ' feeds qualify; every other feed gets 0.
        Select Case feedType
            Case FeedTypes.NewBar To FeedTypes.NewImpliedVol
                Return _SettingsData(SettingValueTypes.MinimumStrike)
        End Select
        Return 0
    End Function
    ''' <summary>
    ''' equivale a StrikeMax della classe riferimento laddove indissolubilmente definiti
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function MaximumStrike(feedType As FeedTypes) As Double Implements IPricesSettings.MaximumStrike
        ' Same feed range rule as MinimumStrike, applied to the maximum strike.
        Select Case feedType
            Case FeedTypes.NewBar To FeedTypes.NewImpliedVol
                Return _SettingsData(SettingValueTypes.MaximumStrike)
        End Select
        Return 0
    End Function

#End Region

End Class
