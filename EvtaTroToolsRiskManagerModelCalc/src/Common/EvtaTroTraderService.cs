using System;
using System.Collections;
using BridgeTraderInterfaces;
using BTLNET;
using IxroLor;
using EvtaTro.ProTrader.Model.Interfaces;
using EvtaTro.Tools.Common.Services.FxPricesSettings;

namespace EvtaTro.Tools.Common.Services.EvtaTroTrader
{
    /// <summary>The trading link the tools work through: server time, prices, settings and orders.</summary>
    public interface IEvtaTroTraderService
    {
        string BaseCurrency { get; }
        IBridgeTrader BridgeTrader { get; }
        IFinancialDataFormats FinancialDataFormats { get; }
        OrderBuilder OrderBuilder { get; }

        DateTime GetServerTime();
        IDisposable CreateBenchmarkingSection(IBenchmarker benchmarker, string sectionName);
        int GetDecimalPlaces(string symbol);
        ArrayList BestPriceOptionFeeds(string symbol);
        IPricesSettingsService GetPricesSettingsService(string symbol, DateTime expiry);
        IMelneVioRemote2 GetPricesRemote();
        ICompanyPrices GetCurrentPrice(string symbol);
        IOptionQuote GetOptionQuote(ref ICompanyPrices companyPrices, DateTime expiry, fxbOptionType optionType, double strike);
        double GetConversionLast(string symbol, string currency, DateTime date);
        double GetSAMDataContractSize(string product);
    }

    /// <summary>How figures of a symbol are shown.</summary>
    public interface IFinancialDataFormats
    {
        int GetStrikeDecimalPlaces(string symbol, DateTime expiry);
    }

    /// <summary>Makes the broker link's open orders.</summary>
    public class OrderBuilder
    {
        public IOrderOpen GetOpenSpotOrder(BridgeTraderBuyIndicator buySell, BridgeTraderOrderType orderType, BridgeTraderTimeInForce timeInForce,
                                           string symbol, double price, int quantity, long customerNumber)
        {
            IOrderOpen order = new COrderOpenSpot();
            SetOpenOrder(order, buySell, orderType, timeInForce, symbol, price, quantity, customerNumber);
            return order;
        }

        public IOrderOpen GetOpenOptionOrder(BridgeTraderBuyIndicator buySell, BridgeTraderOrderType orderType, BridgeTraderTimeInForce timeInForce,
                                             string symbol, double price, int quantity, long customerNumber,
                                             double strike, BridgeTraderOptionType optionType, DateTime expiry, HedgeType hedgeType)
        {
            IOrderOpenOption order = new COrderOpenOption();
            SetOpenOrder(order, buySell, orderType, timeInForce, symbol, price, quantity, customerNumber);
            order.Strike = strike;
            order.OptionType = optionType;
            order.ExpireDate = expiry;
            order.HedgeType = hedgeType;
            return order;
        }

        private static void SetOpenOrder(IOrderOpen order, BridgeTraderBuyIndicator buySell, BridgeTraderOrderType orderType, BridgeTraderTimeInForce timeInForce,
                                         string symbol, double price, int quantity, long customerNumber)
        {
            order.BuyIndicator = buySell;
            order.OrderType = orderType;
            order.TimeInForce = timeInForce;
            order.Symbol = symbol;
            order.RequestedPrice = price;
            order.Quantity = quantity;
            order.PersonNumber = customerNumber.ToString();
        }
    }
}
