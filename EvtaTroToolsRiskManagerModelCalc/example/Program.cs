using System;
using System.Globalization;
using System.IO;
using System.Threading;
using EvtaTro.Tools.Common.Data;
using EvtaTro.Tools.RiskManager.Model.Calculations.Data;
using EvtaTro.Tools.RiskManager.Model.Calculations.Utils;
using EvtaTro.Tools.RiskManager.Model.Data.Positions;

namespace EvtaTro.Tools.RiskManager.Example
{
    /// <summary>
    /// Plays the risk manager screen: actual and simulated rows (cash and options, bought and
    /// sold) valued with the shipped EUR/USD and GBP/USD prices as of now, then the per-symbol
    /// summary. Run: mono EvtaTroToolsRiskManagerExample.exe
    /// </summary>
    public static class Program
    {
        private const string Columns = "{0,-18} {1,-6} {2,-5} {3,-4} {4,3} {5,7} {6,-10} {7,8} {8,10:N0} {9,9:N0} {10,8:N2} {11,9:N2} {12,10:N2} {13,10:N2} {14,10:N2}{15}";

        public static void Main()
        {
            Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture;
            string data = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data");
            var prices = new LocalPriceService(data, DateTime.UtcNow);
            var service = new ExampleTraderService(prices, "1001");
            var screen = new ExampleScreen(new SymbolData("EURUSD", "EUR/USD"), new SymbolData("GBPUSD", "GBP/USD"));
            screen.HeaderDate = prices.Now;
            var calculator = new PositionsCalculator(screen, screen, service, screen);

            DateTime eur1M = prices.ExpiryDate("EURUSD", "1M"), eur3M = prices.ExpiryDate("EURUSD", "3M"), gbp1M = prices.ExpiryDate("GBPUSD", "1M");
            // The actual rows get their open positions from orders, as filled positions would have them.
            screen.ActualRows.Add(calculator.CopyPosition(Row(1, "EURUSD", PosTypes.Cash, BuySell.Bid, 2, 0, DateTime.MinValue, 1.0950)));
            screen.ActualRows.Add(calculator.CopyPosition(Row(2, "EURUSD", PosTypes.Call, BuySell.Bid, 1, 1.08, eur1M, 0.0250)));
            screen.ActualRows.Add(calculator.CopyPosition(Row(3, "EURUSD", PosTypes.Put, BuySell.Ask, 3, 1.08, eur3M, 0.0080)));
            screen.ActualRows.Add(calculator.CopyPosition(Row(4, "GBPUSD", PosTypes.Put, BuySell.Bid, 2, 1.29, gbp1M, 0.0230)));
            // Simulated rows are priced at the market when first calculated.
            screen.SimulatedRows.Add(Row(5, "EURUSD", PosTypes.Call, BuySell.Ask, 2, 1.12, eur3M, 0));
            screen.SimulatedRows.Add(Row(6, "GBPUSD", PosTypes.Cash, BuySell.Ask, 1, 0, DateTime.MinValue, 0));
            screen.ShowAll();

            calculator.PositionCalculated += (s, e) => Print(e.PositionType + (e.IsSummary ? " summary " : " row ") + e.Index, e.Position);
            calculator.TotalCalculated += (s, e) => Print(e.PositionType + " total", e.Total);
            calculator.SummaryCalculated += (s, e) => Console.WriteLine("{0} summary: {1} rows", e.PositionType, e.NumberOfRows);

            Console.WriteLine(Columns, "", "symbol", "type", "side", "qty", "strike", "expiry", "offset", "delta", "gamma", "theta", "vega", "premium", "intrinsic", "p&l", "");
            calculator.CalculatePositions();
            Console.WriteLine();
            calculator.CalculateSummary();
        }

        /// <summary>A grid row of customer 1001 for a symbol of the shipped data, product "EUR/USD" for "EURUSD".</summary>
        public static Position Row(long orderNumber, string symbol, PosTypes posType, BuySell buySell, long qty, double strike, DateTime expiry, double filled)
        {
            return new Position
            {
                OrderNumber = orderNumber,
                CustomerNumber = 1001,
                Symbol = symbol,
                Product = symbol.Substring(0, 3) + "/" + symbol.Substring(3),
                PosType = posType.ToString(),
                BuySell = buySell.ToString(),
                Qty = qty,
                Strike = strike,
                Expiry = expiry,
                FilledPrice = filled,
                ContractSize = 100000,
                OpeningExchRate = 1,
                OrderDate = DateTime.UtcNow
            };
        }

        private static void Print(string label, Position p)
        {
            Console.WriteLine(Columns,
                label, p.Symbol, p.PosType, p.BuySell, p.Qty, p.Strike == 0 ? "" : p.Strike.ToString("0.0000"),
                p.Expiry == DateTime.MinValue ? "" : p.Expiry.ToString("yyyy-MM-dd"),
                p.Offset.ToString("0.00000"), p.Delta, p.Gamma, p.Theta, p.Vega, p.Premium, p.Intrinsic, p.ProfitLoss, p.HasErrors ? "  errors" : "");
        }
    }
}
