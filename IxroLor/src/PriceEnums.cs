namespace IxroLor
{
    /// <summary>
    /// Which price of a quote is asked for. The pv*, p* and _bid/_ask names are the same values
    /// under the names the order screens, the position code and the option's underlying use.
    /// </summary>
    public enum PriceValueTypes
    {
        Bid = 0, pvBid = 0, pBid = 0,
        Ask = 1, pvAsk = 1, pAsk = 1,
        Mid = 2, pvMid = 2, pMid = 2,
        HiBid = 3,
        LoAsk = 4,
        Last = 5,
        Settlement = 6,
        Spread = 7,
        Live = 8,
        Rate = 9,
        SpotPrice = 10,
        StrikePrice = 11,
        Strike = 12,
        TraderBid = 13,
        TraderAsk = 14,
        BidSecondary = 15,
        AskSecondary = 16,
        bid_fallthru = 17,
        ask_fallthru = 18,
        _bid = 0,
        _ask = 1,
        Volatility = 21,
        delta = 22,
        Gamma = 23,
        Rho = 24,
        dte = 25,
        foBidIR = 26,
        foOffrIR = 27
    }

    /// <summary>
    /// Option sensitivities. The gk* names are the same values under the names the position code
    /// uses; DeltaPercentage is the delta as a fraction and StrikeFromDelta the strike solved from
    /// a delta.
    /// </summary>
    public enum GreekValueTypes
    {
        Delta = 0, gkDeltaCash = 0, DeltaPercentage = 0,
        Gamma = 1, gkGamma = 1,
        Theta = 2, gkTheta = 2,
        Vega = 3, gkVega = 3,
        Rho = 4, gkRho = 4,
        Strike = 6, StrikeFromDelta = 6,
        psi = 7, gkCarry = 7
    }

    /// <summary>Option type. Call_ and the *_Vanilla and FXB_OPTION_* names share the values.</summary>
    public enum fxbOptionType
    {
        Put = 1, Put_Vanilla = 1, FXB_OPTION_PUT = 1,
        Call = 2, Call_ = 2, Call_Vanilla = 2, FXB_OPTION_CALL = 2
    }

    /// <summary>Status of a price. Valid, OK and Success are one value.</summary>
    public enum PriceDataStatus
    {
        Valid = 0, OK = 0, Success = 0,
        Warn = 1,
        Invalid = 2,
        ValueInvalid = 3,
        OutOfRange = 4,
        Disabled = 5,
        Excluded = 6,
        NoData = 7
    }

    /// <summary>
    /// Settings of one tenor. Every value fits a Byte and no two names share one, because the
    /// settings store keys its values by this number.
    /// </summary>
    public enum SettingValueTypes
    {
        ExpirationDate = 1,
        SpreadPerc = 2,
        MinimumDistance = 3,
        MinSpreadPerc = 4,
        PriorityRatio = 5,
        MinimumStrike = 6,
        MaximumStrike = 7,
        MaxSpreadValue = 8,
        MaxBidMargin = 9,
        MinimumRate = 10,
        MinimumSpadaValue = 11,
        Leverage = 12,
        ForceHedgingFullRange = 13,
        MinTradeableFXQty = 14,
        MinSpreadValue = 15,
        Maturity = 16,
        Settings_VolatilitySetting = 17,
        VolOriginAtm = 18,
        VolOriginRr = 19,
        VolOriginBf = 20,
        VolOriginBf2 = 21,
        VolOriginAlpha = 22,
        VolOriginBeta = 23,
        VolOriginRrParameter = 24,
        DomesticInterest = 25,
        ForeignInterest = 26,
        Crux = 27,
        StrikeIncrement = 28,
        Spread = 29,
        SlopeLower = 30,
        SlopeUpper = 31,
        CurveLower = 32,
        CurveUpper = 33,
        SpreadMin = 34,
        AtTheMoney = 35,
        Slope = 36,
        EqualDelta = 37,
        OptionATM = 38,
        OptionRR = 39,
        OptionBF = 40,
        OptionStrikeIncrement = 41
    }

    /// <summary>
    /// Kind of a price feed. The strike limits of a tenor apply to the feeds from NewBar to
    /// NewImpliedVol.
    /// </summary>
    public enum FeedTypes
    {
        UNCONFIGURED = 0,
        LV1 = 1,
        LV2 = 2,
        LVC = 3,
        LVC_WHOLE = 4,
        LV1_WHOLE = 5,
        maverage = 6,
        BID_OFFER_AGGREGATE = 7,
        Raw = 8,
        Direct = 9,
        Mids = 10,
        company_EOD = 11,
        company_ticket_vol = 12,
        conversionRateSettlement = 13,
        conversionRateTrader = 14,
        fxcmMaster = 15,
        fxcmSlave = 16,
        bestMaster = 17,
        bestSlave = 18,
        baxterMaster = 19,
        baxterSlave = 20,
        NewBar = 21,
        NewImpliedVol = 22
    }

    /// <summary>Values of an option quote that are neither prices nor greeks.</summary>
    public enum OptionCalcValueTypes
    {
        OptionPrice = 0,
        DeltaDeviationBid = 1,
        DeltaDeviationAsk = 2,
        VolatilityNet = 3,
        calcVolatility = 4, ovcVola = 4
    }

    /// <summary>Values worked out from two prices of an option quote.</summary>
    public enum CalcValueTypes
    {
        StrikeDistance = 0,
        StrikeDistancePercent = 1,
        Spread = 2,
        SecondarySpread = 3,
        SecondaryMidPrice = 4
    }

    /// <summary>What an option quote does when it has no price data.</summary>
    public enum NoDataHandlingMode
    {
        clone = 0,
        GetNoDataPriceFromCacheOrReturnNoData = 1,
        Exception = 2
    }

    /// <summary>Adjustments a price snapshot carries beside its prices.</summary>
    public enum PriceModifierTypes
    {
        RefBid = 0,
        DeviationPerc = 1
    }

    /// <summary>How the prices of several feeds are combined into one.</summary>
    public enum AggregateFeedType
    {
        MidMultiOffice = 1
    }

    /// <summary>Kind of a symbol; stored as its number.</summary>
    public enum AssetTypes
    {
    }

    /// <summary>Hedge of an option order.</summary>
    public enum HedgeType
    {
        NONE = 0
    }

    /// <summary>Per-symbol values of the company settings used for margin.</summary>
    public enum SAMDataValues
    {
        ContractSize = 0,
        LongTradingSAM = 1,
        PreviousClosePrice = 2
    }

    /// <summary>Which parts of the company prices an export writes.</summary>
    public enum ExportOptionValues
    {
        All = 0,
        PricesOnly = 1,
        SettingsOnly = 2
    }

    /// <summary>XML form of an export.</summary>
    public enum FxBXMLFormat
    {
        Version_1 = 0,
        FullSettings = 1,
        FXBFORMAT = 2
    }

    /// <summary>How the call and put legs of an option contract are named.</summary>
    public enum OptionContractStyle
    {
        Common = 0,
        Currencies = 1,
        European = 2,
        Vanilla = 3
    }

    /// <summary>Raised when the caches of the company prices are reset.</summary>
    public delegate void CachesResetHandler();
}
