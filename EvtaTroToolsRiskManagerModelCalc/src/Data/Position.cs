using System;
using BridgeTraderInterfaces;

namespace EvtaTro.Tools.RiskManager.Model.Data.Positions
{
    /// <summary>Side of a row: Bid is a bought position, Ask a sold one.</summary>
    public enum BuySell
    {
        Bid,
        Ask,
        None,
        Undefined
    }

    /// <summary>Kind of a row's instrument.</summary>
    public enum PosTypes
    {
        Cash,
        Forward,
        Call,
        Put
    }

    /// <summary>
    /// One row of the risk manager's grids. BuySell and PosType hold the names of the BuySell and
    /// PosTypes values as text. Each figure is kept three times: the plain set (with the modified
    /// settings), the Platform set and the Today set.
    /// </summary>
    public class Position
    {
        public string Product { get; set; } = string.Empty;
        public string Symbol { get; set; } = string.Empty;
        public string PosType { get; set; } = string.Empty;
        public string BuySell { get; set; } = string.Empty;
        public string OffsetType { get; set; } = string.Empty;
        public string Tenor { get; set; } = string.Empty;

        public long OrderNumber { get; set; }
        public long CustomerNumber { get; set; }
        public long Qty { get; set; }
        public bool HasErrors { get; set; }

        public int SymbolPriceDecimalPlaces { get; set; }
        public int SymbolStrikeDecimalPlaces { get; set; }

        public double Strike { get; set; }
        public double Offset { get; set; }
        public double FilledPrice { get; set; }
        public double ContractSize { get; set; }
        public double OpeningExchRate { get; set; }

        public DateTime Expiry { get; set; }
        public DateTime OrderDate { get; set; }

        public IBTOpenPosition BTOpenPosition { get; set; }

        public double Delta { get; set; }
        public double Gamma { get; set; }
        public double Theta { get; set; }
        public double Vega { get; set; }
        public double Premium { get; set; }
        public double Intrinsic { get; set; }
        public double ProfitLoss { get; set; }

        public double DeltaPlatform { get; set; }
        public double GammaPlatform { get; set; }
        public double ThetaPlatform { get; set; }
        public double VegaPlatform { get; set; }
        public double PremiumPlatform { get; set; }
        public double IntrinsicPlatform { get; set; }
        public double ProfitLossPlatform { get; set; }

        public double DeltaToday { get; set; }
        public double GammaToday { get; set; }
        public double ThetaToday { get; set; }
        public double VegaToday { get; set; }
        public double PremiumToday { get; set; }
        public double IntrinsicToday { get; set; }
        public double ProfitLossToday { get; set; }

        public bool IsBuySellConvertable()
        {
            return IsName(typeof(BuySell), BuySell);
        }

        public BuySell GetBuySellConverted()
        {
            return (BuySell)Enum.Parse(typeof(BuySell), BuySell);
        }

        public bool IsPosTypeConvertable()
        {
            return IsName(typeof(PosTypes), PosType);
        }

        public PosTypes GetPosTypeConverted()
        {
            return (PosTypes)Enum.Parse(typeof(PosTypes), PosType);
        }

        public bool IsCash()
        {
            return IsPosType(PosTypes.Cash);
        }

        public bool IsForward()
        {
            return IsPosType(PosTypes.Forward);
        }

        public bool IsCall()
        {
            return IsPosType(PosTypes.Call);
        }

        public bool IsPut()
        {
            return IsPosType(PosTypes.Put);
        }

        public void SetCash()
        {
            PosType = PosTypes.Cash.ToString();
        }

        /// <summary>A shallow copy: the copy shares the open position until it is given its own.</summary>
        public Position Clone()
        {
            return (Position)MemberwiseClone();
        }

        private bool IsPosType(PosTypes posType)
        {
            return IsPosTypeConvertable() && GetPosTypeConverted() == posType;
        }

        private static bool IsName(Type enumType, string text)
        {
            return !string.IsNullOrEmpty(text) && Array.IndexOf(Enum.GetNames(enumType), text) >= 0;
        }
    }
}
