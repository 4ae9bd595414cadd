using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml;
using BridgeTraderInterfaces;
using BTLNET;
using IxroLor;
using MelneVio;
using EvtaTro.ProTrader.Model.Interfaces;
using EvtaTro.Tools.Common.Data;
using EvtaTro.Tools.Common.Services.EvtaTroTrader;
using EvtaTro.Tools.Common.Services.FxPricesSettings;
using EvtaTro.Tools.Common.Services.Language;
using EvtaTro.Tools.RiskManager.Model.Data;
using EvtaTro.Tools.RiskManager.Model.Data.Positions;

namespace EvtaTro.Tools.RiskManager.Example
{
    /// <summary>
    /// The prices the example serves without a server, to MelneVio (as its price service) and to
    /// the bridge trader (as its connector): the shipped symbols, and per symbol a CCompanyPrices
    /// loaded from the shipped spot snapshot and tenor settings, each tenor's expiry worked out for
    /// Now. The bridge trader's configuration is the shipped Configuration.xml.
    /// </summary>
    public class LocalPriceService : IMelneVioRemote2, IBTConnector
    {
        private readonly ISymbolCollection m_Symbols = new CSymbolCollection();
        private readonly IFXCalendar m_Calendar = new CFXCalendar(true);
        private readonly Dictionary<string, ICompanyPrices> m_Prices = new Dictionary<string, ICompanyPrices>();

        public LocalPriceService(string dataFolder, DateTime now)
        {
            Now = now;
            m_Symbols.ImportXML(File.ReadAllText(Path.Combine(dataFolder, "Symbols.xml")));

            IFXCalendar calendar = m_Calendar;
            BridgeTrader = new CBridgeTrader(ref calendar);
            IBTConnector connector = this;
            BridgeTrader.sBTC(ref connector);
            ((IBridgeTrader)BridgeTrader).RemotingClient.LoadConfiguration(File.ReadAllText(Path.Combine(dataFolder, "Configuration.xml")), false);

            for (int i = 1; i <= m_Symbols.Count(); i++)
            {
                ISymbol symbol = m_Symbols[i];
                m_Prices[symbol.Symbol] = LoadCompanyPrices(Path.Combine(dataFolder, symbol.Symbol + ".xml"), symbol);
            }
        }

        public DateTime Now { get; set; }
        public CBridgeTrader BridgeTrader { get; private set; }

        /// <summary>A symbol by code or long name.</summary>
        public ISymbol Symbol(string symbol)
        {
            return m_Symbols[symbol];
        }

        /// <summary>
        /// The expiry of a tenor of months ("1M", "3M"): that many months on, moved to the next
        /// valid expiry day. (The calendar's own tenor rule reads hidden strings.)
        /// </summary>
        public DateTime ExpiryDate(string symbol, string tenor)
        {
            ISymbol s = Symbol(symbol);
            DateTime expiry = Now.Date.AddMonths(int.Parse(tenor.TrimEnd('M')));
            while (!m_Calendar.IsValidExpiryDay(expiry, s.CCY1, s.CCY2))
            {
                expiry = expiry.AddDays(1);
            }
            return expiry;
        }

        private ICompanyPrices LoadCompanyPrices(string file, ISymbol symbol)
        {
            var doc = new XmlDocument();
            doc.Load(file);
            foreach (XmlElement tenor in doc.SelectNodes("//PricesSettings"))
            {
                DateTime expiry = ExpiryDate(symbol.Symbol, tenor.GetAttribute("Tenor"));
                tenor.SetAttribute("ExpiryDate", expiry.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture));
            }

            IMelneVioRemote2 remote = this;
            ICompanyPrices prices = new CCompanyPrices(ref remote, false);
            prices.ImportXml(doc.DocumentElement.OuterXml);
            return prices;
        }

