using System;
using System.Linq;
using System.Runtime.InteropServices;

namespace IxroLor
{
    /// <summary>
    /// Set of possible Price ranges. 
    /// </summary>
    [Guid("A821CC5B-E050-4feb-8ACC-A59450E07907")]
    public enum TimePeriods
    {
        /// <summary>
        /// no aggregation, tick by tick.
        /// </summary>
        Ticks = 0,

        /// <summary>
        /// 2 min. hist.
        /// </summary>
        TwoMinute = 1,

        /// <summary>
        /// 5 min. hist.
        /// </summary>
        FiveMinute = 2,

        /// <summary>
        /// 15 min. hist.
        /// </summary>
        FifteenMinute = 3,

        /// <summary>
        /// 30 min. hist.
        /// </summary>
        ThirtyMinute = 4,

        /// <summary>
        /// 1 h. hist.
        /// </summary>
        Hour = 5,

        /// <summary>
        /// Daily hist.
        /// </summary> 
        Daily = 6,

        /// <summary> 
        /// Weekly hist.
        /// </summary>
        Weekly = 7,

        /// <summary>
        /// Monthly hist.
        /// </summary> 
        Monthly = 8,

        /// <summary>
        ///  Yearly hist.
        /// </summary> 
        Yearly = 9,

        /// <summary>
        /// 1 min. hist.
        /// </summary>
        OneMinute=10


    }
    /// <summary>
    /// Enumeration, defining all event types for MibeVanClientBase
    /// </summary>
    [Guid("4AB93082-F50A-4b3c-AB94-B009C8C4C1C1")]
    public enum mibevanEventType
    {
        /// <summary>
        /// A new price arrived from server
        /// </summary>
        PriceUpdate=0,
        /// <summary>
        /// Some of the Model settings or person settings has been updated
        /// </summary>
        SettingsUpdate=1,
        /// <summary>
        /// Person settings has been updated
        /// </summary>
        SettingsUpdateForSettingsModels=2,
        /// <summary>
        /// Trader deal executed
        /// </summary>
        DealCreated=3,
        /// <summary>
        /// Person product settings
        /// </summary>
        PersonProductSettings=4,
        /// <summary>
        /// User preferences for GUI
        /// </summary>
        Preferences=5,
        /// <summary>
        /// Common configuration settings
        /// </summary>
        Configuration=6,
        /// <summary>
        /// Liquidity providers
        /// </summary>
        LiquidityProviders=7,
        /// <summary>
        /// Person's account info
        /// </summary>
        AccountInfo=8,
        /// <summary>
        /// Spreads array
        /// </summary>
        Spreads=9,
        /// <summary>
        /// Executino status - rejected trade etc.
        /// </summary>
        ExecutionStatus=10,
        /// <summary>
        /// Report result
        /// </summary>
        ReportResult=11,
        /// <summary>
        /// Calendar Data
        /// </summary>
        CalendarDat=12,
        /// <summary>
        /// Quote response
        /// </summary>
        QuoteResponse=13,
        /// <summary>
        /// Quote Request Status update
        /// </summary>
        QuoteRequestStatus=14
    }
    /// <summary>
    /// Options type
    /// </summary>
    [Guid("C937EE8D-FD4E-4a4a-994F-27F966C790A7")]
    public enum mibevanOptionType
    {
        /// <summary>
        /// No type chosen yet.
        /// </summary>
        UNDEFINED=0,
        /// <summary>
        /// Put - Sell just in case option.
        /// </summary>
        Put=1,
        /// <summary>
        /// Put under the name the price form uses.
        /// </summary>
        OptionTypePut=1,
        /// <summary>
        /// Call - Buy just in case option.
        /// </summary>
        Call=2,
        /// <summary>
        /// Call under the names the pricing routines and the price form use.
        /// </summary>
        mibevanCall=2,
        OptionTypeCall=2
    }
}
