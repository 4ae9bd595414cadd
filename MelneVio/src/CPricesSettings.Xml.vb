Imports IxroLor
Imports System.Xml
Imports System.Runtime.CompilerServices

Partial Public Class CPricesSettings

    ''' <summary>The settings the XML of a tenor carries under their own tag names.</summary>
    Private Shared ReadOnly TaggedSettings As SettingValueTypes() = {
        SettingValueTypes.ExpirationDate, SettingValueTypes.SpreadPerc, SettingValueTypes.MinimumDistance,
        SettingValueTypes.MinSpreadPerc, SettingValueTypes.PriorityRatio, SettingValueTypes.MinimumStrike,
        SettingValueTypes.MaximumStrike, SettingValueTypes.MaxSpreadValue, SettingValueTypes.MaxBidMargin,
        SettingValueTypes.MinimumRate, SettingValueTypes.MinimumSpadaValue, SettingValueTypes.Leverage,
        SettingValueTypes.ForceHedgingFullRange, SettingValueTypes.MinTradeableFXQty, SettingValueTypes.MinSpreadValue}

    ''' <summary>
    ''' One setting of this tenor. A setting never stored reads as its default: 1 for
    ''' ForceHedgingFullRange, 0 for every other. Storing a new value drops the cached copy and
    ''' advances the version. The stored flag is accepted for the export paths; a tenor has no
    ''' other source of values, so both readings agree.
    ''' </summary>
    Friend Property _SettingsData(ByVal settingType As SettingValueTypes, Optional ByVal stored As Boolean = False) As Double
        Get
            Dim value As Double
            SyncLock m_Sync
                If m_previousValues.TryGetValue(CByte(settingType), value) Then Return value
            End SyncLock
            If settingType = SettingValueTypes.ForceHedgingFullRange Then Return 1
            Return 0
        End Get
        Set(ByVal value As Double)
            SyncLock m_Sync
                Dim old As Double
                If m_previousValues.TryGetValue(CByte(settingType), old) AndAlso old = value Then Exit Property
                m_previousValues(CByte(settingType)) = value
                m_ValorizedSettingsInstance = Nothing
                DoVersionIncr()
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' The tenor's element as BuildXmlNode writes it, plus every nonzero setting that has no tag
    ''' of its own (smile, rates, maturity), named after the setting: an attribute in the
    ''' attribute form, a child element in the FullSettings form.
    ''' </summary>
    Friend Function BuildFullXmlNode(ByRef doc As XmlDocument) As XmlNode
        Dim node As XmlNode = BuildXmlNode(doc)
        SyncLock m_Sync
            For Each kv As KeyValuePair(Of Byte, Double) In m_previousValues
                Dim settingType As SettingValueTypes = CType(kv.Key, SettingValueTypes)
                If kv.Value = 0 OrElse Array.IndexOf(TaggedSettings, settingType) >= 0 Then Continue For
                If m_XMLFormat = FxBXMLFormat.FullSettings Then
                    AppendXmlNumber(doc, node, settingType.ToString(), kv.Value)
                Else
                    SetXmlAttribute(node, settingType.ToString(), kv.Value.ToString("R", USCULTURE))
                End If
            Next
        End SyncLock
        Return node
    End Function

    ''' <summary>Reads what BuildFullXmlNode writes, replacing the tenor's content.</summary>
    Friend Sub ReadFullXmlNode(ByVal node As XmlNode)
        ImportXmlNode(node, True)
        If node.Name = XmlFullPricesSettingsNode Then m_XMLFormat = FxBXMLFormat.FullSettings
        Dim settingType As SettingValueTypes
        For Each attr As XmlAttribute In node.Attributes
            If [Enum].TryParse(attr.Name, settingType) AndAlso Array.IndexOf(TaggedSettings, settingType) < 0 Then
                _SettingsData(settingType) = ParseDoubleOrDefault(attr.Value, 0)
            End If
        Next
        For Each child As XmlNode In node.ChildNodes
            If [Enum].TryParse(child.Name, settingType) AndAlso Array.IndexOf(TaggedSettings, settingType) < 0 Then
                _SettingsData(settingType) = ParseDoubleOrDefault(child.InnerText, 0)
            End If
        Next
    End Sub

End Class

''' <summary>
''' Sets one setting of a tenor. The interface only reads settings; callers that build settings
''' for a what-if price (the risk manager) write them through this.
''' </summary>
Public Module PricesSettingsExtensions
    <Extension()>
    Public Sub set_SettingsData(ByVal settings As IPricesSettings, ByVal settingType As SettingValueTypes, ByVal value As Double)
        DirectCast(settings, CPricesSettings)._SettingsData(settingType) = value
    End Sub
End Module
