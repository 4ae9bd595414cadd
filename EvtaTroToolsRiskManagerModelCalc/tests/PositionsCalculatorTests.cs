using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using BTLNET;
using EvtaTro.Tools.Common.Data;
using EvtaTro.Tools.RiskManager.Example;
using EvtaTro.Tools.RiskManager.Model.Calculations.Data;
using EvtaTro.Tools.RiskManager.Model.Calculations.Utils;
using EvtaTro.Tools.RiskManager.Model.Data;
using EvtaTro.Tools.RiskManager.Model.Data.Positions;
using Xunit;

namespace EvtaTro.Tools.RiskManager.Tests
{
    /// <summary>
    /// The calculator as the example's screen and trader service hand it rows: EUR/USD 1.0998/1.1002
    /// and GBP/USD 1.2695/1.2705, contract size 100000, open positions from BTLNET orders.
    /// </summary>
    public class PositionsCalculatorTests
    {
        private readonly LocalPriceService m_Prices;
        private readonly ExampleScreen m_Screen;
        private readonly PositionsCalculator m_Calculator;
        private readonly List<PositionCalculatedEventArgs> m_Rows = new List<PositionCalculatedEventArgs>();
        private readonly List<TotalCalculatedEventArgs> m_Totals = new List<TotalCalculatedEventArgs>();
        private readonly DateTime m_Expiry;

