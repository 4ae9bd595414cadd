Imports IxroLor
Imports System.Xml

''' <summary>
''' One settings model of a symbol: the prices settings of each tenor, newest entry first per
''' tenor, and the symbol's margin values. Clones of the company prices for other accounts share
''' the model's data.
''' </summary>
Public Class CCompanySettings
    Implements ICompanySettings

    Private m_Parent As ICompanyPrices
    Private m_Data As CompanySettingsData

    ''' <summary>The part of a settings model its account clones share.</summary>
    Friend Class CompanySettingsData
        Public ReadOnly Sync As New Object
        Public Symbol As String = ""
        Public ModelNumber As Integer = 0
        Public ReadOnly Settings As New List(Of IPricesSettings)
        Public ReadOnly SAMData As New Dictionary(Of SAMDataValues, Double)
        Public LastStartOfDay As DateTime = DateTime.MinValue
    End Class

    Public Sub New(ByRef CompanyPrices As ICompanyPrices)
        Me.New(CompanyPrices, New CompanySettingsData)
    End Sub

    Friend Sub New(ByVal CompanyPrices As ICompanyPrices, ByVal data As CompanySettingsData)
        m_Parent = CompanyPrices
        m_Data = If(data, New CompanySettingsData)
    End Sub

    Friend ReadOnly Property SettingsData As CompanySettingsData
        Get
            Return m_Data
        End Get
    End Property

    Friend Property ModelNumber As Integer
        Get
            Return m_Data.ModelNumber
        End Get
        Set(ByVal value As Integer)
            m_Data.ModelNumber = value
        End Set
    End Property

    ''' <summary>
    ''' The time the model last changed. It moves forward on every change, so caches built from an
    ''' older state can tell they are stale.
    ''' </summary>
    Friend Function getLastStartOfDay() As DateTime
        SyncLock m_Data.Sync
            Return m_Data.LastStartOfDay
        End SyncLock
    End Function

    Friend Sub Touch()
        SyncLock m_Data.Sync
            Dim now As DateTime = DateTime.UtcNow
            If now <= m_Data.LastStartOfDay Then now = m_Data.LastStartOfDay.AddTicks(1)
            m_Data.LastStartOfDay = now
        End SyncLock
    End Sub

    Private Property Symbol As String Implements ICompanySettings.Symbol
        Get
            Return m_Data.Symbol
        End Get
        Set(ByVal value As String)
            m_Data.Symbol = If(value, "")
        End Set
    End Property

    ''' <summary>
    ''' The settings of an expiry: the newest entry whose expiry falls on that day, else the newest
    ''' of the first later expiry, else of the last one. Nothing when the model is empty.
    ''' </summary>
    Private ReadOnly Property PricesSettings(ByVal expiryDate As Date) As IPricesSettings Implements ICompanySettings.PricesSettings
        Get
            Dim pillars As List(Of IPricesSettings) = Me.Pillars(expiryDate)
            If pillars.Count = 0 Then Return Nothing
            Return pillars(pillars.Count - 1)
        End Get
    End Property

    ''' <summary>The newest settings of the tenor entered at or before asOf; Nothing if none.</summary>
    Private ReadOnly Property PricesSettings(ByVal tenor As String, ByVal asOf As Date) As IPricesSettings Implements ICompanySettings.PricesSettings
        Get
            Dim found As IPricesSettings = Nothing
            SyncLock m_Data.Sync
                For Each ps As IPricesSettings In m_Data.Settings
                    If String.Equals(ps.Tenor, tenor, StringComparison.OrdinalIgnoreCase) AndAlso ps.EntryDate <= asOf Then
                        If found Is Nothing OrElse ps.EntryDate > found.EntryDate Then found = ps
                    End If
                Next
            End SyncLock
            Return found
        End Get
    End Property

    ''' <summary>
    ''' The settings an expiry is priced from: one entry when an expiry falls on that day or the day
    ''' lies outside the expiries held (the nearest one), else the two expiries around it. For each
    ''' expiry the newest entry counts.
    ''' </summary>
    Friend Function Pillars(ByVal expiryDate As Date) As List(Of IPricesSettings)
        Dim lower As IPricesSettings = Nothing
        Dim upper As IPricesSettings = Nothing
        Dim result As New List(Of IPricesSettings)
        SyncLock m_Data.Sync
            For Each ps As IPricesSettings In m_Data.Settings
                Dim d As Date = ps.ExpirationDate.Date
                If d <= expiryDate.Date AndAlso (lower Is Nothing OrElse d > lower.ExpirationDate.Date OrElse (d = lower.ExpirationDate.Date AndAlso ps.EntryDate > lower.EntryDate)) Then lower = ps
                If d >= expiryDate.Date AndAlso (upper Is Nothing OrElse d < upper.ExpirationDate.Date OrElse (d = upper.ExpirationDate.Date AndAlso ps.EntryDate > upper.EntryDate)) Then upper = ps
            Next
        End SyncLock
        If lower IsNot Nothing AndAlso upper IsNot Nothing AndAlso lower IsNot upper AndAlso lower.ExpirationDate.Date <> upper.ExpirationDate.Date Then
            result.Add(lower)
            result.Add(upper)
        ElseIf upper IsNot Nothing Then
            result.Add(upper)
        ElseIf lower IsNot Nothing Then
            result.Add(lower)
        End If
        Return result
    End Function

    Private Sub Add(ByVal PricesSettings As IPricesSettings) Implements ICompanySettings.Add
        SyncLock m_Data.Sync
            m_Data.Settings.Add(PricesSettings)
        End SyncLock
        Touch()
    End Sub

    Private Sub ClearSettings() Implements ICompanySettings.ClearSettings
        SyncLock m_Data.Sync
            m_Data.Settings.Clear()
        End SyncLock
        Touch()
    End Sub

    ''' <summary>A margin value of the symbol; 0 when the model holds none.</summary>
    Private Function GetSAMData(ByVal valueType As SAMDataValues) As Double Implements ICompanySettings.GetSAMData
        Dim value As Double = 0
        SyncLock m_Data.Sync
            m_Data.SAMData.TryGetValue(valueType, value)
        End SyncLock
        Return value
    End Function

    Private Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        SyncLock m_Data.Sync
            Return New List(Of IPricesSettings)(m_Data.Settings).GetEnumerator()
        End SyncLock
    End Function

#Region "XML"
    Private Function ExportXml() As String Implements ICompanySettings.ExportXml
        Return BuildXmlNode(New XmlDocument, False).OuterXml
    End Function

    Private Sub ImportXml(ByVal Xml As String) Implements ICompanySettings.ImportXml
        Dim doc As New XmlDocument
        doc.XmlResolver = Nothing
        If Len(Xml) = 0 Then Exit Sub
        doc.LoadXml(Xml)
        ImportXmlNode(doc.DocumentElement, True)
    End Sub

    ''' <summary>
    ''' The model element: symbol, model number and margin values as attributes, one child per
    ''' prices settings. With compact only each tenor's expiration setting is written.
    ''' </summary>
    Friend Function BuildXmlNode(ByVal doc As XmlDocument, ByVal compact As Boolean) As XmlNode
        Dim node As XmlNode = CreateXmlElement(doc, mConstSettings)
        SyncLock m_Data.Sync
            If Len(m_Data.Symbol) > 0 Then SetXmlAttribute(node, XmlAttrSymbol, m_Data.Symbol)
            SetXmlAttribute(node, XmlAttrModel, m_Data.ModelNumber)
            For Each kv As KeyValuePair(Of SAMDataValues, Double) In m_Data.SAMData
                SetXmlAttribute(node, kv.Key.ToString(), kv.Value.ToString(USCULTURE))
            Next
            For Each ps As IPricesSettings In m_Data.Settings
                Dim cps As CPricesSettings = DirectCast(ps, CPricesSettings)
                If compact Then
                    node.AppendChild(cps.BuildCompactXmlNode(doc))
                Else
                    node.AppendChild(cps.BuildFullXmlNode(doc))
                End If
            Next
        End SyncLock
        Return node
    End Function

    ''' <summary>
    ''' Reads a model element. With replace the tenors and margin values held are dropped first;
    ''' otherwise the tenors read are added to them.
    ''' </summary>
    Friend Sub ImportXmlNode(ByVal node As XmlNode, ByVal replace As Boolean)
        If node Is Nothing Then Exit Sub
        SyncLock m_Data.Sync
            If replace Then
                m_Data.Settings.Clear()
                m_Data.SAMData.Clear()
            End If
            For Each attr As XmlAttribute In node.Attributes
                Dim samValue As SAMDataValues
                If attr.Name = XmlAttrSymbol Then
                    m_Data.Symbol = attr.Value
                ElseIf attr.Name = XmlAttrModel Then
                    m_Data.ModelNumber = ParseInt32(attr.Value)
                ElseIf [Enum].TryParse(attr.Name, samValue) Then
                    m_Data.SAMData(samValue) = ParseDoubleOrDefault(attr.Value, 0)
                End If
            Next
            For Each child As XmlNode In node.ChildNodes
                If child.NodeType <> XmlNodeType.Element Then Continue For
                Dim ps As New CPricesSettings(m_Parent)
                ps.ReadFullXmlNode(child)
                m_Data.Settings.Add(ps)
            Next
        End SyncLock
        Touch()
    End Sub

    ''' <summary>
    ''' The tenors of the other model that differ from this one, matched by tenor name, then by
    ''' expiry. A tenor only this model holds is left out.
    ''' </summary>
    Friend Function BuildDiffXmlNode(ByVal other As CCompanySettings) As XmlNode
        Dim doc As New XmlDocument
        Dim node As XmlNode = CreateXmlElement(doc, mConstSettings)
        SetXmlAttribute(node, XmlAttrModel, m_Data.ModelNumber)
        Dim mine As List(Of IPricesSettings)
        SyncLock m_Data.Sync
            mine = New List(Of IPricesSettings)(m_Data.Settings)
        End SyncLock
        For Each ps As IPricesSettings In mine
            Dim match As IPricesSettings = Nothing
            If other IsNot Nothing Then
                For Each ops As IPricesSettings In other
                    If (Len(ps.Tenor) > 0 AndAlso ps.Tenor = ops.Tenor) OrElse (Len(ps.Tenor) = 0 AndAlso ps.ExpirationDate = ops.ExpirationDate) Then
                        match = ops
                        Exit For
                    End If
                Next
            End If
            If match IsNot Nothing Then
                Dim diff As XmlNode = DirectCast(ps, CPricesSettings).BuildDiffXmlNode(match)
                If diff.ChildNodes.Count > 0 OrElse diff.Attributes.Count > 0 Then node.AppendChild(doc.ImportNode(diff, True))
            End If
        Next
        Return node
    End Function
#End Region

End Class
