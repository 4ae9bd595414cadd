Imports IxroLor
Imports System.Xml

''' <summary>
''' The settings models of a symbol, by model number. Model 0 is the company's own model; a price
''' feed reads the model its feed info names.
''' </summary>
Public Class CCompanySettingsCollection
    Implements ICompanySettingsCollection, IDisposable

    Private m_Parent As ICompanyPrices
    Private m_Models As New SortedDictionary(Of Integer, ICompanySettings)
    Private m_XMLFormat As FxBXMLFormat
    Private ReadOnly m_Sync As New Object

    Public Sub New(ByRef CompanyPrices As ICompanyPrices)
        m_Parent = CompanyPrices
    End Sub

    Private Shared Function ModelOf(ByVal settings As ICompanySettings) As Integer
        Dim own As CCompanySettings = TryCast(settings, CCompanySettings)
        If own Is Nothing Then Return 0
        Return own.ModelNumber
    End Function

    ''' <summary>The model with that number, or Nothing.</summary>
    Private ReadOnly Property Item(ByVal Index As Integer) As ICompanySettings Implements ICompanySettingsCollection.Item
        Get
            Dim result As ICompanySettings = Nothing
            SyncLock m_Sync
                m_Models.TryGetValue(Index, result)
            End SyncLock
            Return result
        End Get
    End Property

    Private ReadOnly Property Count As Integer Implements ICompanySettingsCollection.Count
        Get
            SyncLock m_Sync
                Return m_Models.Count
            End SyncLock
        End Get
    End Property

    Friend ReadOnly Property ModelNumbers As Integer() Implements ICompanySettingsCollection.ModelNumbers
        Get
            SyncLock m_Sync
                Return m_Models.Keys.ToArray()
            End SyncLock
        End Get
    End Property

    Private Property XMLFormat As FxBXMLFormat Implements ICompanySettingsCollection.XMLFormat
        Get
            Return m_XMLFormat
        End Get
        Set(ByVal value As FxBXMLFormat)
            m_XMLFormat = value
        End Set
    End Property

    ''' <summary>Adds the model under its number, replacing a model of the same number.</summary>
    Private Sub Add(ByVal Settings As ICompanySettings) Implements ICompanySettingsCollection.Add
        SyncLock m_Sync
            m_Models(ModelOf(Settings)) = Settings
        End SyncLock
    End Sub

    Private Sub Remove(ByVal Index As Integer) Implements ICompanySettingsCollection.Remove
        SyncLock m_Sync
            m_Models.Remove(Index)
        End SyncLock
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        SyncLock m_Sync
            Return New List(Of ICompanySettings)(m_Models.Values).GetEnumerator()
        End SyncLock
    End Function

    ''' <summary>
    ''' Marks every model as changed now, so option caches built from the earlier settings are
    ''' rebuilt.
    ''' </summary>
    Friend Sub Refresh()
        For Each settings As ICompanySettings In Me
            Dim own As CCompanySettings = TryCast(settings, CCompanySettings)
            If own IsNot Nothing Then own.Touch()
        Next
    End Sub

    ''' <summary>A copy of the models as they are now, for the price history.</summary>
    Friend Function GetWrappedSettings() As ICompanySettingsCollection
        Dim copy As New CCompanySettingsCollection(m_Parent)
        Dim doc As New XmlDocument
        copy.m_XMLFormat = m_XMLFormat
        copy.ImportXmlNode(BuildXmlNode(doc, False), True)
        Return copy
    End Function

    ''' <summary>The models element, one child per model.</summary>
    Friend Function BuildXmlNode(ByVal doc As XmlDocument, ByVal compact As Boolean) As XmlNode
        Dim node As XmlNode = CreateXmlElement(doc, mConstSettingsModels)
        For Each settings As ICompanySettings In Me
            Dim own As CCompanySettings = DirectCast(settings, CCompanySettings)
            For Each ps As IPricesSettings In own
                ps.XMLFormat = m_XMLFormat
            Next
            node.AppendChild(own.BuildXmlNode(doc, compact))
        Next
        Return node
    End Function

    ''' <summary>
    ''' Reads a models element, or a single model element. With replace the models held are
    ''' dropped first; otherwise a model read is merged into the model of the same number.
    ''' </summary>
    Friend Sub ImportXmlNode(ByVal node As XmlNode, ByVal replace As Boolean)
        If node Is Nothing Then Exit Sub
        If replace Then
            SyncLock m_Sync
                m_Models.Clear()
            End SyncLock
        End If
        If node.Name = mConstSettings OrElse node.Name = mConstCompanySettings Then
            ImportModel(node, replace)
        Else
            For Each child As XmlNode In node.ChildNodes
                If child.NodeType = XmlNodeType.Element Then ImportModel(child, replace)
            Next
        End If
    End Sub

    Private Sub ImportModel(ByVal node As XmlNode, ByVal replace As Boolean)
        Dim model As Integer = 0
        Dim attr As XmlAttribute = node.Attributes(XmlAttrModel)
        If attr IsNot Nothing Then model = ParseInt32(attr.Value)
        Dim settings As CCompanySettings = TryCast(Item(model), CCompanySettings)
        If settings Is Nothing Then
            settings = New CCompanySettings(m_Parent)
            settings.ModelNumber = model
            Add(settings)
        End If
        settings.ImportXmlNode(node, replace)
    End Sub

    ''' <summary>
    ''' The models of the other collection that differ from this one; a model with no difference is
    ''' left out, so no difference at all gives an empty element.
    ''' </summary>
    Friend Function BuildDiffXmlNode(ByVal other As ICompanySettingsCollection) As XmlNode
        Dim doc As New XmlDocument
        Dim node As XmlNode = CreateXmlElement(doc, mConstSettingsModels)
        For Each settings As ICompanySettings In Me
            Dim own As CCompanySettings = DirectCast(settings, CCompanySettings)
            Dim diff As XmlNode = own.BuildDiffXmlNode(TryCast(other(own.ModelNumber), CCompanySettings))
            If diff.ChildNodes.Count > 0 Then node.AppendChild(doc.ImportNode(diff, True))
        Next
        Return node
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock m_Sync
            m_Models.Clear()
        End SyncLock
        m_Parent = Nothing
    End Sub

End Class
