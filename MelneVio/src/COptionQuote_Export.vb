' Extends a nested cache-entry class with a readable status, an earliest settings date, an XML
' audit export and a reuse check. exportAuditXMLNode turns the cached fields into one
' price-history element, reading StatusText and settingsDate on the way, and adds lower and upper
' bound child elements when bracketing data exists. NeedsRecalculation compares the entry's option
' date, calendar day, model date and setting time, and the owning quote's overrides, against
' current values to decide whether the entry can still be reused.
Imports System.Xml
Imports IxroLor

Partial Public Class COptionQuote

    Partial Public Class accountOptionDataCache

        ''' <summary>
        ''' Conditions are tested in a fixed priority order and the first match wins, so an entry
        ''' that is both filtered out and stale reports only "Filtered out". An empty string means
        ''' no condition applied and the entry is not included in the calculation.
        ''' </summary>
        Public ReadOnly Property StatusText As String
            Get
                Dim rVal As String
                If FilteredOut Then
                    rVal = "Filtered out"
                ElseIf settingsDateStale Then
                    rVal = "Settings date is stale"
                ElseIf Not volatility Is Nothing AndAlso volatility.Status = COptionQuote.genericStatus.InvalidInterpolationData Then
                    rVal = "Invalid interpolation data"
                ElseIf Not volatility Is Nothing AndAlso volatility.Status = COptionQuote.genericStatus.OutOfRange Then
                    rVal = "Volatility out of range"
                ElseIf dteStatus <> COptionQuote.genericStatus.Success Then
                    rVal = "Days to expiry unavailable"
                ElseIf deltaStatus <> COptionQuote.genericStatus.Success Then
                    rVal = "Delta unavailable"
                ElseIf volatility Is Nothing OrElse volatility.Status <> COptionQuote.genericStatus.Success Then
                    rVal = "Volatility unavailable"
                ElseIf strikeStatus <> COptionQuote.genericStatus.Success Then
                    rVal = "Strike unavailable"
                ElseIf ForwardRate = 0 Then
                    rVal = "No forward rate"
                ElseIf IncludeInCalc Then
                    rVal = "Included in calculation"
                Else
                    rVal = ""
                End If
                Return rVal
            End Get
        End Property

        ''' <summary>
        ''' Reads the default indexer at PremiumInput; the export compares this with value.Raw to
        ''' decide whether an original value must be recorded.
        ''' </summary>
        Friend ReadOnly Property original_raw As Double
            Get
                Return Me(PremiumInput)
            End Get
        End Property

        ''' <summary>
        ''' Returns the earliest EntryDate across all contexts, e.g. contexts entered on two days
        ''' give the earlier day. With no settings, no contexts or an empty list the result is
        ''' MinValue; if contexts exist but none carries settings it stays MaxValue.
        ''' </summary>
        Public ReadOnly Property settingsDate As Date
            Get
                Dim rVal As Date = Date.MaxValue
                If Not settings Is Nothing AndAlso Not settings.Contexts Is Nothing AndAlso settings.Contexts.Count > 0 Then
                    For Each priceData As COptionQuote.ExpiryContext In settings.Contexts
                        If Not priceData Is Nothing AndAlso Not priceData.Settings Is Nothing Then
                            If priceData.Settings.EntryDate < rVal Then
                                rVal = priceData.Settings.EntryDate
                            End If
                        End If
                    Next
                Else
                    rVal = Date.MinValue
                End If
                Return rVal
            End Get
        End Property

        ''' <summary>
        ''' depthOrder is written as an attribute and lets the caller record this entry's position
        ''' among several exported entries.
        ''' </summary>
        Public Function exportAuditXMLNode(ByVal xmlDoc As XmlDocument, ByVal depthOrder As Integer) As XmlNode
            Dim xNode As Xml.XmlNode
            Dim xLowerNode As XmlNode
            Dim xUpperNode As XmlNode
            Dim lowerPriceData As COptionQuote.ExpiryContext
            Dim upperPriceData As COptionQuote.ExpiryContext

            xNode = CreateXmlElement(xmlDoc, kPriceHistoryNodeName)

            SetXmlAttribute(xNode, kDepthOrderNodeName, depthOrder)
            SetXmlAttribute(xNode, kRawValueNodeName, value.Raw)
            ' The original raw value is written only when it differs, so its presence in the audit
            ' marks a changed value.
            If value.Raw <> Me.original_raw Then
                SetXmlAttribute(xNode, kOriginalRawNodeName, Me.original_raw)
            End If
            SetXmlAttribute(xNode, kTraderNodeName, value.Trader)
            SetXmlAttribute(xNode, kCreationDateNodeName, Me.CacheTime.ToString(customDateTimeFmt))
            SetXmlAttribute(xNode, kFeedInfoBaseID, Me.feedInfoUsed.BaseID)
            SetXmlAttribute(xNode, kFeedInfoShortName, Me.feedInfoUsed.ShortName)
            ' Boolean flags are written as 1 or 0 rather than True or False.
            SetXmlAttribute(xNode, kFilteredOutNodeName, IIf(Me.FilteredOut, 1, 0))

            '----------------------------
            'add underlying information
            '----------------------------
            SetXmlAttribute(xNode, kRFRNodeName, Me.underlyingRate)
            SetXmlAttribute(xNode, kForwardRateNodeName, ForwardRate.ToString(standardRateDecPlaces))

            '-------------------------
            'add volatility related data
            '-------------------------
            If Not volatility Is Nothing Then
                WriteOptionData(xNode, volatility.Current)
            Else
                ' The writer is still called when volatility is absent, so the absent case is
                ' handled in one place.
                WriteOptionData(xNode, Nothing)
            End If

            '-------------------------
            'add the item's settings date
            '-------------------------
            SetXmlAttribute(xNode, kSettingDateNodeName, settingsDate.ToString(standardDateTimeFmt))
            ' The settings date above can be MinValue or MaxValue, as set out in settingsDate,
            ' when no usable contexts exist.
            SetXmlAttribute(xNode, kSettingsDateIsStaleNodeName, IIf(Me.settingsDateStale, 1, 0))
            SetXmlAttribute(xNode, kBidNodeName, Me.underlying(PriceValueTypes.Bid))
            SetXmlAttribute(xNode, kAskNodeName, Me.underlying(PriceValueTypes.Ask))

            '-------------------------
            'add underlying interestRateData
            '-------------------------
            If Not interestRates Is Nothing Then
                WriteRateValues(xNode, interestRates.PrimaryValues)
            Else
                WriteRateValues(xNode, Nothing)
            End If

            WriteDayCacheValues(xNode, daysToExpire, TimeToExpiry)

            ' The days-to-expiry status is written only on failure, whereas the delta and price
            ' statuses below are always written.
            If dteStatus <> COptionQuote.genericStatus.Success Then
                SetXmlAttribute(xNode, kDaysToExpiryStatusNodeName, dteStatus.ToString)
            End If
            SetXmlAttribute(xNode, kSortPriorityNodeName, Me.sortPriority)
            SetXmlAttribute(xNode, kDeltaTraderNodeName, Delta.Trader)
            ' The raw delta is added only when it differs from the trader delta.
            If Delta.Trader <> Delta.Raw Then
                SetXmlAttribute(xNode, kDeltaValueNodeName, Delta.Raw)
            End If
            SetXmlAttribute(xNode, kDeltaStatusNodeName, deltaStatus.ToString)
            SetXmlAttribute(xNode, kPriceStatusNodeName, status.ToString)
            ' The status note is omitted when blank, which includes entries that are neither
            ' flagged nor included in the calculation.
            If StatusText.Trim.Length > 0 Then
                SetXmlAttribute(xNode, kDateNoteNodeName, StatusText.Trim)
            End If
            SetXmlAttribute(xNode, kStrikePriceNodeName, Strike)
            SetXmlAttribute(xNode, kStrikePriceStatusNodeName, strikeStatus.ToString)
            If Not settings Is Nothing Then
                SetXmlAttribute(xNode, kStrikeCustomRoundingNodeNAme, settings.Maturity.ToString(standardRateDecPlaces))
            End If
            If PremiumInput <> 0 Then
                SetXmlAttribute(xNode, kPremiumInputNodeName, PremiumInput)
            End If

            '-------------------------
            'add price depth data
            '-------------------------
            If (Not volatility Is Nothing AndAlso Not volatility.Lower Is Nothing AndAlso Not volatility.Upper Is Nothing) Or (Not settings Is Nothing AndAlso Not settings.Contexts Is Nothing AndAlso settings.Contexts.Count = 2) Or (Not interestRates Is Nothing AndAlso Not interestRates.SecondaryValues Is Nothing AndAlso Not interestRates.TertiaryValues Is Nothing) Then
                xLowerNode = CreateXmlElement(xmlDoc, kLowerBoundNodeName)
                xUpperNode = CreateXmlElement(xmlDoc, kUpperBoundNodeName)
                If Not volatility Is Nothing Then
                    If Not volatility.Lower Is Nothing Then
                        WriteOptionData(xLowerNode, volatility.Lower)
                    End If
                    If Not volatility.Upper Is Nothing Then
                        WriteOptionData(xUpperNode, volatility.Upper)
                    End If
                End If
                If Not settings Is Nothing Then
                    If Not settings.Contexts Is Nothing Then
                        If settings.Contexts.Count = 2 Then
                            ' The first context is treated as the lower bound and the second as
                            ' the upper.
                            lowerPriceData = settings.Contexts(0)
                            WriteDayCacheValues(xLowerNode, lowerPriceData.DayCache, lowerPriceData.TimeToExpiry)
                            upperPriceData = settings.Contexts(1)
                            WriteDayCacheValues(xUpperNode, upperPriceData.DayCache, upperPriceData.TimeToExpiry)
                        End If
                    End If
                End If
                If Not interestRates Is Nothing Then
                    If Not interestRates.SecondaryValues Is Nothing AndAlso Not interestRates.TertiaryValues Is Nothing Then
                        WriteRateValues(xLowerNode, interestRates.SecondaryValues)
                        WriteRateValues(xUpperNode, interestRates.TertiaryValues)
                    End If
                End If
                ' The lower element is appended before the upper one, after all attributes have
                ' been set.
                xNode.AppendChild(xLowerNode)
                xNode.AppendChild(xUpperNode)
            End If

            Return xNode
        End Function

        ''' <summary>
        ''' Starts as True and becomes False only when the timeout is non-zero, the entry is younger
        ''' than the timeout, it falls on the same calendar day and the stored entry still matches.
        ''' With a 5000 ms timeout and an option date of 10:00:00, a check at 10:00:03 goes on to
        ''' the deeper tests, while one at 10:00:06 returns True.
        ''' </summary>
        Public Function NeedsRecalculation(cacheTimeout_ms As Integer, ByRef coq As COptionQuote) As Boolean

            Dim rVal As Boolean

            rVal = True
            ' Paired with the empty TraceScope call before the return, which closes this scope.
            coq.TraceScope("NeedsRecalculation")
            Dim currTime As Date = coq.GetDateOfOption(False)
            If cacheTimeout_ms <> 0 Then
                Dim tmp0Date As Date = Me.DateOfOption
                If tmp0Date.AddMilliseconds(cacheTimeout_ms) > currTime Then
                    Dim cPrices As IxroLor.ICompanyPrices = coq._companyPrices
                    ' Both dates are mapped to calendar days for the symbol's currency pair, so
                    ' crossing a day boundary forces a recalculation even within the timeout.
                    Dim thisCalendarDay As Date = cPrices.Calendar.CurrentCalendarDay(currTime, cPrices.Symbol.CCY1, cPrices.Symbol.CCY2, True)
                    Dim tmp0CalendarDay As Date = cPrices.Calendar.CurrentCalendarDay(tmp0Date, cPrices.Symbol.CCY1, cPrices.Symbol.CCY2, True)
                    If thisCalendarDay = tmp0CalendarDay Then
                        Dim cExtndPrices As CCompanyPrices = coq.CompanyPrices
                        ' The stored entry is looked up by this entry's expiration date at the
                        ' current time.
                        Dim cPrice As CCompanyPrices.AccountCacheEntry = cExtndPrices(New DateOrTextValue(Me.daysToExpire.ExpirationDate), currTime)
                        ' OrElse stops at the first mismatch: a missing entry, a changed model
                        ' date, any override or a changed setting time each force recalculation.
                        ' settings is read only when all earlier tests have passed.
                        rVal = cPrice Is Nothing OrElse cPrice.Model0Date <> Me.model0Date OrElse coq.HasAnyOverride() OrElse cExtndPrices.GetSettingTime(Me.feedInfoUsed(Me.priceTypeForSort)) <> Me.settings.ValueDate
                    End If
                End If
            End If
            coq.TraceScope("")
            Return rVal

        End Function

    End Class

End Class
