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
    Friend Const LXpNhIqnTANEbWLbGkMdlwBIRqov As String = mConstPriceData
    Friend Const YVsIRHASlvecFEsAVWoFxkmXcrHD As String = mConstPrices
    Public Const cjMWdyGndnynTMiJdEPEPrIuKLYM As String = "Identifier"
    Friend Const GshfxniogboWWsaYhruFkFMpgeodb As String = "Tag"
    Friend Const TrMOUJtdDHWFjjkEwHjJHrOWxmQj As String = "Source"
    Friend Const lsGYQFCGuwMCZOnXTPPpOCHcWzZA As String = "Timestamp"
    Friend Const yAOHBumtvLkUXuCFcHOEGQjyucdD As String = "ValueDate"
    Friend Const DNpcbIOqNeErMXgAfgrHTtIRMHWs As String = "Currency"
    Friend Const sslbwygeVdKChwMyiEbHEnbcRJAUb As String = "Note"
    Public Const yvkIixWoenHaOEKADLtZtYRNPnUEA As String = "Precision"
    Public Const vODnxNIVkixUUBLFpNnfPzVuMTgS As String = "Bid"
    Friend Const fDEiMOJJmjIezmvrenSsHPilDWPG As String = "Mid"
    Public Const NlEqbVWdPmyEBZCOppQkODGPpOHO As String = "Ask"
    Friend Const JFRMatFPKOdOSKRwtdYgUlkBcHYS As String = "HiBid"
    Friend Const rPacxjgPwwowsKyaUdtedUPNWtzUA As String = "LoAsk"
    Friend Const fUCAFYALNFGztStMGrFiLjtKGhKlA As String = "Last"
    Friend Const qIlSdxWoHcwBklYAKypeBYluCIHC As String = "Settlement"
    Friend Const taUpPKcQvqgSrzuohapjNUmrDVcx As String = "Spread"
    Friend Const puWGJwbwhVKBNsJkvkjvCCouKomD As String = "RefBid"
    Friend Const TWMGrRqxVfRcjdnZVfXbCebyuJxC As String = "DeviationPerc"
    Friend Const MNMFYDEMwjPSJaCajnNiLWUAAMELb As String = cjMWdyGndnynTMiJdEPEPrIuKLYM
    Friend Const pJfFlEogrndCTDcWwFXjkmsCkGTj As String = GshfxniogboWWsaYhruFkFMpgeodb
    Friend Const RvWaVjDmsHRKZqyyicvRtmaMSYANA As String = TrMOUJtdDHWFjjkEwHjJHrOWxmQj
    Friend Const ZCNSHHzwdchyPdwCLEMUAtjUIDho As String = lsGYQFCGuwMCZOnXTPPpOCHcWzZA
    Friend Const cJADJeIqJlhYboMAaspprFzjRmSF As String = yAOHBumtvLkUXuCFcHOEGQjyucdD
    Friend Const rNACmoPzSikaIEyiBYvHIeoEBDMb As String = DNpcbIOqNeErMXgAfgrHTtIRMHWs
    Friend Const tOaABFqtpFbELtdPNzlVzhPmeJgO As String = sslbwygeVdKChwMyiEbHEnbcRJAUb
    Friend Const QqNhGwTRueESBmuiNLsXBJdwJRIj As String = yvkIixWoenHaOEKADLtZtYRNPnUEA
    Friend Const lSjMfuIduWFlqctmTxsryPmSgMZN As String = vODnxNIVkixUUBLFpNnfPzVuMTgS
    Friend Const IETyOfIZvIGgZZJautHwFakNBgpgA As String = fDEiMOJJmjIezmvrenSsHPilDWPG
    Friend Const GxyGEqRJAeeeZyMFpsUfZFxVwkUu As String = NlEqbVWdPmyEBZCOppQkODGPpOHO
    Friend Const WpegUKBLzcsubbjncXjbQkofWONE As String = JFRMatFPKOdOSKRwtdYgUlkBcHYS
    Friend Const HPFIPMoXvhCkpbmRLuPjuFfVxpHG As String = rPacxjgPwwowsKyaUdtedUPNWtzUA
    Friend Const mjUMFcWVBPfVuUsrCCyWijJPNhjP As String = fUCAFYALNFGztStMGrFiLjtKGhKlA
    Friend Const lovMUmQsotnSnezoYwYTvYgZbyQV As String = qIlSdxWoHcwBklYAKypeBYluCIHC
    Friend Const DmcEIGFRBhXLjKESMvYPNnQiZOhlA As String = taUpPKcQvqgSrzuohapjNUmrDVcx
    Friend Const CxhWFkWBxaSabmKIeFORwwtseIcO As String = puWGJwbwhVKBNsJkvkjvCCouKomD
    Friend Const JLPngETlCuhqXDVGLidjkuDAsRvt As String = TWMGrRqxVfRcjdnZVfXbCebyuJxC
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
