using System;
using IxroLor;
using MelneVio;
using BridgeTraderInterfaces;
using BTLNET;
using EvtaTro.Tools.Common.Services.EvtaTroTrader;
using EvtaTro.Tools.RiskManager.Model.Data.Positions;

namespace EvtaTro.Tools.RiskManager.Model.Calculations.Utils
{
    /// <summary>The option quote a row is valued with.</summary>
    public static class OptionQuoteHelper
    {
        /// <summary>
        /// A quote from the symbol's current company prices for the strike, expiry and call or put
        /// of the row, dated calcDate. The calculator works on it as a MelneVio COptionQuote.
        /// </summary>
        public static IOptionQuote GetQuote(double strike, PosTypes posType, string symbol, DateTime expiry, IEvtaTroTraderService service, DateTime calcDate)
        {
            ICompanyPrices companyPrices = service.GetCurrentPrice(symbol);
            fxbOptionType optionType = posType == PosTypes.Put ? fxbOptionType.Put : fxbOptionType.Call;

            COptionQuote quote = (COptionQuote)service.GetOptionQuote(ref companyPrices, expiry, optionType, strike);
            quote.OverrideDateOfOption = calcDate;
            return quote;
        }
    }

    /// <summary>The value of an open position at an offset, which the interface does not carry.</summary>
    public static class OpenPositionExtensions
    {
        public static double HypotheticalValue(this IBTOpenPosition openPosition, double offset)
        {
            return ((CBTOpenPosition)openPosition).HypotheticalValue(offset);
        }
    }
}
