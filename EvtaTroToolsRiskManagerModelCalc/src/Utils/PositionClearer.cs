using EvtaTro.Tools.RiskManager.Model.Data.Positions;

namespace EvtaTro.Tools.RiskManager.Model.Calculations.Utils
{
    /// <summary>
    /// Zeroes the figures of a row or total: the plain set (with the modified settings), the
    /// Platform set, the Today set, or all three.
    /// </summary>
    public static class PositionClearer
    {
        /// <summary>
        /// Makes a total ready to be summed again: quantity, error flag and plain figures, and the
        /// Platform and Today figures when asked for.
        /// </summary>
        public static void SetZerosForTotalPosition(Position total, bool includePlatform, bool includeToday)
        {
            total.Qty = 0;
            total.HasErrors = false;
            SetZerosForScenarioPosition(total);
            if (includePlatform)
            {
                SetPlatformZerosForScenarioPosition(total);
            }
            if (includeToday)
            {
                SetTodayZerosForScenarioPosition(total);
            }
        }

        /// <summary>A row that cannot be calculated: its offset and every figure set.</summary>
        public static void SetZerosForPosition(Position position)
        {
            position.Offset = 0;
            SetAllZerosForScenarioPosition(position);
        }

        public static void SetAllZerosForScenarioPosition(Position position)
        {
            SetZerosForScenarioPosition(position);
            SetPlatformZerosForScenarioPosition(position);
            SetTodayZerosForScenarioPosition(position);
        }

        public static void SetZerosForScenarioPosition(Position position)
        {
            position.Delta = 0;
            position.Gamma = 0;
            position.Theta = 0;
            position.Vega = 0;
            position.Premium = 0;
            position.Intrinsic = 0;
            position.ProfitLoss = 0;
        }

        public static void SetPlatformZerosForScenarioPosition(Position position)
        {
            position.DeltaPlatform = 0;
            position.GammaPlatform = 0;
            position.ThetaPlatform = 0;
            position.VegaPlatform = 0;
            position.PremiumPlatform = 0;
            position.IntrinsicPlatform = 0;
            position.ProfitLossPlatform = 0;
        }

        public static void SetTodayZerosForScenarioPosition(Position position)
        {
            position.DeltaToday = 0;
            position.GammaToday = 0;
            position.ThetaToday = 0;
            position.VegaToday = 0;
            position.PremiumToday = 0;
            position.IntrinsicToday = 0;
            position.ProfitLossToday = 0;
        }
    }
}
