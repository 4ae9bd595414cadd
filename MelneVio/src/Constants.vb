''' <summary>
''' Names the library writes and reads: XML tags, configuration groups and keys, formats. The
''' price service reads and writes the same names. t() is the lookup of hidden strings: it returns
''' the key it is given, as text, undecoded (see [Module]).
''' </summary>
Public Module Constants

    Friend Function t(ByVal key As Integer) As String
        Return key.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

#Region "Formats"
    Friend Const customDateTimeFmt As String = "yyyy-MM-dd HH:mm:ss.fff"
    Friend Const standardDateTimeFmt As String = "yyyy-MM-dd HH:mm:ss"
    Friend Const standardRateDecPlaces As String = "0.000000"
    Friend Const mConstObsolete As String = "UseSettingsModel is obsolete; use SettingsModels."
#End Region

#Region "Configuration groups and keys"
    Friend Const SymbolSection As String = "Symbol"
    Friend Const OptionSection As String = "Option"
    Friend Const DaysSection As String = "Days"
    Friend Const LimitSection As String = "Limit"
    Friend Const CacheDaysKey As String = "CacheDays"
    Friend Const ContractStyleKey As String = "ContractStyle"
    Friend Const OptionOffsetKey As String = "OptionOffset"
    Friend Const FeedTypeKey As String = "FeedType"
    Friend Const DayPercentKey As String = "DayPercent"
    Friend Const LimitEnabledKey As String = "LimitEnabled"
    Friend Const FeedIdsKey As String = "FeedIds"
    Friend Const OptionFeedIdsKey As String = "OptionFeedIds"
    Friend Const SizesKey As String = "Sizes"
    Friend Const MaxLimitKey As String = "MaxLimit"
    Friend Const MaxOptionLimitKey As String = "MaxOptionLimit"
    Friend Const ValidateWeekdayKey As String = "ValidateExpirationWeekday"
    Friend Const OutOfRangeMaxDteKey As String = "AllowOneOutOfRangeMaxDTE"
    Friend Const AggregateShowDepthKey As String = "AggregateShowDepth"
    Friend Const AggregateWeightsKey As String = "AggregateFeedsWeights"
    Friend Const MaxVolatilityKey As String = "MaxVolatility"
    Friend Const MaxVolatilityAtmKey As String = "MaxVolatilityMultipleOfAtm"
    Friend Const InterpolationFeedsKey As String = "AllowFixedInterpolationFeeds"
    Friend Const NoInterpolationFeedsKey As String = "DenyAnyInterpolationFeeds"
#End Region

#Region "Company prices and settings models"
    Friend Const mConstMelneVio As String = "MelneVio"
    Public Const mConstCompanyPrices As String = "CompanyPrices"
    Friend Const mConstPrices As String = "Prices"
    Public Const mConstPriceData As String = "PriceData"
    Public Const mConstSettingsModels As String = "SettingsModels"
    Friend Const mConstSettings As String = "Settings"
    Friend Const mConstCompanySettings As String = "CompanySettings"
    Friend Const mConstSettingsCollection As String = "SettingsCollection"
    Friend Const XmlAttrSymbol As String = "Symbol"
    Friend Const XmlAttrModel As String = "Model"
#End Region

#Region "Prices settings of a tenor (attribute form and element form)"
    Friend Const XmlPricesSettingsNode As String = "PricesSettings"
    Friend Const XmlFullPricesSettingsNode As String = "FullPricesSettings"
    Friend Const XmlAttrSettingsGID As String = "GID"
    Friend Const XmlAttrSpreadPerc As String = "SpreadPerc"
    Friend Const XmlAttrTenor As String = "Tenor"
    Friend Const XmlAttrMinimumDistance As String = "MinimumDistance"
    Friend Const XmlAttrExpirationSetting As String = "ExpirationSetting"
    Friend Const XmlAttrMinSpreadPerc As String = "MinSpreadPerc"
    Friend Const XmlAttrPriorityRatio As String = "PriorityRatio"
    Friend Const XmlAttrMinimumStrike As String = "MinStrike"
    Friend Const XmlAttrMaximumStrike As String = "MaxStrike"
    Friend Const XmlAttrMaxSpreadValue As String = "MaxSpreadValue"
    Friend Const XmlAttrEntryDate As String = "EntryDate"
    Friend Const XmlAttrMaxBidMargin As String = "MaxBidMargin"
    Friend Const XmlAttrMinimumRate As String = "MinimumRate"
    Friend Const XmlAttrMinimumSpadaValue As String = "MinimumSpadaValue"
    Friend Const XmlAttrLeverage As String = "Leverage"
    Friend Const XmlAttrExpiryDate As String = "ExpiryDate"
    Friend Const XmlAttrForceHedgingFullRange As String = "ForceHedgingFullRange"
    Friend Const XmlAttrMinTradeableFXQty As String = "MinTradeableFXQty"
    Friend Const XmlAttrMinSpreadValue As String = "MinSpreadValue"
    Friend Const XmlNodeSettingsGID As String = XmlAttrSettingsGID
    Friend Const XmlNodeSpreadPerc As String = XmlAttrSpreadPerc
    Friend Const XmlNodeTenor As String = XmlAttrTenor
    Friend Const XmlNodeMinimumDistance As String = XmlAttrMinimumDistance
    Friend Const XmlNodeExpirationSetting As String = XmlAttrExpirationSetting
    Friend Const XmlNodeMinSpreadPerc As String = XmlAttrMinSpreadPerc
    Friend Const XmlNodePriorityRatio As String = XmlAttrPriorityRatio
    Friend Const XmlNodeMinimumStrike As String = XmlAttrMinimumStrike
    Friend Const XmlNodeMaximumStrike As String = XmlAttrMaximumStrike
    Friend Const XmlNodeMaxSpreadValue As String = XmlAttrMaxSpreadValue
    Friend Const XmlNodeEntryDate As String = XmlAttrEntryDate
    Friend Const XmlNodeMaxBidMargin As String = XmlAttrMaxBidMargin
    Friend Const XmlNodeMinimumRate As String = XmlAttrMinimumRate
    Friend Const XmlNodeMinimumSpadaValue As String = XmlAttrMinimumSpadaValue
    Friend Const XmlNodeLeverage As String = XmlAttrLeverage
    Friend Const XmlNodeExpiryDate As String = XmlAttrExpiryDate
    Friend Const XmlNodeForceHedgingFullRange As String = XmlAttrForceHedgingFullRange
    Friend Const XmlNodeMinTradeableFXQty As String = XmlAttrMinTradeableFXQty
    Friend Const XmlNodeMinSpreadValue As String = XmlAttrMinSpreadValue
#End Region

#Region "Price snapshot (attribute form and element form)"
    Friend Const XmlPriceDataNode As String = mConstPriceData
    Friend Const XmlPricesNode As String = mConstPrices
    Public Const XmlAttrPriceIdentifier As String = "Identifier"
    Friend Const XmlAttrPriceTag As String = "Tag"
    Friend Const XmlAttrPriceSource As String = "Source"
    Friend Const XmlAttrPriceTimestamp As String = "Timestamp"
    Friend Const XmlAttrPriceValueDate As String = "ValueDate"
    Friend Const XmlAttrPriceCurrency As String = "Currency"
    Friend Const XmlAttrPriceNote As String = "Note"
    Public Const XmlAttrPricePrecision As String = "Precision"
    Public Const XmlAttrPriceBid As String = "Bid"
    Friend Const XmlAttrPriceMid As String = "Mid"
    Public Const XmlAttrPriceAsk As String = "Ask"
    Friend Const XmlAttrPriceHiBid As String = "HiBid"
    Friend Const XmlAttrPriceLoAsk As String = "LoAsk"
    Friend Const XmlAttrPriceLast As String = "Last"
    Friend Const XmlAttrPriceSettlement As String = "Settlement"
    Friend Const XmlAttrPriceSpread As String = "Spread"
    Friend Const XmlAttrPriceRefBid As String = "RefBid"
    Friend Const XmlAttrPriceDeviationPerc As String = "DeviationPerc"
    Friend Const XmlNodePriceIdentifier As String = XmlAttrPriceIdentifier
    Friend Const XmlNodePriceTag As String = XmlAttrPriceTag
    Friend Const XmlNodePriceSource As String = XmlAttrPriceSource
    Friend Const XmlNodePriceTimestamp As String = XmlAttrPriceTimestamp
    Friend Const XmlNodePriceValueDate As String = XmlAttrPriceValueDate
    Friend Const XmlNodePriceCurrency As String = XmlAttrPriceCurrency
    Friend Const XmlNodePriceNote As String = XmlAttrPriceNote
    Friend Const XmlNodePricePrecision As String = XmlAttrPricePrecision
    Friend Const XmlNodePriceBid As String = XmlAttrPriceBid
    Friend Const XmlNodePriceMid As String = XmlAttrPriceMid
    Friend Const XmlNodePriceAsk As String = XmlAttrPriceAsk
    Friend Const XmlNodePriceHiBid As String = XmlAttrPriceHiBid
    Friend Const XmlNodePriceLoAsk As String = XmlAttrPriceLoAsk
    Friend Const XmlNodePriceLast As String = XmlAttrPriceLast
    Friend Const XmlNodePriceSettlement As String = XmlAttrPriceSettlement
    Friend Const XmlNodePriceSpread As String = XmlAttrPriceSpread
    Friend Const XmlNodePriceRefBid As String = XmlAttrPriceRefBid
    Friend Const XmlNodePriceDeviationPerc As String = XmlAttrPriceDeviationPerc
#End Region

#Region "Symbols (element form and attribute form)"
    Friend Const XML_ROOT As String = "Symbols"
    Friend Const XML_ELEM_SYMBOL_NODE As String = "Symbol"
    Friend Const XML_ATTR_SYMBOL_NODE As String = "SymbolDefinition"
    Friend Const XML_ELEM_ID As String = "ID"
    Friend Const XML_ELEM_SYMBOL As String = "Code"
    Friend Const XML_ELEM_SYMBOL_LONG_NAME As String = "LongName"
    Friend Const XML_ELEM_DRATE_FLAG As String = "DRateFlag"
    Friend Const XML_ELEM_FRATE_FLAG As String = "FRateFlag"
    Friend Const XML_ELEM_DX_WEIGHT As String = "DXWeight"
    Friend Const XML_ELEM_FS_MULTIPLIER As String = "FSMultiplier"
    Friend Const XML_ELEM_FS_SYMBOL As String = "FSSymbol"
    Friend Const XML_ELEM_FS_USE_RECIPROCAL As String = "FSUseReciprocal"
    Friend Const XML_ELEM_PROCESS_CLASS As String = "ProcessClass"
    Friend Const XML_ELEM_SORT_KEY As String = "SortKey"
    Friend Const XML_ELEM_TF_SYMBOL As String = "TFSymbol"
    Friend Const XML_ELEM_DECIMAL_PLACES As String = "DecimalPlaces"
    Friend Const XML_ELEM_ARIEL_SYMBOL As String = "ArielSymbol"
    Friend Const XML_ELEM_ASSET_TYPE As String = "AssetType"
    Friend Const XML_ELEM_SYMBOL_DESCRIPTION As String = "Description"
    Friend Const XML_ELEM_BASE_CURRENCY As String = "BaseCurrency"
    Friend Const XML_ELEM_PROCESS_SOURCE_IDS As String = "ProcessSourceIDs"
    Friend Const XML_ATTR_ID As String = XML_ELEM_ID
    Friend Const XML_ATTR_SYMBOL As String = XML_ELEM_SYMBOL
    Friend Const XML_ATTR_SYMBOL_LONG_NAME As String = XML_ELEM_SYMBOL_LONG_NAME
    Friend Const XML_ATTR_DRATE_FLAG As String = XML_ELEM_DRATE_FLAG
    Friend Const XML_ATTR_FRATE_FLAG As String = XML_ELEM_FRATE_FLAG
    Friend Const XML_ATTR_DX_WEIGHT As String = XML_ELEM_DX_WEIGHT
    Friend Const XML_ATTR_FS_MULTIPLIER As String = XML_ELEM_FS_MULTIPLIER
    Friend Const XML_ATTR_FS_SYMBOL As String = XML_ELEM_FS_SYMBOL
    Friend Const XML_ATTR_FS_USE_RECIPROCAL As String = XML_ELEM_FS_USE_RECIPROCAL
    Friend Const XML_ATTR_PROCESS_CLASS As String = XML_ELEM_PROCESS_CLASS
    Friend Const XML_ATTR_SORT_KEY As String = XML_ELEM_SORT_KEY
    Friend Const XML_ATTR_TF_SYMBOL As String = XML_ELEM_TF_SYMBOL
    Friend Const XML_ATTR_DECIMAL_PLACES As String = XML_ELEM_DECIMAL_PLACES
    Friend Const XML_ATTR_ARIEL_SYMBOL As String = XML_ELEM_ARIEL_SYMBOL
    Friend Const XML_ATTR_ASSET_TYPE As String = XML_ELEM_ASSET_TYPE
    Friend Const XML_ATTR_SYMBOL_DESCRIPTION As String = XML_ELEM_SYMBOL_DESCRIPTION
    Friend Const XML_ATTR_BASE_CURRENCY As String = XML_ELEM_BASE_CURRENCY
    Friend Const XML_ATTR_PROCESS_SOURCE_IDS As String = XML_ELEM_PROCESS_SOURCE_IDS
#End Region

#Region "Option depth audit"
    Friend Const kPriceHistoryNodeName As String = "Depth"
    Friend Const kDepthOrderNodeName As String = "Order"
    Friend Const kRawValueNodeName As String = "RawValue"
    Friend Const kOriginalRawNodeName As String = "OriginalRaw"
    Friend Const kTraderNodeName As String = "TraderValue"
    Friend Const kCreationDateNodeName As String = "Created"
    Friend Const kFeedInfoBaseID As String = "FeedBaseID"
    Friend Const kFeedInfoShortName As String = "FeedShortName"
    Friend Const kFilteredOutNodeName As String = "FilteredOut"
    Friend Const kRFRNodeName As String = "UnderlyingRate"
    Friend Const kForwardRateNodeName As String = "ForwardRate"
    Friend Const kSettingDateNodeName As String = "SettingsDate"
    Friend Const kSettingsDateIsStaleNodeName As String = "SettingsDateStale"
    Friend Const kBidNodeName As String = "UnderlyingBid"
    Friend Const kAskNodeName As String = "UnderlyingAsk"
    Friend Const kDaysToExpiryStatusNodeName As String = "DteStatus"
    Friend Const kSortPriorityNodeName As String = "SortPriority"
    Friend Const kDeltaTraderNodeName As String = "DeltaTrader"
    Friend Const kDeltaValueNodeName As String = "DeltaRaw"
    Friend Const kDeltaStatusNodeName As String = "DeltaStatus"
    Friend Const kPriceStatusNodeName As String = "PriceStatus"
    Friend Const kDateNoteNodeName As String = "Note"
    Friend Const kStrikePriceNodeName As String = "StrikePrice"
    Friend Const kStrikePriceStatusNodeName As String = "StrikeStatus"
    Friend Const kStrikeCustomRoundingNodeNAme As String = "Maturity"
    Friend Const kPremiumInputNodeName As String = "PremiumInput"
    Friend Const kLowerBoundNodeName As String = "Lower"
    Friend Const kUpperBoundNodeName As String = "Upper"
    Friend Const XmlAttrTrader As String = "Trader"
    Friend Const XmlAttrRaw As String = "Raw"
    Friend Const XmlAttrStrike As String = "Strike"
    Friend Const XmlAttrUnderlying As String = "Underlying"
    Friend Const XmlAttrStatus As String = "Status"
    Friend Const XmlAttrDomestic As String = "Domestic"
    Friend Const XmlAttrForeign As String = "Foreign"
    Friend Const XmlAttrCalendar As String = "Calendar"
    Friend Const XmlAttrBusiness As String = "Business"
    Friend Const XmlAttrVolWeight As String = "VolWeight"
    Friend Const XmlAttrDayValue As String = "DayValue"
#End Region

End Module
