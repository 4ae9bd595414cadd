using System;
using System.Collections;
using System.Runtime.CompilerServices;

namespace IxroLor
{
    /// <summary>A tradeable symbol and its definition.</summary>
    public interface ISymbol
    {
        string ArielSymbol { get; set; }
        AssetTypes AssetType { get; set; }
        string SymbolDescription { get; set; }
        string BaseCurrency { get; set; }
        int DecimalPlaces { get; set; }
        string DRateFlag { get; set; }
        short DXWeight { get; set; }
        string FRateFlag { get; set; }
        double FSMultiplier { get; set; }
        string FSSymbol { get; set; }
        bool FSUseReciprocal { get; set; }
        int ID { get; set; }
        string ProcessClass { get; set; }
        short SortKey { get; set; }
        string Symbol { get; set; }
        string SymbolLongName { get; set; }
        string CCY1 { get; }
        string CCY2 { get; }
        bool IsG10 { get; }
        double PipSize { get; }
        string TFSymbol { get; set; }
        FxBXMLFormat XMLFormat { get; set; }
        ArrayList ProcessSourceIDs { get; set; }
        string ExportXML();
        void ImportXML(string Xml);
    }

    /// <summary>The symbols of the company; Item looks a symbol up by code, long name or index.</summary>
    public interface ISymbolCollection
    {
        void Add(ISymbol Symbol);
        bool Contains(object Index);
        int Count();
        string ExportXML();
        void ImportXML(string Xml);
        ISymbol this[object Index] { get; }
        FxBXMLFormat XMLFormat { get; set; }
    }

    /// <summary>FX value dates, expiries and day counts for a currency pair.</summary>
    public interface IFXCalendar
    {
        bool IsValidExpiryDay(DateTime expiryUTC, string ccy1, string ccy2);
        DateTime ExpiryDate(DateTime todayUTC, string tenor, string ccy1, string ccy2);
        DateTime DeliveryDate(string ccy1, string ccy2, DateTime expiryDate);
        DateTime SpotDate(string ccy1, string ccy2, DateTime horizonDate);
        int BusinessDaysCount(DateTime todayUTC, string tenor, string ccy1, string ccy2);
        int BusinessDaysCount(DateTime todayUTC, DateTime expiryUTC, string ccy1, string ccy2);
        double VolatilityWeight(DateTime todayUTC, string tenor, string ccy1, string ccy2);
        double VolatilityWeight(DateTime todayUTC, DateTime expiryUTC, string ccy1, string ccy2);
        int CalendarDaysCount(DateTime todayUTC, string tenor, string ccy1, string ccy2);
        int CalendarDaysCount(DateTime todayUTC, DateTime expiryUTC, string ccy1, string ccy2);
        double CalendarDaysFractional(DateTime todayUTC, DateTime expiryUTC, string ccy1, string ccy2);
        DateTime CurrentCalendarDay(DateTime todayUTC, string ccy1, string ccy2, bool forceUSDRolltime);
        DateTime CurrentBusinessDay(DateTime todayUTC, string ccy1, string ccy2, bool forceUSDRolltime);
        DateTime RollTimeUTC(DateTime inputDateUTC, string ccy1, string ccy2, bool forceUSDRolltime);
    }

    /// <summary>The spot prices of one symbol.</summary>
    public interface IPrices
    {
        string Symbol { get; set; }
        string SymbolLongName { get; }
        FxBXMLFormat XMLFormat { get; set; }
        double PriceData(PriceValueTypes priceType);
        void ImportXmlMerge(string Xml);
    }

    /// <summary>The settings of one tenor; SettingsData reads one value.</summary>
    public interface IPricesSettings
    {
        DateTime EntryDate { get; set; }
        DateTime ExpirationDate { get; set; }
        bool OnlyExportGIDs { get; set; }
        [IndexerName("SettingsData")]
        double this[SettingValueTypes settingType] { get; }
        string SettingsGID { get; set; }
        string Tenor { get; set; }
        FxBXMLFormat XMLFormat { get; set; }
        string ExportXml();
        string ExportXmlDiff(IPricesSettings PricesSettings);
        void ImportXml(string Xml);
        void ImportXmlMerge(string Xml);
        double MinimumStrike(FeedTypes feedType);
        double MaximumStrike(FeedTypes feedType);
    }

    /// <summary>
    /// One settings model of a symbol: the settings of each tenor. PricesSettings finds the
    /// settings for an expiry date, or for a tenor at a date.
    /// </summary>
    public interface ICompanySettings : IEnumerable
    {
        string Symbol { get; set; }
        [IndexerName("PricesSettings")]
        IPricesSettings this[DateTime expiryDate] { get; }
        [IndexerName("PricesSettings")]
        IPricesSettings this[string tenor, DateTime asOf] { get; }
        void Add(IPricesSettings PricesSettings);
        void ClearSettings();
        string ExportXml();
        void ImportXml(string Xml);
        double GetSAMData(SAMDataValues valueType);
    }

