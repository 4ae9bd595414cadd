using System;
using EvtaTro.Tools.RiskManager.Model.Data;
using EvtaTro.Tools.RiskManager.Model.Data.Positions;

namespace EvtaTro.Tools.RiskManager.Model.Calculations.Data
{
    /// <summary>One row calculated, or one summary row made, at Index of its grid.</summary>
    public class PositionCalculatedEventArgs : EventArgs
    {
        public PositionCalculatedEventArgs(int index, Position position, PositionType positionType, bool isSummary)
        {
            Index = index;
            Position = position;
            PositionType = positionType;
            IsSummary = isSummary;
        }

        public int Index { get; private set; }
        public Position Position { get; private set; }
        public PositionType PositionType { get; private set; }
        public bool IsSummary { get; private set; }
    }

    /// <summary>The total of a grid calculated; ForPricing when no row events were raised.</summary>
    public class TotalCalculatedEventArgs : EventArgs
    {
        public TotalCalculatedEventArgs(Position total, PositionType positionType, bool forPricing)
        {
            Total = total;
            PositionType = positionType;
            ForPricing = forPricing;
        }

        public Position Total { get; private set; }
        public PositionType PositionType { get; private set; }
        public bool ForPricing { get; private set; }
    }

    /// <summary>The summary of a grid made, with the number of summary rows raised.</summary>
    public class SummaryCalculatedEventArgs : EventArgs
    {
        public SummaryCalculatedEventArgs(PositionType positionType, int numberOfRows)
        {
            PositionType = positionType;
            NumberOfRows = numberOfRows;
        }

        public PositionType PositionType { get; private set; }
        public int NumberOfRows { get; private set; }
    }
}
