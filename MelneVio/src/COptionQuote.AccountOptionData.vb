' Writes one account's option cache values onto XML node attributes and defines the small
' collection and value types used alongside those caches. Each writer takes a node plus a source
' object that may be Nothing; when it is Nothing, the writer sets the same attributes to empty
' strings so the node keeps its shape. Caches are grouped in lists, and those lists are keyed by
' price value type. DateOrTextValue holds a date or a piece of text, and its setters clear
' whichever of the two was held before.
Imports System.Collections.Generic
Imports System.Xml
Imports IxroLor
Imports BridgeTraderInterfaces
Imports MelneVio.modSharedFunctions
Partial Public Class COptionQuote
    Implements IOptionQuote, IDisposable

    Partial Public Class accountOptionDataCache

        ''' <summary>
        ''' Trader is written when it is nonzero or equals Raw, and Raw is written when it differs
        ''' from Trader or Trader is zero, so at least one appears: Trader 5 and Raw 5 writes only
        ''' Trader; Trader 0 and Raw 3 writes only Raw; Trader 0 and Raw 0 writes both.
        ''' </summary>
        Private Sub WriteOptionData(ByRef node As XmlNode, ByVal status As volStatusCache)
            If status IsNot Nothing Then
                If status.Trader <> 0 Or status.Trader = status.Raw Then
                    SetXmlAttribute(node, XmlAttrTrader, status.Trader.ToString(""))
                End If
                If status.Trader <> status.Raw Or status.Trader = 0 Then
                    SetXmlAttribute(node, XmlAttrRaw, status.Raw.ToString(""))
                End If
                ' Strike and Underlying are written only when positive and different from this
                ' cache's own Strike and underlyingRate, so values that match the cache are left
                ' out of the node.
                If status.Strike > 0 And status.Strike <> Strike Then
                    SetXmlAttribute(node, XmlAttrStrike, status.Strike)
                End If
                If status.Underlying > 0 And status.Underlying <> underlyingRate Then
                    SetXmlAttribute(node, XmlAttrUnderlying, status.Underlying)
                End If
                SetXmlAttribute(node, XmlAttrStatus, status.Status.ToString())
            Else
                ' With no status, only Trader and Raw are blanked; no Status, Strike or Underlying
                ' attribute is written.
                SetXmlAttribute(node, XmlAttrTrader, "")
                SetXmlAttribute(node, XmlAttrRaw, "")
            End If
        End Sub

        Private Sub WriteRateValues(ByRef node As XmlNode, ByVal rates As IRValues)
            If rates IsNot Nothing Then
                SetXmlAttribute(node, XmlAttrDomestic, rates.Domestic)
                SetXmlAttribute(node, XmlAttrForeign, rates.Foreign)
            Else
                SetXmlAttribute(node, XmlAttrDomestic, "")
                SetXmlAttribute(node, XmlAttrForeign, "")
            End If
        End Sub

        ''' <summary>
        ''' DayValue is written whether or not a day cache is given; only the calendar, business and
        ''' volweight attributes fall back to empty strings.
        ''' </summary>
        Private Sub WriteDayCacheValues(ByRef node As XmlNode, ByVal dayCache As CFXCalendar.dteDayCache, ByVal value As Double)
            If dayCache IsNot Nothing Then
                SetXmlAttribute(node, XmlAttrCalendar, dayCache.calendar)
                SetXmlAttribute(node, XmlAttrBusiness, dayCache.business)
                SetXmlAttribute(node, XmlAttrVolWeight, dayCache.volweight)
            Else
                SetXmlAttribute(node, XmlAttrCalendar, "")
                SetXmlAttribute(node, XmlAttrBusiness, "")
                SetXmlAttribute(node, XmlAttrVolWeight, "")
            End If
            SetXmlAttribute(node, XmlAttrDayValue, value)
        End Sub

    End Class

    Public Class accountOptionDataCacheList
        Inherits List(Of accountOptionDataCache)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Builds a list that starts with the given item.
        ''' </summary>
        Public Sub New(ByVal item As accountOptionDataCache)
            Add(item)
        End Sub
    End Class

    ''' <summary>
    ''' Maps each price value type to its list of account option caches.
    ''' </summary>
    Private Class AccountOptionDataListByType
        Inherits Dictionary(Of PriceValueTypes, accountOptionDataCacheList)
    End Class

    Friend Class DateOrTextValue
        Private _dateValue As Date? = Nothing
        Private _textValue As String = Nothing

        Public Sub New()
            _dateValue = Nothing
            _textValue = Nothing
        End Sub

        Public Sub New(ByVal text As String)
            Me.New()
            _textValue = text
        End Sub

        Public Sub New(ByVal value As Date)
            Me.New()
            _dateValue = value
        End Sub

        Public ReadOnly Property DateValue As Date?
            Get
                Return _dateValue
            End Get
        End Property

        Public ReadOnly Property TextValue As String
            Get
                Return _textValue
            End Get
        End Property

        ''' <summary>
        ''' Setting a date discards any text, so a value set this way holds only the date.
        ''' </summary>
        Public Sub SetDate(ByVal value As Date)
            _textValue = Nothing
            _dateValue = value
        End Sub

        Public Sub SetText(ByVal text As String)
            _dateValue = Nothing
            _textValue = text
        End Sub

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return Equals(TryCast(obj, DateOrTextValue))
        End Function

        Public Overloads Function Equals(ByVal other As DateOrTextValue) As Boolean
            If other Is Nothing Then Return False
            ' A missing date compares as the default Date, so an instance without a date equals
            ' one holding Date.MinValue when their texts also match.
            If Date.Compare(_dateValue.GetValueOrDefault(), other.DateValue.GetValueOrDefault()) <> 0 Then Return False
            ' Two missing texts count as equal; a missing text never equals present text.
            If _textValue Is Nothing AndAlso other.TextValue Is Nothing Then Return True
            If _textValue Is Nothing OrElse other.TextValue Is Nothing Then Return False
            Return _textValue = other.TextValue
        End Function

        ''' <summary>
        ''' The hash uses the same default-date rule as Equals, and it adds 1 for missing text, so
        ''' equal instances hash alike; the Long result is passed to LongToIntegerNoOverflow to get
        ''' an Integer.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Dim hash As Long = 17
            Try
                hash = hash * 23 + _dateValue.GetValueOrDefault().GetHashCode()
                If _textValue IsNot Nothing Then
                    hash = hash * 23 + _textValue.GetHashCode()
                Else
                    hash = hash * 23 + 1
                End If
            Catch ex As Exception
            End Try
            Return LongToIntegerNoOverflow(hash)
        End Function
    End Class

    Partial Private Class AccountOptionComparer
        Implements IComparer(Of accountOptionDataCache)

        ''' <summary>
        ''' Keeps the given integer as the sort direction; it cannot change after construction.
        ''' </summary>
        Sub New(ByVal intAccount As Integer)
            Me._sortDirection = intAccount
        End Sub

        Private ReadOnly _sortDirection As Integer
    End Class

End Class