        /// <summary>A vanilla option quote from company prices, dated by the prices (Now).</summary>
        public static IOptionQuote NewQuote(ICompanyPrices prices, fxbOptionType optionType, double strike, DateTime expiry)
        {
            var quote = new COptionQuote(ref prices, null);
            quote.ContractStyle = OptionContractStyle.Vanilla;
            IOptionQuote q = quote;
            q.ExpirationDate = expiry;
            q.OptionType = optionType;
            q.StrikePrice = strike;
            return q;
        }

        public ICompanyPrices AccountCompanyPrices(string accountNumber, string symbol)
        {
            return m_Prices[Symbol(symbol).Symbol].CloneForAccount(accountNumber);
        }

        public IOptionQuote AccountOptionQuote(string accountNumber, string symbol, DateTime expirationDate, double strike, bool isPut)
        {
            return NewQuote(AccountCompanyPrices(accountNumber, symbol), isPut ? fxbOptionType.Put : fxbOptionType.Call, strike, expirationDate);
        }

        public IOptionQuote AccountOptionQuote(string accountNumber, string symbol, DateTime expirationDate, TimeSpan? cutTime, double strike, bool isPut)
        {
            return AccountOptionQuote(accountNumber, symbol, expirationDate, strike, isPut);
        }

        public IBridgeTrader BridgeTraderLink
        {
            get { return BridgeTrader; }
        }

        public IFXCalendar Calendar
        {
            get { return m_Calendar; }
        }

        public DateTime ServerTime
        {
            get { return Now; }
        }

        public ISymbolCollection GetAllSymbols()
        {
            return m_Symbols;
        }

        public IPrices GetExchangeRate(string symbol, string baseCurrency, DateTime dateRequest)
        {
            throw NoServer();
        }

        public string Version(string host, ref string hostOut) { throw NoServer(); }
        public string Login(string userId, string password, string sessionId) { throw NoServer(); }
        public string Locales() { throw NoServer(); }
        public string TabPrivs() { throw NoServer(); }
        public string Reports() { throw NoServer(); }
        public void ExecuteOrders(IOrders orders) { throw NoServer(); }
        public string GetPerson(string personNumber) { throw NoServer(); }
        public string Logoff() { throw NoServer(); }