        public PositionsCalculatorTests()
        {
            m_Prices = new LocalPriceService(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data"), DateTime.UtcNow);
            m_Screen = new ExampleScreen(new SymbolData("EURUSD", "EUR/USD"), new SymbolData("GBPUSD", "GBP/USD"));
            m_Calculator = new PositionsCalculator(m_Screen, m_Screen, new ExampleTraderService(m_Prices, "1001"), m_Screen);
            m_Calculator.PositionCalculated += (s, e) => m_Rows.Add(e);
            m_Calculator.TotalCalculated += (s, e) => m_Totals.Add(e);
            m_Expiry = m_Prices.ExpiryDate("EURUSD", "1M");
        }

        private Position Actual(long order, string symbol, PosTypes posType, BuySell side, long qty, double strike, double filled)
        {
            Position row = m_Calculator.CopyPosition(Program.Row(order, symbol, posType, side, qty, strike, m_Expiry, filled));
            m_Screen.ActualRows.Add(row);
            return row;
        }

        [Fact]
        public void CalculatePositions_ValuesEachRowAndBothTotals()
        {
            Position cash = Actual(1, "EURUSD", PosTypes.Cash, BuySell.Bid, 2, 0, 1.0950);
            Position call = Actual(2, "EURUSD", PosTypes.Call, BuySell.Bid, 1, 1.10, 0.0100);
            Position simulated = Program.Row(3, "GBPUSD", PosTypes.Put, BuySell.Ask, 2, 1.27, m_Prices.ExpiryDate("GBPUSD", "1M"), 0);
            m_Screen.SimulatedRows.Add(simulated);
            m_Screen.ShowAll();

            m_Calculator.CalculatePositions();

            // Cash: delta is the amount, the P&L the move from the fill to the bid.
            Assert.Equal(1.0998, cash.Offset);
            Assert.Equal(200000, cash.Delta);
            Assert.Equal(960, cash.ProfitLoss, 6);
            // A bought call is worth its bid: the premium is that value, the P&L it less the 1000 paid.
            Assert.False(call.HasErrors);
            Assert.InRange(call.Offset, 0.009, 0.013);
            Assert.Equal(Math.Round(call.Offset * 100000, 2), call.Premium, 6);
            Assert.Equal(call.Premium - 1000, call.ProfitLoss, 6);
            Assert.InRange(call.Delta, 40000, 60000);
            Assert.True(call.Gamma > 0 && call.Vega > 0 && call.Theta < 0);
            Assert.Equal(call.Premium, call.PremiumPlatform);
            Assert.Equal(call.Delta, call.DeltaToday);
            // The simulated row got an open position of its own, and a copy is kept by order number.
            Assert.IsType<CBTOpenPosition>(simulated.BTOpenPosition);
            Assert.True(simulated.Delta > 0 && simulated.Premium < 0);
            Assert.Equal(simulated.Delta, m_Screen.Positions.AllSimulated[3].Delta);
            Assert.NotSame(simulated, m_Screen.Positions.AllSimulated[3]);

            Assert.Equal(new[] { 0, 1, 0 }, m_Rows.Select(r => r.Index));
            Assert.Equal(cash.Delta + call.Delta, m_Screen.Positions.ActualTotal.Delta, 6);
            Assert.Equal(3, m_Screen.Positions.ActualTotal.Qty);
            Assert.Equal(simulated.Premium, m_Screen.Positions.SimulatedTotal.Premium);
            Assert.Equal(new[] { PositionType.Actual, PositionType.Simulated }, m_Totals.Select(t => t.PositionType).ToArray());
        }

        [Fact]
        public void CalculatePositionsForPricing_RaisesTotalsButNoRows()
        {
            Position cash = Actual(1, "EURUSD", PosTypes.Cash, BuySell.Ask, 1, 0, 1.1100);
            m_Screen.ShowAll();

            m_Calculator.CalculatePositionsForPricing();

            Assert.Empty(m_Rows);
            Assert.All(m_Totals, t => Assert.True(t.ForPricing));
            Assert.Equal(1.1002, cash.Offset);
            Assert.Equal(980, m_Screen.Positions.ActualTotal.ProfitLoss, 6);
        }

        [Fact]
        public void CalculateSummary_GivesOneRowPerSymbolAndAGrandTotal()
        {
            Actual(1, "EURUSD", PosTypes.Cash, BuySell.Bid, 2, 0, 1.0950);
            Actual(2, "EURUSD", PosTypes.Call, BuySell.Bid, 1, 1.10, 0.0100);
            Actual(3, "GBPUSD", PosTypes.Cash, BuySell.Bid, 1, 0, 1.2600);
            int summaryRows = -1;
            m_Calculator.SummaryCalculated += (s, e) => { if (e.PositionType == PositionType.Actual) summaryRows = e.NumberOfRows; };

            m_Calculator.CalculateSummary();

            PositionCalculatedEventArgs[] rows = m_Rows.Where(r => r.PositionType == PositionType.Actual).ToArray();
            Assert.Equal(2, summaryRows);
            Assert.All(rows, r => Assert.True(r.IsSummary));
            Assert.Equal(new[] { "EURUSD", "GBPUSD" }, rows.Select(r => r.Position.Symbol));
            Assert.Equal(new long[] { 3, 1 }, rows.Select(r => r.Position.Qty));
            Assert.Equal(950, rows[1].Position.ProfitLoss, 6);
            Position total = m_Screen.Positions.ActualTotal;
            Assert.Equal(4, total.Qty);
            Assert.Equal(rows.Sum(r => r.Position.ProfitLoss), total.ProfitLoss, 6);
            Assert.Equal(0, total.Delta);
            // The grid is left showing the last symbol's rows.
            Assert.Equal(new[] { "GBPUSD" }, m_Screen.Positions.Actual.Select(p => p.Symbol));
        }

        [Fact]
        public void CalculateSimulatedPosition_OpensAtTheMarketOnceAndKeepsTheEnteredPrice()
        {
            m_Screen.RequiredMarginVisible = true;
            m_Screen.ActiveCustomer = "2002";
            Position row = Program.Row(7, "GBPUSD", PosTypes.Cash, BuySell.Ask, 1, 0, DateTime.MinValue, 0);
            m_Screen.SimulatedRows.Add(row);
            m_Screen.ShowAll();

            m_Calculator.CalculateSimulatedPosition(0, row);

            var open = (CBTOpenPosition)row.BTOpenPosition;
            Assert.Equal(1.2705, row.FilledPrice);
            Assert.Equal("2002", open.AccountNumber);
            Assert.Equal("2", open.processedind);
            Assert.Equal(0, row.ProfitLoss);
            Assert.Equal(-100000, row.Delta);
            Assert.Equal(-100000, m_Screen.Positions.SimulatedTotal.Delta);

            row.FilledPrice = 1.2600;
            m_Calculator.CalculateSimulatedPosition(0, row);

            Assert.Equal(1.2600, row.FilledPrice);
            Assert.Equal(-1050, row.ProfitLoss, 6);
            Assert.Equal(-1050, m_Screen.Positions.AllSimulated[7].ProfitLoss, 6);
        }

        [Theory]
        [InlineData(PersonType.Customer, 1)]
        [InlineData(PersonType.Dealer, -1)]
        public void Rules_DealerFiguresAreTheCustomersNegated(PersonType personType, int sign)
        {
            m_Screen.PersonType = personType;
            Position cash = Actual(1, "EURUSD", PosTypes.Cash, BuySell.Bid, 2, 0, 1.0950);
            Position put = Actual(2, "EURUSD", PosTypes.Put, BuySell.Ask, 3, 1.08, 0.0080);
            Position inTheMoney = Actual(3, "EURUSD", PosTypes.Call, BuySell.Bid, 1, 1.08, 0.0250);

            foreach (Position p in new[] { cash, put, inTheMoney })
            {
                m_Calculator.CalculatePosition(p);
            }

            Assert.Equal(sign * 200000, cash.Delta);
            Assert.Equal(sign * 960, cash.ProfitLoss, 6);
            // A sold put: long delta, short gamma and vega, premium owed.
            Assert.True(sign * put.Delta > 0 && sign * put.Gamma < 0 && sign * put.Vega < 0 && sign * put.Premium < 0);
            Assert.InRange(put.Premium - sign * -put.Offset * 300000, -0.02, 0.02);
            Assert.InRange(put.ProfitLoss - (put.Premium + sign * 2400), -0.02, 0.02);
            // The intrinsic value (mid 1.1000 over the 1.08 strike) takes the same sign.
            Assert.InRange(inTheMoney.Intrinsic - sign * 2000, -1e-6, 1e-6);
            Assert.Equal(0, put.Intrinsic);
        }

        [Fact]
        public void Rules_BoughtRowsAreValuedAtTheBidSoldAtTheAskOthersAtTheMid()
        {
            Position bought = Actual(1, "EURUSD", PosTypes.Call, BuySell.Bid, 1, 1.10, 0.01);
            Position sold = Actual(2, "EURUSD", PosTypes.Call, BuySell.Ask, 1, 1.10, 0.01);
            Position neither = Actual(3, "EURUSD", PosTypes.Call, BuySell.None, 1, 1.10, 0.01);

            foreach (Position p in new[] { bought, sold, neither })
            {
                m_Calculator.CalculatePosition(p);
            }

            Assert.Equal(new[] { "a", "b", "   " }, new[] { bought.OffsetType, sold.OffsetType, neither.OffsetType });
            Assert.True(bought.Offset < sold.Offset);
            Assert.Equal((bought.Offset + sold.Offset) / 2, neither.Offset, 12);
            Assert.Null(neither.BTOpenPosition);
            Assert.False(neither.HasErrors);
        }

        [Fact]
        public void Rules_ExpiredOrZeroStrikeOptionsAreFlaggedAndKeepTheirFigures()
        {
            Position expired = Actual(1, "EURUSD", PosTypes.Call, BuySell.Bid, 1, 1.10, 0.01);
            expired.Expiry = DateTime.UtcNow.Date.AddDays(-1);
            Position noStrike = Actual(2, "EURUSD", PosTypes.Put, BuySell.Bid, 1, 0, 0.01);
            expired.Delta = noStrike.Delta = 5;

            m_Calculator.CalculatePosition(expired);
            m_Calculator.CalculatePosition(noStrike);

            Assert.True(expired.HasErrors && noStrike.HasErrors);
            Assert.Equal(5, expired.Delta);
            Assert.Equal(5, noStrike.Delta);
        }

        [Fact]
        public void Rules_ARowThatCannotBeValuedIsFlaggedAndZeroed()
        {
            // A real buy with no open position, an option on a symbol without prices, a row without product.
            Position noOpenPosition = Program.Row(1, "EURUSD", PosTypes.Cash, BuySell.Bid, 1, 0, DateTime.MinValue, 1.09);
            Position noPrices = Program.Row(2, "USDCHF", PosTypes.Call, BuySell.None, 1, 0.9, m_Expiry, 0.01);
            Position noProduct = Program.Row(3, "EURUSD", PosTypes.Cash, BuySell.Bid, 1, 0, DateTime.MinValue, 1.09);
            noProduct.Product = string.Empty;
            foreach (Position p in new[] { noOpenPosition, noPrices, noProduct })
            {
                p.Delta = p.PremiumPlatform = p.ProfitLossToday = p.Offset = 7;
                m_Calculator.CalculatePosition(p);
            }

            Assert.True(noOpenPosition.HasErrors && noPrices.HasErrors);
            Assert.All(new[] { noOpenPosition, noPrices, noProduct }, p => Assert.Equal(new double[] { 0, 0, 0 }, new[] { p.Delta, p.PremiumPlatform, p.ProfitLossToday }));
            Assert.Equal(0, noProduct.Offset);
        }

        [Fact]
        public void Rules_TotalsAreRebuiltEachTimeSkipRowsWithoutProductAndCarryErrors()
        {
            Actual(1, "EURUSD", PosTypes.Cash, BuySell.Bid, 2, 0, 1.0950);
            Actual(2, "EURUSD", PosTypes.Cash, BuySell.Ask, 1, 0, 1.1100);
            Position blank = Program.Row(3, "EURUSD", PosTypes.Cash, BuySell.Bid, 9, 0, DateTime.MinValue, 1);
            blank.Product = string.Empty;
            m_Screen.ActualRows.Add(blank);
            m_Screen.ShowAll();

            m_Calculator.CalculatePositions();
            m_Calculator.CalculatePositions();

            Position total = m_Screen.Positions.ActualTotal;
            Assert.Equal(3, total.Qty);
            Assert.Equal(100000, total.Delta);
            Assert.Equal(960 + 980, total.ProfitLossPlatform, 6);
            Assert.False(total.HasErrors);

            m_Screen.ActualRows.Add(Program.Row(4, "EURUSD", PosTypes.Cash, BuySell.Bid, 1, 0, DateTime.MinValue, 1.09));
            m_Screen.ShowAll();
            m_Calculator.CalculatePositions();

            Assert.True(m_Screen.Positions.ActualTotal.HasErrors);
            Assert.Equal(4, m_Screen.Positions.ActualTotal.Qty);
        }
    }
}
