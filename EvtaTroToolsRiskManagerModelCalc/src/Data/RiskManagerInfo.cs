using System;
using EvtaTro.Tools.Common.Data;
using EvtaTro.Tools.RiskManager.Model.Data.Positions;

namespace EvtaTro.Tools.RiskManager.Model.Data
{
    /// <summary>Whose view the figures show: a dealer holds the opposite side of the customer.</summary>
    public enum PersonType
    {
        Customer,
        Dealer
    }

    /// <summary>Which grid a row or total belongs to.</summary>
    public enum PositionType
    {
        Actual,
        Simulated
    }

    /// <summary>The settings the risk manager's header enters for what-if option prices.</summary>
    public class ModifiedSettings
    {
        public double DomesticInterest { get; set; }
        public double ForeignInterest { get; set; }
        public double Crux { get; set; }
        public double StrikeIncrement { get; set; }
        public double Spread { get; set; }
        public double SlopeLower { get; set; }
        public double SlopeUpper { get; set; }
        public double CurveLower { get; set; }
        public double CurveUpper { get; set; }
        public double AtTheMoney { get; set; }
    }

    /// <summary>A filter the info provider makes for one header symbol and a filterer applies.</summary>
    public interface ISymbolFilter
    {
    }

    /// <summary>Replaces the rows shown with those that pass a filter.</summary>
    public interface IPositionsFilterer
    {
        void FilterActual(ISymbolFilter filter);
        void FilterSimulated(ISymbolFilter filter);
    }

    /// <summary>What the risk manager's screen holds: its rows, header inputs and the person viewing.</summary>
    public interface IRiskManagerInfoProvider
    {
        RiskManagerPositions Positions { get; }
        PersonType PersonType { get; }
        DateTime HeaderDate { get; }
        double HeaderVolatility { get; }
        SymbolData SelectedHeaderSymbol { get; }
        object SelectedHeaderTenor { get; }
        SymbolData[] HeaderSymbols { get; }
        ModifiedSettings ModifiedSettings { get; }
        bool RequiredMarginVisible { get; }
        string ActiveCustomer { get; }
        ISymbolFilter CreateSymbolFilterFor(SymbolData symbolData, bool isSummaryCalculation);
    }
}