    /// <summary>The settings models of a symbol, by model number.</summary>
    public interface ICompanySettingsCollection : IEnumerable
    {
        ICompanySettings this[int Index] { get; }
        int Count { get; }
        int[] ModelNumbers { get; }
        FxBXMLFormat XMLFormat { get; set; }
        void Add(ICompanySettings Settings);
        void Remove(int Index);
    }

    /// <summary>The prices and settings models of a symbol for one account.</summary>
    public interface ICompanyPrices
    {
        string AccountNumber { get; }
        IFXCalendar Calendar { get; }
        ISymbol Symbol { get; }
        IPrices Prices { get; set; }
        ICompanySettings Settings { get; set; }
        ICompanySettingsCollection SettingsModels { get; set; }
        ExportOptionValues ExportOptions { get; set; }
        int UseSettingsModel { get; set; }
        FxBXMLFormat XMLFormat { get; set; }
        ICompanyPrices CloneForAccount(string AccountNumber);
        string ExportXml();
        string ExportXmlDiff(ICompanyPrices CompanyPrices);
        void ImportXml(string Xml);
        void ImportXmlMerge(string Xml);
    }

    /// <summary>Price, greeks and dates of one option.</summary>
    public interface IOptionQuote
    {
        int AllowOneOfOutRangeMaxDTE { get; }
        int CacheTimeout_ms { get; set; }
        bool CalculateAllPriceTypes { get; set; }
        TimeSpan CutTime { get; set; }
        DateTime DateOfOption { get; }
        double DaysToExpire { get; }
        long DaysToExpireWhole { get; }
        DateTime DeliveryDate { get; }
        double Delta { get; set; }
        DateTime ExpirationDate { get; set; }
        string ExpirationTenor { get; set; }
        fxbOptionType OptionType { get; set; }
        DateTime SettlementDate { get; }
        double StrikePrice { get; set; }
        string Symbol { get; }
        string SymbolLongName { get; }
        ISymbol SymbolObject { get; }
        IDictionary UserData { get; }
        double CalcData(CalcValueTypes calcType);
        double ForwardRate(PriceValueTypes priceType);
        double GreekData(GreekValueTypes greekType);
        double GreekData(GreekValueTypes greekType, PriceValueTypes priceType);
        double GreekDataRaw(GreekValueTypes greekType);
        double GreekDataRaw(GreekValueTypes greekType, PriceValueTypes priceType);
        bool InTheMoney(PriceValueTypes priceType);
        double OptionCalcData(OptionCalcValueTypes optCalcType);
        double OptionCalcData(OptionCalcValueTypes optCalcType, PriceValueTypes priceType);
        double PriceData(PriceValueTypes priceType);
        double PriceDataUnrounded(PriceValueTypes priceType);
        void SetStrikeFromDelta(double deltaValue);
        double SpotIntrinsicValue(PriceValueTypes priceType);
        double UnderlyingValue(PriceValueTypes priceType);
        PriceDataStatus Status();
        PriceDataStatus Status(PriceValueTypes priceType);
    }

    /// <summary>A ladder of option quotes of one expiry around the money.</summary>
    public interface IOptionQuoteRange
    {
        int AtTheMoneyIndex { get; }
        int CacheTimeout_ms { get; set; }
        bool CalculateAllPriceTypes { get; set; }
        int Count { get; }
        DateTime DateOfOption { get; }
        double[] Deltas { get; set; }
        DateTime ExpirationDate { get; set; }
        string ExpirationTenor { get; set; }
        IOptionQuote this[int Index] { get; }
        NoDataHandlingMode NoDataBehavior { get; set; }
        fxbOptionType OptionType { get; set; }
        double PercentageOutOfMoney { get; set; }
        bool SetStrikeFromDelta { get; set; }
        int Size { get; set; }
        double StrikeIncrement { get; set; }
        double StrikeIncrementPips { get; set; }
        double[] Strikes { get; set; }
        bool UseSharedPriceDepthCache { get; set; }
        double Delta(int Index);
        double StrikePrice(int Index);
    }

    /// <summary>
    /// The accessor name C# callers use for the indexed PricesSettings property.
    /// </summary>
    public static class CompanySettingsExtensions
    {
        public static IPricesSettings get_PricesSettings(this ICompanySettings settings, DateTime expiryDate)
        {
            return settings[expiryDate];
        }
    }
}
