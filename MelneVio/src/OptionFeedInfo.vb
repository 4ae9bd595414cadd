''' <summary>
''' Describes a price feed from an integer ID. The constructor splits the ID into a base feed number
''' and, for IDs above 10000, a provider part. It then builds a fixed FeedDetails record for that
''' base number. The read-only properties forward to that record, and Name and ShortName return the
''' record's own names only while the base ID still equals the ID passed in. The default Model
''' property maps the base feed and a price value type to a model number, and CalculateYearFraction
''' picks a maturity value by the record's price style. Only MinCalendarDTE can change after
''' construction.
''' </summary>
Public Class OptionFeedInfo

    ' whatever aggregate feedid's like to pass to an option contract as a "feedid".  This is just common code copied to easy

    ' this is for the "bidOffer" weighted aggregate price - bid price is the ask price of the lowest bid in an option book 
    ' offer price is the ask price of the lowest offer in the option book
    Public Const AGGREGATE_FEEDID_BIDOFFER As Integer = 998
    ' this is for the "midpoint" weighted aggregate price - mid point is: (ask price of lowest bid in an option book + ask price of lowest offer in the option book) divided by 2
    Public Const AGGREGATE_FEEDID_MIDPOINT As Integer = 999

    ''' <summary>
    ''' Feed number used to choose the details record: 0 to 20, 998 or 999 when recognized, and -1
    ''' for any other value.
    ''' </summary>
    Public ReadOnly BaseID As Integer

    ''' <summary>
    ''' The ID exactly as passed to the constructor, kept even when BaseID is reduced or reset to
    ''' -1.
    ''' </summary>
    Public ReadOnly DisplayID As Integer
    ''' <summary>
    ''' The ID with its last four digits cleared, so 30005 gives 30000; zero when the ID is 10000 or
    ''' less.
    ''' </summary>
    Public ReadOnly BTLPFeedID As Integer
    ''' <summary>
    ''' BTLPFeedID divided by the multiplier, so 30005 gives 3; zero when the ID is 10000 or less.
    ''' </summary>
    Public ReadOnly BTLPProviderID As Integer
    ''' <summary>
    ''' Separates the provider part, above the last four digits, from the base feed number.
    ''' </summary>
    Public Shared ReadOnly BTLP_FEEDID_MULTIPLIER As Integer = 10000

    ''' <summary>
    ''' Per-instance record of names, feed type, price style and tenors for one base feed. Each
    ''' OptionFeedInfo builds its own, so changing MinCalendarDte on one does not affect another.
    ''' </summary>
    Private Class FeedDetails
        Public Enum PriceStyle
            fractional
            whole
        End Enum
        Public ReadOnly FeedId As Integer
        Public ReadOnly FullName As String
        Public ReadOnly FeedType As IxroLor.FeedTypes
        Public ReadOnly Precision As PriceStyle
        Public ReadOnly ShortName2 As String
        ''' <summary>
        ''' Created fresh for every record with the same entries. Tenors hands the array out by
        ''' reference, so a caller that edits it changes this record's array.
        ''' </summary>
        Public ReadOnly Tenors2 As String() = New System.String() {[Module].t(Of String)(1395804771UI), [Module].t(Of String)(1128545015UI), [Module].p(Of String)(1658655543UI), [Module].u(Of String)(204711899UI), [Module].t(Of String)(1262801933UI), [Module].q(Of String)(4039444545UI), [Module].u(Of String)(2986164953UI), [Module].s(Of String)(1222384829UI), [Module].u(Of String)(4210159597UI)}
        ''' <summary>
        ''' The only field of the record that can change after construction, through
        ''' OptionFeedInfo.MinCalendarDTE.
        ''' </summary>
        Public MinCalendarDte As Integer = 0
        Public Sub New(ByVal ID As Integer, ByVal strName As String, ByVal eType As IxroLor.FeedTypes, ByVal ePrecision As PriceStyle, ByVal strShortName As String)
            ' Chains to the full constructor with a minimum calendar DTE of zero; every case in
            ' OptionFeedInfo uses this form.
            Me.New(ID, strName, eType, ePrecision, strShortName, 0)
        End Sub
        Public Sub New(ByVal ID As Integer, ByVal strName As String, ByVal eType As IxroLor.FeedTypes, ByVal ePrecision As PriceStyle, ByVal strShortName As String, ByVal bMinCalendarDTE As Integer)
            FeedId = ID
            FullName = strName
            FeedType = eType
            Precision = ePrecision
            ShortName2 = strShortName
            MinCalendarDte = bMinCalendarDTE
        End Sub

    End Class

    Private m_Details As FeedDetails

    ''' <summary>
    ''' True for the feed types given to IDs 998 and 999; every other base ID, including -1, gives
    ''' False.
    ''' </summary>
    Public ReadOnly Property IsAggregateFeed() As Boolean
        Get
            ' if it's market average, or a bid/offer aggregate
            If m_Details.FeedType <> IxroLor.FeedTypes.maverage Then
                Return m_Details.FeedType = IxroLor.FeedTypes.BID_OFFER_AGGREGATE
            End If
            Return True
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            ' BaseID differs from DisplayID for IDs above 10000 and for unrecognized IDs, so those
            ' get the alternate string instead of the record's name. For example, 30005 has BaseID
            ' 5 but does not get feed 5's name.
            If BaseID = DisplayID Then
                Return m_Details.FullName
            Else
                Return [Module].s(Of String)(1225773091UI)
            End If
        End Get
    End Property

    Public ReadOnly Property Type() As IxroLor.FeedTypes
        Get
            Return m_Details.FeedType
        End Get
    End Property
    Public ReadOnly Property ShortName() As String
        Get
            ' Follows the same rule as Name, so provider-prefixed and unrecognized IDs never see
            ' the record's short name.
            If BaseID = DisplayID Then
                Return m_Details.ShortName2
            Else
                Return [Module].q(Of String)(4089732019UI)
            End If
        End Get
    End Property

    Public ReadOnly Property Tenors() As String()
        Get
            Return m_Details.Tenors2
        End Get
    End Property

    ' this is the min cal DTE - should not default can go too wrong
    Public Property MinCalendarDTE() As Integer
        Get
            Return m_Details.MinCalendarDte
        End Get
        Set(value As Integer)
            m_Details.MinCalendarDte = value
        End Set
    End Property

    ' this is the id of the feed in question
    Public Sub New(ByVal ID As Integer)

        DisplayID = ID
        ' An ID of exactly 10000 stays in this branch, keeps BaseID 10000 and then falls to Case
        ' Else, becoming -1. Negative IDs also take this branch and end as -1.
        If ID <= BTLP_FEEDID_MULTIPLIER Then

            BaseID = ID
            BTLPFeedID = 0
            BTLPProviderID = 0
        Else

            ' Keeps the last four digits as the base feed, so 30005 gives BaseID 5 and 20998 gives
            ' 998, an aggregate feed.
            BaseID = ID Mod BTLP_FEEDID_MULTIPLIER
            BTLPFeedID = DisplayID - (DisplayID Mod BTLP_FEEDID_MULTIPLIER)
            ' The subtraction leaves an exact multiple, so the division has no remainder and CInt
            ' does not round.
            BTLPProviderID = CInt((DisplayID - (DisplayID Mod BTLP_FEEDID_MULTIPLIER)) / BTLP_FEEDID_MULTIPLIER)
        End If

        ' IDs 2, 4, 7, 9, 12, 14, 16, 18 and 20 are recognized but get empty names and the
        ' UNCONFIGURED type. Only Case Else resets BaseID.
        Select Case BaseID

            Case 0
                m_Details = New FeedDetails(BaseID, [Module].p(Of String)(2067742161UI), IxroLor.FeedTypes.LV1, FeedDetails.PriceStyle.fractional, [Module].s(Of String)(2106705145UI))
            Case 1
                m_Details = New FeedDetails(BaseID, [Module].s(Of String)(2987637199UI), IxroLor.FeedTypes.LV2, FeedDetails.PriceStyle.whole, [Module].q(Of String)(3298092703UI))
            Case 2
                m_Details = New FeedDetails(BaseID, "", IxroLor.FeedTypes.UNCONFIGURED, FeedDetails.PriceStyle.whole, "")
            Case 3
                m_Details = New FeedDetails(BaseID, [Module].u(Of String)(2608757019UI), IxroLor.FeedTypes.LV2, FeedDetails.PriceStyle.whole, [Module].q(Of String)(4258117377UI))
            Case 4
                m_Details = New FeedDetails(BaseID, "", IxroLor.FeedTypes.UNCONFIGURED, FeedDetails.PriceStyle.whole, "")
            Case 5
                m_Details = New FeedDetails(BaseID, [Module].t(Of String)(3596228009UI), IxroLor.FeedTypes.LVC, FeedDetails.PriceStyle.whole, [Module].q(Of String)(443162418UI))
            Case 6
                m_Details = New FeedDetails(BaseID, [Module].q(Of String)(2194826408UI), IxroLor.FeedTypes.LV2, FeedDetails.PriceStyle.whole, [Module].s(Of String)(1004693012UI))
            Case 7
                m_Details = New FeedDetails(BaseID, "", IxroLor.FeedTypes.UNCONFIGURED, FeedDetails.PriceStyle.whole, "")
            Case 8
                m_Details = New FeedDetails(BaseID, [Module].s(Of String)(1885625066UI), IxroLor.FeedTypes.LV2, FeedDetails.PriceStyle.whole, [Module].q(Of String)(2624551271UI))
            Case 9
                m_Details = New FeedDetails(BaseID, "", IxroLor.FeedTypes.UNCONFIGURED, FeedDetails.PriceStyle.whole, "")
            Case 10
                ' Uses the same full-name value as case 5 but with the LVC_WHOLE type.
                m_Details = New FeedDetails(BaseID, [Module].t(Of String)(3596228009UI), IxroLor.FeedTypes.LVC_WHOLE, FeedDetails.PriceStyle.whole, [Module].t(Of String)(2930300082UI))
            Case 11
                m_Details = New FeedDetails(BaseID, [Module].p(Of String)(1221447543UI), IxroLor.FeedTypes.LV1_WHOLE, FeedDetails.PriceStyle.whole, [Module].q(Of String)(3298092703UI))
            Case 12
                m_Details = New FeedDetails(BaseID, "", IxroLor.FeedTypes.UNCONFIGURED, FeedDetails.PriceStyle.whole, "")
            Case 13
                m_Details = New FeedDetails(BaseID, [Module].q(Of String)(81247965UI), IxroLor.FeedTypes.LV2, FeedDetails.PriceStyle.whole, [Module].q(Of String)(3104563608UI))
            Case 14
                m_Details = New FeedDetails(BaseID, "", IxroLor.FeedTypes.UNCONFIGURED, FeedDetails.PriceStyle.whole, "")
            Case 15
                m_Details = New FeedDetails(BaseID, [Module].s(Of String)(456228142UI), IxroLor.FeedTypes.LV2, FeedDetails.PriceStyle.whole, [Module].s(Of String)(2218092250UI))
            Case 16
                m_Details = New FeedDetails(BaseID, "", IxroLor.FeedTypes.UNCONFIGURED, FeedDetails.PriceStyle.whole, "")
            Case 17
                m_Details = New FeedDetails(BaseID, [Module].p(Of String)(2772987676UI), IxroLor.FeedTypes.LV2, FeedDetails.PriceStyle.whole, [Module].u(Of String)(3065008500UI))
            Case 18
                m_Details = New FeedDetails(BaseID, "", IxroLor.FeedTypes.UNCONFIGURED, FeedDetails.PriceStyle.whole, "")
            Case 19
                m_Details = New FeedDetails(BaseID, [Module].s(Of String)(1446853170UI), IxroLor.FeedTypes.LV1_WHOLE, FeedDetails.PriceStyle.whole, [Module].q(Of String)(418018681UI))
            Case 20
                m_Details = New FeedDetails(BaseID, "", IxroLor.FeedTypes.UNCONFIGURED, FeedDetails.PriceStyle.whole, "")
            Case (AGGREGATE_FEEDID_BIDOFFER)
                m_Details = New FeedDetails(BaseID, [Module].q(Of String)(3441334324UI), IxroLor.FeedTypes.maverage, FeedDetails.PriceStyle.fractional, [Module].u(Of String)(3130924752UI))
            Case (AGGREGATE_FEEDID_MIDPOINT)
                m_Details = New FeedDetails(BaseID, [Module].p(Of String)(1235508234UI), IxroLor.FeedTypes.BID_OFFER_AGGREGATE, FeedDetails.PriceStyle.fractional, [Module].p(Of String)(671311822UI))
            Case Else
                ' Resetting BaseID makes it differ from DisplayID, so Name and ShortName return
                ' their alternate strings and Model returns -1.
                BaseID = -1
                m_Details = New FeedDetails(BaseID, "", IxroLor.FeedTypes.UNCONFIGURED, FeedDetails.PriceStyle.fractional, "")
        End Select
    End Sub

    ''' <summary>
    ''' For LV1, LVC and LVC_WHOLE feeds, the two fallthru price types return BaseID + 1: base 0
    ''' with bid_fallthru gives 1, and base 5 gives 6. Every other combination returns BaseID. The
    ''' provider part of DisplayID is never included.
    ''' </summary>
    Default Public ReadOnly Property Model(ByVal priceType As IxroLor.PriceValueTypes) As Integer
        Get
            Dim RetVal As Integer
            ' Copy taken before the Try so the Catch branch has a value to return.
            Dim TempBaseID As Integer = BaseID
            Try
                If ((Type = IxroLor.FeedTypes.LV1) Or (Type = IxroLor.FeedTypes.LVC) Or (Type = IxroLor.FeedTypes.LVC_WHOLE)) Then
                    If ((priceType = IxroLor.PriceValueTypes.bid_fallthru) Or (priceType = IxroLor.PriceValueTypes.ask_fallthru)) Then RetVal = BaseID + 1 Else RetVal = BaseID
                ElseIf ((Type = IxroLor.FeedTypes.LV2) Or (Type = IxroLor.FeedTypes.LV1_WHOLE)) Then
                    RetVal = BaseID
                Else
                    RetVal = TempBaseID
                End If
            Catch
                RetVal = TempBaseID
            End Try
            Model = RetVal
        End Get
    End Property

    ''' <summary>
    ''' Returns a year value for pricing. rtDateCache is passed ByRef but is only read here.
    ''' </summary>
    Friend Function CalculateYearFraction(ByRef rtDateCache As CFXCalendar.dteDayCache, ByVal MaturityYears As Double) As Double
        ' calculates days of maturity contract has

        Dim RetVal As Double = 0
        ' Fractional style covers base 0, the two aggregate feeds and unrecognized IDs.
        If m_Details.Precision = FeedDetails.PriceStyle.fractional Then
            ' floating point ticks like EURUSD
            RetVal = MaturityYears
        Else
            ' Whole-price feeds use the cache's calendar value instead, unless it is zero or the
            ' maturity is under one year. For example, calendar 0.3 with MaturityYears 2 gives
            ' 0.3, while MaturityYears 0.5 gives 0.5.
            RetVal = rtDateCache.calendar
            If RetVal = 0 Or MaturityYears < 1 Then RetVal = MaturityYears
        End If
        ' The floor keeps the result positive, so zero or negative input, such as MaturityYears -1
        ' on a fractional feed, returns 0.0000001.
        If RetVal <= 0 Then RetVal = 0.0000001 ' this would look like 100K calls should the calendar value not be calculated
        Return RetVal

    End Function

End Class