        private static Exception NoServer()
        {
            return new NotSupportedException("The example works without a broker server.");
        }
    }

    /// <summary>The trader service the example hands the calculator, over the local prices.</summary>
    public class ExampleTraderService : IEvtaTroTraderService, IFinancialDataFormats
    {
        private readonly LocalPriceService m_Prices;
        private readonly string m_Account;

        public ExampleTraderService(LocalPriceService prices, string account)
        {
            m_Prices = prices;
            m_Account = account;
            OrderBuilder = new OrderBuilder();
        }

        public string BaseCurrency
        {
            get { return "USD"; }
        }

        public IBridgeTrader BridgeTrader
        {
            get { return m_Prices.BridgeTrader; }
        }

        public IFinancialDataFormats FinancialDataFormats
        {
            get { return this; }
        }

        public OrderBuilder OrderBuilder { get; private set; }

        public DateTime GetServerTime()
        {
            return m_Prices.Now;
        }

        public IDisposable CreateBenchmarkingSection(IBenchmarker benchmarker, string sectionName)
        {
            return new Section();
        }

        public int GetDecimalPlaces(string symbol)
        {
            return m_Prices.Symbol(symbol).DecimalPlaces;
        }

        public int GetStrikeDecimalPlaces(string symbol, DateTime expiry)
        {
            return GetDecimalPlaces(symbol);
        }

        public ArrayList BestPriceOptionFeeds(string symbol)
        {
            return BridgeTrader.RemotingClient.Configuration().GetConfigurationArrayList(int.Parse(m_Account), symbol, "Symbol", "FeedIds", "");
        }

        public IPricesSettingsService GetPricesSettingsService(string symbol, DateTime expiry)
        {
            return new TenorSettings(GetCurrentPrice(symbol).Settings.get_PricesSettings(expiry));
        }

        public IMelneVioRemote2 GetPricesRemote()
        {
            return m_Prices;
        }

        public ICompanyPrices GetCurrentPrice(string symbol)
        {
            return m_Prices.AccountCompanyPrices(m_Account, symbol);
        }

        public IOptionQuote GetOptionQuote(ref ICompanyPrices companyPrices, DateTime expiry, fxbOptionType optionType, double strike)
        {
            return LocalPriceService.NewQuote(companyPrices, optionType, strike, expiry);
        }

        /// <summary>The rate that turns an amount in the symbol's second currency into currency.</summary>
        public double GetConversionLast(string symbol, string currency, DateTime date)
        {
            ISymbol s = m_Prices.Symbol(symbol);
            if (s.CCY2 == currency)
            {
                return 1;
            }
            if (s.CCY1 == currency)
            {
                return 1 / GetCurrentPrice(symbol).Prices.PriceData(PriceValueTypes.Mid);
            }
            throw new NotSupportedException("No rate from " + s.CCY2 + " to " + currency);
        }

        public double GetSAMDataContractSize(string product)
        {
            return GetCurrentPrice(product).Settings.GetSAMData(SAMDataValues.ContractSize);
        }

        private class Section : IDisposable
        {
            public void Dispose()
            {
            }
        }

        private class TenorSettings : IPricesSettingsService
        {
            private readonly IPricesSettings m_Settings;

            public TenorSettings(IPricesSettings settings)
            {
                m_Settings = settings;
            }

            public double GetMinimumSpread()
            {
                return m_Settings[SettingValueTypes.SpreadMin];
            }

            public DateTime GetExpirationDate()
            {
                return m_Settings.ExpirationDate;
            }
        }
    }

    /// <summary>
    /// The risk manager screen the example plays: all rows of both grids, the header inputs, and
    /// the filter that shows one symbol's rows.
    /// </summary>
    public class ExampleScreen : IRiskManagerInfoProvider, IPositionsFilterer, ILanguageService
    {
        public ExampleScreen(params SymbolData[] symbols)
        {
            Positions = new RiskManagerPositions();
            ActualRows = new List<Position>();
            SimulatedRows = new List<Position>();
            HeaderSymbols = new[] { new SymbolData("All", "All") }.Concat(symbols).Concat(new[] { new SymbolData("Mixed", "Mixed") }).ToArray();
            SelectedHeaderSymbol = HeaderSymbols[0];
            ModifiedSettings = new ModifiedSettings();
            PersonType = PersonType.Customer;
            ActiveCustomer = string.Empty;
        }

        public List<Position> ActualRows { get; private set; }
        public List<Position> SimulatedRows { get; private set; }

        public RiskManagerPositions Positions { get; private set; }
        public PersonType PersonType { get; set; }
        public DateTime HeaderDate { get; set; }
        public double HeaderVolatility { get; set; }
        public SymbolData SelectedHeaderSymbol { get; set; }
        public object SelectedHeaderTenor { get; set; }
        public SymbolData[] HeaderSymbols { get; private set; }
        public ModifiedSettings ModifiedSettings { get; set; }
        public bool RequiredMarginVisible { get; set; }
        public string ActiveCustomer { get; set; }

        /// <summary>Shows every row of both grids.</summary>
        public void ShowAll()
        {
            Positions.Actual = ActualRows.ToArray();
            Positions.Simulated = SimulatedRows.ToArray();
        }

        public ISymbolFilter CreateSymbolFilterFor(SymbolData symbolData, bool isSummaryCalculation)
        {
            return new SymbolFilter(symbolData);
        }

        public void FilterActual(ISymbolFilter filter)
        {
            Positions.Actual = ActualRows.Where(((SymbolFilter)filter).Matches).ToArray();
        }

        public void FilterSimulated(ISymbolFilter filter)
        {
            Positions.Simulated = SimulatedRows.Where(((SymbolFilter)filter).Matches).ToArray();
        }

        private class SymbolFilter : ISymbolFilter
        {
            private readonly SymbolData m_Symbol;

            public SymbolFilter(SymbolData symbol)
            {
                m_Symbol = symbol;
            }

            public bool Matches(Position position)
            {
                return position.Symbol == m_Symbol.Symbol;
            }
        }
    }
}
