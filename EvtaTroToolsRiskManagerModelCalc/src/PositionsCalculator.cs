/*
 * Values a customer's or dealer's actual and simulated FX positions, writing delta, gamma, theta,
 * vega, premium, intrinsic value and P&L into three figure sets on each position: platform,
 * modified and today. The public entry points take one server time, walk the Actual and then the
 * Simulated list held by m_Info, and send each position to the cash/forward path or the option
 * path. Each list is then summed into its total, with PositionCalculated and TotalCalculated
 * raised along the way. The summary path narrows the lists one header symbol at a time through
 * m_Filterer and emits one row per symbol plus a grand total. The modified set is repriced only
 * after a caller turns on IsPricingActive.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using BridgeTraderInterfaces;
using BTLNET;
using MelneVio;
using IxroLor;
using EvtaTro.ProTrader.Model.Interfaces;
using EvtaTro.Tools.RiskManager.Model.Calculations.Data;
using EvtaTro.Tools.RiskManager.Model.Data;
using EvtaTro.Tools.RiskManager.Model.Data.Positions;
using EvtaTro.Tools.Common.Data;
using EvtaTro.Tools.Common.Services.FxPricesSettings;
using EvtaTro.Tools.Common.Services.EvtaTroTrader;
using EvtaTro.Tools.Common.Services.Language;
using EvtaTro.Tools.Common.Services.Logging;
using EvtaTro.Tools.Common.UI.Data;

namespace EvtaTro.Tools.RiskManager.Model.Calculations.Utils
{
    /// <summary>
    /// Keeps no position data of its own; every list, total and header setting it reads or writes
    /// lives on m_Info, so calculations mutate the caller's shared Position objects in place.
    /// </summary>
    public class PositionsCalculator
    {
        public const double LAST_BOUNDING_VALUE = 10;
        public const double BID_BOUNDING_VALUE = 0.00005;

        /// <summary>
        /// Chooses which of a position's three figure sets CalculateOptionValues writes: Platform
        /// goes to the *Platform properties, Modified to the unsuffixed ones, and Today to the
        /// *Today ones.
        /// </summary>
        private enum CalculationType
        {
            Platform,
            Modified,
            Today
        }

        private readonly IEvtaTroTraderService m_EvtaTroTraderService;
        private readonly IRiskManagerInfoProvider m_Info;
        private readonly IPositionsFilterer m_Filterer;
        private readonly ILanguageService m_LanguageService;
        /// <summary>
        /// Defaults to false and changes only through the write-only IsPricingActive property.
        /// While it is false, the header-driven modified repricing in CalculateOptionPosition is
        /// skipped and the modified figures stay copies of the platform ones.
        /// </summary>
        private bool isPricingActive;

        /// <summary>
        /// Raised for every recalculated row outside pricing runs, and also for each per-symbol
        /// summary row; the last argument of the args tells these two kinds apart.
        /// </summary>
        public event EventHandler<PositionCalculatedEventArgs> PositionCalculated;
        public event EventHandler<TotalCalculatedEventArgs> TotalCalculated;
        /// <summary>
        /// Raised once per list at the end of a summary, carrying the number of summary rows just
        /// emitted for that list.
        /// </summary>
        public event EventHandler<SummaryCalculatedEventArgs> SummaryCalculated;

        /// <summary>
        /// Only stores the collaborators and makes no calls. m_Filterer is used only by the summary
        /// path.
        /// </summary>
        public PositionsCalculator(IRiskManagerInfoProvider info, IPositionsFilterer filterer, IEvtaTroTraderService service, ILanguageService languageService)
        {
            m_EvtaTroTraderService = service;
            m_Info = info;
            m_Filterer = filterer;
            m_LanguageService = languageService;
        }

        /// <summary>
        /// Full recalculation that raises PositionCalculated for each row and TotalCalculated for
        /// both totals.
        /// </summary>
        public void CalculatePositions()
        {
            CalculatePositions_impl(false);
        }

        /// <summary>
        /// Same recalculation, but per-row events are suppressed; TotalCalculated is still raised
        /// for both totals, flagged with forPricing true.
        /// </summary>
        public void CalculatePositionsForPricing()
        {
            CalculatePositions_impl(true);
        }

        private void CalculatePositions_impl(bool forPricing)
        {

            // The actual total is zeroed up front; the totals are rebuilt after every position has
            // been recalculated.
            PositionClearer.SetZerosForTotalPosition(m_Info.Positions.ActualTotal, forPricing, forPricing);

            // One server time is taken for the whole run, so every position compares its
            // calculation date against the same instant when deciding whether the today figures
            // need their own pricing pass.
            DateTime runDate = m_EvtaTroTraderService.GetServerTime();

            // Actual positions are handled before simulated ones; each step rebuilds and announces
            // its own total.
            CalculateActual(runDate, forPricing);
            CalculateSimulated(runDate, forPricing);
        }

        public void CalculateSummary()
        {
            // Both lists are cleared before the summary, and update notifications are held until
            // every symbol has been processed.
            m_Info.Positions.ClearActual();
            m_Info.Positions.ClearSimulated();
            try
            {
                // SuspendUpdates sits inside the try, so the finally block restores notifications
                // even when a symbol's calculation throws partway through.
                m_Info.Positions.SuspendUpdates();


                // Both summaries share one server time, so actual and simulated rows are valued
                // against the same instant.
                var serverTime = m_EvtaTroTraderService.GetServerTime();
                this.CalculateSummaryActual(serverTime);
                this.CalculateSummarySimulated(serverTime);
            }
            finally
            {
                m_Info.Positions.ResumeUpdates();
            }
        }

        /// <summary>
        /// Recalculates one edited simulated row with a fresh server time, stores its clone, raises
        /// its row event at the given index and then rebuilds the simulated total.
        /// </summary>
        public void CalculateSimulatedPosition(int index, Position position)
        {
            CalculateSimulatedPosition(index, position, true, m_EvtaTroTraderService.GetServerTime(), false);
        }

        public void CalculatePosition(Position position)
        {
            // No underlying override is passed: 0 fails the positive-value test used downstream,
            // so quotes keep their own underlying price.
            CalculatePosition(position, m_EvtaTroTraderService.GetServerTime());
        }

        private void CalculatePosition(Position position, DateTime runDate)
        {
            CalculatePosition(position, 0, runDate);
        }

        /// <summary>
        /// Single dispatcher used by every path. A finite positive underlyingOverride replaces the
        /// spot for cash offsets and option quotes, and bm, when given, receives the named
        /// benchmarking sections opened below.
        /// </summary>
        public void CalculatePosition(Position position, double underlyingOverride, DateTime runDate, IBenchmarker bm = null)
        {
            // A position with no product is zeroed rather than calculated; totals also skip such
            // positions.
            if (position.Product == string.Empty)
            {
                PositionClearer.SetZerosForPosition(position);
            }
            else
            {
                try
                {
                    // The signed quantity feeds only the option intrinsic value. A bid gives +Qty
                    // and an ask gives -Qty; a side that cannot be converted leaves 0, so such an
                    // option ends up with zero intrinsic. For example, an ask of 5 gives -5 for a
                    // customer and +5 for a dealer.
                    long lngQtySigned = 0;
                    if (position.IsBuySellConvertable() && position.GetBuySellConverted() == BuySell.Bid)
                    {
                        lngQtySigned = position.Qty;
                    }
                    else if (position.IsBuySellConvertable() && position.GetBuySellConverted() == BuySell.Ask)
                    {
                        lngQtySigned = -position.Qty;
                    }

                    // The signed quantity is flipped for dealers, so the same trade carries
                    // opposite signs for dealer and customer views; the intrinsic value inherits
                    // that sign.
                    if (m_Info.PersonType == PersonType.Dealer)
                    {
                        lngQtySigned = (-1) * lngQtySigned;
                    }

                    // A missing position type is treated as cash, and this changes the position
                    // itself, not just this calculation.
                    if (position.PosType == string.Empty)
                    {
                        position.SetCash();
                    }

                    // Forwards share the cash path and get the same fixed greeks; every other type
                    // goes to option pricing with the signed quantity.
                    if (position.IsCash() || position.IsForward())
                    {
                        CalculateCashPosition(position, underlyingOverride, bm);
                    }
                    else
                    {
                        CalculateOptionPosition(position, lngQtySigned, underlyingOverride, runDate, bm);
                    }
                }
                catch (Exception ex)
                {
                    // Both valuation methods catch their own errors, so this mainly covers
                    // failures in the side conversion, SetCash or the type checks before dispatch.
                    PositionClearer.SetZerosForPosition(position);
                    LoggingService.Instance.Log(ex.ToString());
                }
            }
        }

        /// <summary>
        /// Sets cash-style constants in all three sets, then takes offset, P&amp;L and delta from
        /// the open position. P&amp;L and delta are copied unchanged into the platform and today
        /// sets.
        /// </summary>
        private void CalculateCashPosition(Position cashPosition, double underlyingOverride, IBenchmarker bm = null)
        {
            try
            {
                // The empty type check is redundant after CalculatePosition sets cash, but keeps
                // the method correct when called directly.
                if (cashPosition.PosType == string.Empty || cashPosition.IsCash() || cashPosition.IsForward())
                {
                    // The outer benchmarking section wraps both the setup and the valuation, while
                    // the nested sections time each part separately.
                    using (m_EvtaTroTraderService.CreateBenchmarkingSection(bm, "calculateposition_cash"))
                    {
                        int symbolDecimalPlaces;
                        // Dealer figures are negated because the dealer holds the opposite side of
                        // the customer's position.
                        double invert = m_Info.PersonType == PersonType.Dealer ? -1.0 : 1.0;

                        using (m_EvtaTroTraderService.CreateBenchmarkingSection(bm, "setup_cash"))
                        {
                            cashPosition.HasErrors = false;

                            // A negative decimal-place count from the service is treated as
                            // invalid, and the throw is turned into a flagged, zeroed position by
                            // the catch at the end.
                            symbolDecimalPlaces = m_EvtaTroTraderService.GetDecimalPlaces(cashPosition.Symbol);
                            if (symbolDecimalPlaces < 0)
                            {
                                throw new Exception("Invalid decimal places for symbol " + cashPosition.Symbol);
                            }

                            cashPosition.SymbolPriceDecimalPlaces = symbolDecimalPlaces;

                            // "a" marks a bid-side (long) position, valued at the bid; "b" an
                            // ask-side (short) one, valued at the ask; anything else uses the mid.
                            if (cashPosition.IsBuySellConvertable() && cashPosition.GetBuySellConverted() == BuySell.Bid)
                            {
                                cashPosition.OffsetType = "a";
                            }
                            else if (cashPosition.IsBuySellConvertable() && cashPosition.GetBuySellConverted() == BuySell.Ask)
                            {
                                cashPosition.OffsetType = "b";
                            }
                            else
                            {
                                cashPosition.OffsetType = "   ";
                            }

                            // Cash has no tenor or strike, so values left from an earlier option
                            // type on the same row are cleared.
                            cashPosition.Tenor = string.Empty;
                            cashPosition.Strike = 0;

                            // Cash has a delta of one and no other sensitivities, premium or
                            // intrinsic, in all three pricing sets.
                            cashPosition.Delta = 1;
                            cashPosition.Gamma = 0;
                            cashPosition.Theta = 0;
                            cashPosition.Vega = 0;
                            cashPosition.Premium = 0;
                            cashPosition.Intrinsic = 0;

                            cashPosition.DeltaPlatform = 1;
                            cashPosition.GammaPlatform = 0;
                            cashPosition.ThetaPlatform = 0;
                            cashPosition.VegaPlatform = 0;
                            cashPosition.PremiumPlatform = 0;
                            cashPosition.IntrinsicPlatform = 0;

                            cashPosition.DeltaToday = 1;
                            cashPosition.GammaToday = 0;
                            cashPosition.ThetaToday = 0;
                            cashPosition.VegaToday = 0;
                            cashPosition.PremiumToday = 0;
                            cashPosition.IntrinsicToday = 0;
                        }

                        // Valuation needs the open position; the branch below handles the case
                        // where it is missing.
                        if (cashPosition.BTOpenPosition != null)
                        {
                            // An override must be a finite positive price; zero, negative, NaN or
                            // infinity fall back to the open position's own offset.
                            if (!double.IsNaN(underlyingOverride) &&
                                !double.IsInfinity(underlyingOverride) &&
                                underlyingOverride > 0)
                            {
                                cashPosition.Offset = underlyingOverride;
                            }
                            else
                            {
                                cashPosition.Offset = cashPosition.BTOpenPosition.Offset;
                            }

                            using (m_EvtaTroTraderService.CreateBenchmarkingSection(bm, "calculatevalues_cash"))
                            {
                                // Cash P&L and delta are the same across platform, modified and
                                // today, since no option model is involved.
                                cashPosition.ProfitLoss = invert * cashPosition.BTOpenPosition.HypotheticalPnL(cashPosition.Offset);
                                cashPosition.ProfitLossPlatform = cashPosition.ProfitLoss;
                                cashPosition.ProfitLossToday = cashPosition.ProfitLoss;

                                // With an open position, delta comes from its greek data and
                                // replaces the constant 1 set during setup, with the dealer sign
                                // applied.
                                cashPosition.Delta = invert * cashPosition.BTOpenPosition.GreekData(GreekValueTypes.Delta);
                                cashPosition.DeltaPlatform = cashPosition.Delta;
                                cashPosition.DeltaToday = cashPosition.Delta;
                            }
                        }
                        else if (!string.IsNullOrEmpty(cashPosition.Symbol) && !string.IsNullOrEmpty(cashPosition.BuySell))
                        {
                            // The side is stored as text, so it is compared against the enum names
                            // rather than converted.
                            if (cashPosition.BuySell != BuySell.None.ToString() && cashPosition.BuySell != BuySell.Undefined.ToString())
                            {
                                // Raised only for a real buy or sell with no open position; the
                                // catch below then zeroes and logs the position.
                                throw new NullReferenceException("BTOpenPosition is null");
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure leaves the position flagged and all scenario figures zeroed, so
                // totals never pick up partial values.
                cashPosition.HasErrors = true;

                PositionClearer.SetAllZerosForScenarioPosition(cashPosition);
                // The log line carries the order number and symbol ahead of the full exception
                // text so a failing row can be found.
                string errorMsg = "error: ";
                errorMsg += cashPosition != null ? "Risk Manager_CalculateCashPosition_OrderNo. " + cashPosition.OrderNumber.ToString() + " (" + cashPosition.Symbol + ") :" + ex.ToString() : ex.ToString();
                LoggingService.Instance.Log(errorMsg);
            }
        }

        /// <summary>
        /// Runs in stages: checks, a platform quote and its figures, copies into the modified set,
        /// optional repricing from header settings, intrinsic values, then today's figures. The
        /// platform, modified and today stages each have their own try, so a failure there zeroes
        /// only that stage's set; anything else reaches the outer catch, which zeroes every set.
        /// </summary>
        private void CalculateOptionPosition(Position optionPosition, long lngQtySigned, double underlyingOverride, DateTime runDate, IBenchmarker bm = null)
        {
            try
            {
                // Guards direct callers, since CalculatePosition already sends cash and forwards
                // elsewhere.
                if (optionPosition.IsCash() || optionPosition.IsForward())
                    return;

                double strike = optionPosition.Strike;
                // Expiry and strike are read once and reused for the quote, the settings lookups
                // and the logs.
                DateTime expDate = optionPosition.Expiry;

                // Expired options or a zero strike are flagged with errors and left with whatever
                // figures they already held; nothing is zeroed.
                if (expDate < DateTime.UtcNow.Date || strike == 0)
                {
                    optionPosition.HasErrors = true;
                    return;
                }

                using (m_EvtaTroTraderService.CreateBenchmarkingSection(bm, "calculateposition_option"))
                {
                    // The platform quote stays null only if setup throws before GetQuote, and in
                    // that case the outer catch handles the position.
                    IOptionQuote platformOptionQuote = null;
                    IOptionQuote todayOptionQuote;

                    PosTypes posType = optionPosition.GetPosTypeConverted();
                    string symbol = optionPosition.Symbol;

                    int symbolDecimalPlaces;

                    DateTime calcDate;

                    IBTOpenPosition openPosition;

                    #region setup (symbol info, position params, quotes for platform calcs)

                    using (m_EvtaTroTraderService.CreateBenchmarkingSection(bm, "setup_option"))
                    {
                        optionPosition.HasErrors = false;

                        // A header date in the past is ignored and the run time is used; a future
                        // header date keeps the run's time of day, e.g. header 2nd at run 10:30 on
                        // the 1st gives the 2nd at 10:30.
                        if (m_Info.HeaderDate.Date < runDate.Date)
                        {
                            calcDate = runDate;
                        }
                        else
                        {
                            calcDate = m_Info.HeaderDate.Date + runDate.TimeOfDay;
                        }

                        // Same side-to-offset mapping as the cash path. CalculateOffset and the
                        // intrinsic stage both branch on it.
                        if (optionPosition.IsBuySellConvertable() && optionPosition.GetBuySellConverted() == BuySell.Bid)
                        {
                            optionPosition.OffsetType = "a";
                        }
                        else if (optionPosition.IsBuySellConvertable() && optionPosition.GetBuySellConverted() == BuySell.Ask)
                        {
                            optionPosition.OffsetType = "b";
                        }
                        else
                        {
                            optionPosition.OffsetType = "   ";
                        }

                        // A null open position can still pass the check below; then offsets and
                        // intrinsics are calculated, but the greeks, premium and P&L are not
                        // recomputed.
                        openPosition = optionPosition.BTOpenPosition;

                        // A missing open position is tolerated only when there is no symbol, no
                        // side, or the side is None or Undefined; a real buy or sell without one
                        // is an error.
                        if (openPosition == null && !string.IsNullOrEmpty(symbol) && !string.IsNullOrEmpty(optionPosition.BuySell))
                        {
                            if (optionPosition.BuySell != BuySell.None.ToString() && optionPosition.BuySell != BuySell.Undefined.ToString())
                            {
                                throw new Exception("BTOpenPosition is null");
                            }
                        }

                        using (m_EvtaTroTraderService.CreateBenchmarkingSection(bm, "horizonoptionquote_platform"))
                        {
                            using (m_EvtaTroTraderService.CreateBenchmarkingSection(bm, "createplatformoptionquote"))
                            {
                                // The platform quote is built for calcDate, so a future header
                                // date prices the option as of that date.
                                platformOptionQuote = OptionQuoteHelper.GetQuote(strike, posType, symbol, expDate, m_EvtaTroTraderService, calcDate);
                            }

                            // A finite positive override replaces the quote's underlying. After
                            // that the quote is dated to calcDate and the header volatility is
                            // applied as a fraction (2 becomes 0.02). It also uses the aggregated
                            // mid feed, including out-of-range volatilities, and is set to throw
                            // when data is missing. Missing data then surfaces as an exception in
                            // the pricing stages below.
                            if (!double.IsNaN(underlyingOverride) &&
                                !double.IsInfinity(underlyingOverride) &&
                                underlyingOverride > 0)
                            {
                                ((COptionQuote)platformOptionQuote).OverrideUnderlyingValue = underlyingOverride;
                            }


                            ((COptionQuote)platformOptionQuote).OverrideDateOfOption = calcDate;
                            ((COptionQuote)platformOptionQuote).ATMVolatilityAdjustment = m_Info.HeaderVolatility / 100;
                            ((COptionQuote)platformOptionQuote).OverrideAggregateFeedType = AggregateFeedType.MidMultiOffice;
                            ((COptionQuote)platformOptionQuote).NoDataBehavior = NoDataHandlingMode.Exception;

                            ((COptionQuote)platformOptionQuote).AggregateFeedIncludeOutOfRangeVols = true;
                        }

                        // Decimal places are looked up after the quote is built. A negative value
                        // throws into the outer catch, which zeroes all three sets.
                        symbolDecimalPlaces = m_EvtaTroTraderService.GetDecimalPlaces(symbol);
                        if (symbolDecimalPlaces < 0)
                        {
                            throw new Exception("Invalid decimal places for symbol " + symbol);
                        }

                        optionPosition.SymbolPriceDecimalPlaces = symbolDecimalPlaces;

                        // Strike precision depends on both symbol and expiry, so the same symbol
                        // can carry different precision per expiry.
                        int strikeDecimalPlaces = m_EvtaTroTraderService.FinancialDataFormats.GetStrikeDecimalPlaces(symbol, expDate);
                        if (strikeDecimalPlaces < 0)
                        {
                            // Only the "0" entry of the option feeds is checked; any other content
                            // falls through to the platform-only figures, so the modified quote is
                            // built only when a client-specific offer exists.
                            throw new Exception("Invalid strike decimal places for symbol " + symbol + " and expiry " + expDate);
                        }

                        // The stored precision is written back to the position along with the
                        // symbol price precision.
                        optionPosition.SymbolStrikeDecimalPlaces = strikeDecimalPlaces;

                        // The fill price is rounded in place on the position to the symbol's
                        // precision; for example, 1.234567 with 4 places becomes 1.2346.
                        optionPosition.FilledPrice = Math.Round(optionPosition.FilledPrice, symbolDecimalPlaces);

                    }
                    #endregion

                    // platform calcs

                    double offsetPlatform = 0;

                    // Platform stage: the offset comes from the quote's side price, and the
                    // figures come only when an open position exists. Without one, the platform
                    // figures keep their earlier values.
                    try
                    {
                        using (m_EvtaTroTraderService.CreateBenchmarkingSection(bm, "calculatehorizonoffset_option_platform"))
                        {
                            offsetPlatform = CalculateOffset(optionPosition, platformOptionQuote, symbolDecimalPlaces);
                        }

                        if (openPosition != null)
                        {
                            using (m_EvtaTroTraderService.CreateBenchmarkingSection(bm, "calculatehorizonvalues_option_platform"))
                            {
                                CalculateOptionValues(CalculationType.Platform, optionPosition, platformOptionQuote, openPosition, offsetPlatform);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // A platform failure zeroes only platform figures; the modified and today
                        // stages still run and may overwrite their own sets.
                        optionPosition.HasErrors = true;

                        // Only the platform set is cleared here, and offsetPlatform stays at its
                        // initial 0 if CalculateOffset was what threw.
                        PositionClearer.SetPlatformZerosForScenarioPosition(optionPosition);

                        LogOptionPositionError(optionPosition, underlyingOverride, ex);
                    }

                    // Without a client-specific feed, the "today" quote is the platform quote
                    // itself, so the later date override on it also changes the platform quote
                    // object.
                    todayOptionQuote = platformOptionQuote;

                    // The plain (modified) figures start as copies of the platform figures; the
                    // modified branch below overwrites them only when pricing is active for the
                    // selected symbol and tenor month.
                    optionPosition.Offset = offsetPlatform;

                    // If the platform stage failed, these copies carry its zeroed values into the
                    // modified set, and Offset becomes 0.
                    optionPosition.Delta = optionPosition.DeltaPlatform;
                    optionPosition.Gamma = optionPosition.GammaPlatform;
                    optionPosition.Theta = optionPosition.ThetaPlatform;
                    optionPosition.Vega = optionPosition.VegaPlatform;
                    optionPosition.Premium = optionPosition.PremiumPlatform;
                    optionPosition.ProfitLoss = optionPosition.ProfitLossPlatform;

                    // Modified settings apply only while pricing is active, for the header symbol,
                    // and for expiries in the same calendar month as the selected tenor; the year
                    // is not compared.
                    if (isPricingActive && symbol == m_Info.SelectedHeaderSymbol.Symbol && expDate.Month == ((LookUpEditItem<DateTime>)m_Info.SelectedHeaderTenor).Value.Month)
                    {

                        // Contains compares elements with Equals, so only a string element "0"
                        // matches; a null list or any other content skips the modified repricing.
                        ArrayList allFeeds= m_EvtaTroTraderService.BestPriceOptionFeeds(symbol);
                        // Check here, if we have an offer specific to the client, then use that, otherwise, we calculate it normally
                        if (allFeeds != null && allFeeds.Contains("0"))
                        {


                            // The modified pricing object starts from the live prices for the
                            // symbol. The settings built below all hold it by reference, so the
                            // quote later built from it sees the header's values.
                            ICompanyPrices compPricesModified;
                            using (m_EvtaTroTraderService.CreateBenchmarkingSection(bm, "getmodifiedsettings"))
                            {
                                // find settings
                                IPricesSettingsService _settings = m_EvtaTroTraderService.GetPricesSettingsService(symbol, expDate);

                                IMelneVioRemote2 _melneVioRemote = m_EvtaTroTraderService.GetPricesRemote();
                                // A new remote-backed price container is created here, not taken
                                // from a cache, so the edits below do not touch the shared
                                // current-price object.
                                compPricesModified = new CCompanyPrices(ref _melneVioRemote, false);
                                compPricesModified.Prices.Symbol = symbol;


                                // The live price data is taken from the current-price object for
                                // the symbol, so the modified quote starts from the market state
                                // at the moment of the call.
                                compPricesModified.Prices = m_EvtaTroTraderService.GetCurrentPrice(symbol).Prices; 


                                ICompanySettings compSetModified = new CCompanySettings(ref compPricesModified);

                                ICompanySettingsCollection compSettModifiedColl = new CCompanySettingsCollection(ref compPricesModified);

                                IPricesSettings priceSetModified = new CPricesSettings(ref compPricesModified);


                                // The expiry is set before the settings are added and written,
                                // since every following get_PricesSettings call looks them up by
                                // expDate.
                                priceSetModified.ExpirationDate = expDate;

                                compSetModified.Add(priceSetModified);

                                // set values
                                compSetModified.get_PricesSettings(expDate).set_SettingsData(SettingValueTypes.DomesticInterest, m_Info.ModifiedSettings.DomesticInterest);
                                // Interest, crux, strike increment, spread, slopes and curves all
                                // come from the header's modified settings, not from the stored
                                // ones.
                                compSetModified.get_PricesSettings(expDate).set_SettingsData(SettingValueTypes.ForeignInterest, m_Info.ModifiedSettings.ForeignInterest);
                                compSetModified.get_PricesSettings(expDate).set_SettingsData(SettingValueTypes.Crux, m_Info.ModifiedSettings.Crux);
                                compSetModified.get_PricesSettings(expDate).set_SettingsData(SettingValueTypes.StrikeIncrement, m_Info.ModifiedSettings.StrikeIncrement);
                                compSetModified.get_PricesSettings(expDate).set_SettingsData(SettingValueTypes.Spread, m_Info.ModifiedSettings.Spread);
                                compSetModified.get_PricesSettings(expDate).set_SettingsData(SettingValueTypes.SlopeLower, m_Info.ModifiedSettings.SlopeLower);
                                compSetModified.get_PricesSettings(expDate).set_SettingsData(SettingValueTypes.SlopeUpper, m_Info.ModifiedSettings.SlopeUpper);
                                compSetModified.get_PricesSettings(expDate).set_SettingsData(SettingValueTypes.CurveLower, m_Info.ModifiedSettings.CurveLower);
                                compSetModified.get_PricesSettings(expDate).set_SettingsData(SettingValueTypes.CurveUpper, m_Info.ModifiedSettings.CurveUpper);
                                // The minimum spread is the one exception among these values: it
                                // comes from the stored settings service for this symbol and
                                // expiry.
                                compSetModified.get_PricesSettings(expDate).set_SettingsData(SettingValueTypes.SpreadMin, _settings.GetMinimumSpread());
                                // The header volatility is entered in percent and added as a
                                // fraction, e.g. a header value of 1.5 adds 0.015 to the
                                // at-the-money setting.
                                compSetModified.get_PricesSettings(expDate).set_SettingsData(SettingValueTypes.AtTheMoney, m_Info.ModifiedSettings.AtTheMoney + (m_Info.HeaderVolatility / 100));
                                // The general slope is forced to zero; only the lower and upper
                                // slopes from the header shape the curve.
                                compSetModified.get_PricesSettings(expDate).set_SettingsData(SettingValueTypes.Slope, 0);
                                // After every value has been written, the expiration date is reset
                                // to the one the stored settings service reports.
                                compSetModified.get_PricesSettings(expDate).ExpirationDate = _settings.GetExpirationDate();


                                // The collection's first entry is replaced by the freshly built
                                // settings, so the modified quote prices from the header's
                                // interest, volatility and curve inputs rather than the stored
                                // company settings.
                                compSettModifiedColl.Remove(0);
                                compSettModifiedColl.Add(compSetModified);
                                compPricesModified.SettingsModels = compSettModifiedColl;
                            }

                            using (m_EvtaTroTraderService.CreateBenchmarkingSection(bm, "horizonoptionquote_modifiedsettings"))
                            {


                                // Any option that is not a call is priced as a put here.
                                if (optionPosition.IsCall())
                                {
                                    todayOptionQuote = m_EvtaTroTraderService.GetOptionQuote(ref compPricesModified, expDate, fxbOptionType.Call, strike);
                                }
                                else
                                {
                                    todayOptionQuote = m_EvtaTroTraderService.GetOptionQuote(ref compPricesModified, expDate, fxbOptionType.Put, strike);
                                }
                                ((COptionQuote)todayOptionQuote).SetOverrideFeeds("0");
                                ((COptionQuote)todayOptionQuote).NoDataBehavior = NoDataHandlingMode.Exception;
                                // The same override rules as the platform quote apply, and the
                                // quote is dated to calcDate. The feed is restricted to the "0"
                                // entry tested above, and missing data throws.
                                if (!double.IsNaN(underlyingOverride) &&
                                    !double.IsInfinity(underlyingOverride) &&
                                    underlyingOverride > 0)
                                {
                                    ((COptionQuote)todayOptionQuote).OverrideUnderlyingValue = underlyingOverride;
                                }

                                ((COptionQuote)todayOptionQuote).OverrideDateOfOption = calcDate;
                            }



                            // Errors while building the settings or the quote above happen outside
                            // this try and reach the outer catch, which zeroes every set. Only
                            // offset and valuation failures are contained here.
                            try
                            {

                                using (m_EvtaTroTraderService.CreateBenchmarkingSection(bm, "calculatehorizonoffset_option_modified"))
                                {
                                    // The modified offset replaces the platform offset copied
                                    // earlier, so Offset on the position reflects the
                                    // header-driven quote.
                                    optionPosition.Offset = CalculateOffset(optionPosition, todayOptionQuote, symbolDecimalPlaces);
                                }

                                if (openPosition != null)
                                {
                                    using (m_EvtaTroTraderService.CreateBenchmarkingSection(bm, "calculatehorizonvalues_option_modified"))
                                    {
                                        CalculateOptionValues(CalculationType.Modified, optionPosition, todayOptionQuote, openPosition, optionPosition.Offset);
                                    }
                                }

                            }
                            catch (Exception ex)
                            {
                                // After this the today stage still runs, and todayOptionQuote by
                                // then refers to the modified quote, so today's figures derive
                                // from header settings.
                                optionPosition.HasErrors = true;

                                PositionClearer.SetZerosForScenarioPosition(optionPosition);

                                LogOptionPositionError(optionPosition, underlyingOverride, ex);
                            }
                        }
                    }

                    // This stage has no try of its own, so a failure reading a quote's intrinsic
                    // value reaches the outer catch and zeroes all sets.
                    using (m_EvtaTroTraderService.CreateBenchmarkingSection(bm, "horizonintrinsicvalues_option"))
                    {
                        // A position that is neither "a" nor "b" keeps both unit values at 0, so
                        // its intrinsic values are zero.
                        double unitIntrinsic = 0;
                        double unitIntrinsicPlatform = 0;

                        if (optionPosition.OffsetType == "a")
                        {
                            // long - the bid of the modified quote
                            unitIntrinsic = todayOptionQuote.SpotIntrinsicValue(PriceValueTypes.Bid);

                            // long - the bid of the platform quote
                            unitIntrinsicPlatform = platformOptionQuote.SpotIntrinsicValue(PriceValueTypes.Bid);
                        }
                        else if (optionPosition.OffsetType == "b")
                        {
                            // short - the ask of the modified quote
                            unitIntrinsic = todayOptionQuote.SpotIntrinsicValue(PriceValueTypes.Ask);

                            // short - the ask of the platform quote
                            unitIntrinsicPlatform = platformOptionQuote.SpotIntrinsicValue(PriceValueTypes.Ask);
                        }

                        // Both use calcDate for the currency conversion. When no modified quote
                        // was built, the two quotes are the same object and the two values match.
                        optionPosition.Intrinsic = CalculateIntrinsicValue(symbol, optionPosition.ContractSize, lngQtySigned, calcDate, unitIntrinsic);
                        optionPosition.IntrinsicPlatform = CalculateIntrinsicValue(symbol, optionPosition.ContractSize, lngQtySigned, calcDate, unitIntrinsicPlatform);
                    }

                    // When the header date is today or earlier, calcDate equals the server run
                    // time and today's figures equal the modified ones; otherwise the quote is
                    // re-dated to runDate and revalued.
                    if (calcDate == runDate)
                    {
                        // The copy includes intrinsic, so the today set matches the modified set
                        // in every figure, including after a modified-stage failure.
                        optionPosition.DeltaToday = optionPosition.Delta;
                        optionPosition.GammaToday = optionPosition.Gamma;
                        optionPosition.ThetaToday = optionPosition.Theta;
                        optionPosition.VegaToday = optionPosition.Vega;
                        optionPosition.PremiumToday = optionPosition.Premium;
                        optionPosition.ProfitLossToday = optionPosition.ProfitLoss;
                        optionPosition.IntrinsicToday = optionPosition.Intrinsic;
                    }
                    else
                    {
                        ((COptionQuote)todayOptionQuote).OverrideDateOfOption = runDate;
                        // Today stage: the quote, now dated to the server run time, is repriced,
                        // and the figures go only to the today set.
                        try
                        {
                            double offsetToday = 0;
                            using (m_EvtaTroTraderService.CreateBenchmarkingSection(bm, "calculatetodayoffset_option"))
                            {
                                // Today's offset is used only to value the today figures; it is
                                // not stored on the position.
                                offsetToday = CalculateOffset(optionPosition, todayOptionQuote, symbolDecimalPlaces);
                            }

                            if (openPosition != null)
                            {
                                using (m_EvtaTroTraderService.CreateBenchmarkingSection(bm, "calculatetodayvalues_option"))
                                {
                                    CalculateOptionValues(CalculationType.Today, optionPosition, todayOptionQuote, openPosition, offsetToday);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // Only the today set is zeroed; the platform and modified figures stay
                            // as computed.
                            optionPosition.HasErrors = true;

                            PositionClearer.SetTodayZerosForScenarioPosition(optionPosition);

                            LogOptionPositionError(optionPosition, underlyingOverride, ex);
                        }

                        // Today's intrinsic is converted at the rate for runDate, not calcDate, in
                        // line with the quote's new date.
                        using (m_EvtaTroTraderService.CreateBenchmarkingSection(bm, "todayintrinsicvalue_option"))
                        {
                            double unitIntrinsicToday = 0;

                            if (optionPosition.OffsetType == "a")
                            {
                                // long - the bid of today's quote
                                unitIntrinsicToday = todayOptionQuote.SpotIntrinsicValue(PriceValueTypes.Bid);
                            }
                            else if (optionPosition.OffsetType == "b")
                            {
                                // short - the ask of today's quote
                                unitIntrinsicToday = todayOptionQuote.SpotIntrinsicValue(PriceValueTypes.Ask);
                            }

                            optionPosition.IntrinsicToday = CalculateIntrinsicValue(symbol, optionPosition.ContractSize, lngQtySigned, runDate, unitIntrinsicToday);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Reached by setup errors, errors while building the modified quote and intrinsic
                // lookup errors. Every figure set is zeroed so no partial values reach the totals.
                optionPosition.HasErrors = true;

                PositionClearer.SetAllZerosForScenarioPosition(optionPosition);

                LogOptionPositionError(optionPosition, underlyingOverride, ex);
            }
        }

        /// <summary>
        /// Returns the bid for "a", the ask for "b", otherwise the mid, e.g. bid 0.010 and ask
        /// 0.014 give 0.012. Negative prices are clamped to zero first.
        /// </summary>
        private static double CalculateOffset(Position optionPosition, IOptionQuote quote, int decimalPlaces)
        {
            double bidPrice = 0;
            double askPrice = 0;

            // Both sides are fetched before the side is chosen, so a pricing failure on either
            // side throws even when only the other side would be used.
            askPrice = GetPriceForOption(quote, PriceValueTypes.Ask);
            bidPrice = GetPriceForOption(quote, PriceValueTypes.Bid);

            if (optionPosition.OffsetType == "a")
            {
                return bidPrice;
            }
            else if (optionPosition.OffsetType == "b")
            {
                return askPrice;
            }
            else
            {
                return (bidPrice + askPrice) / 2;
            }
        }

        /// <summary>
        /// Computes all six figures with the dealer sign and writes them into just the set chosen
        /// by calcType; a null open position leaves every set untouched.
        /// </summary>
        private void CalculateOptionValues(CalculationType calcType, Position optionPosition, IOptionQuote quote, IBTOpenPosition openPosition, double offset)
        {
            // The inner null check lets callers pass a null open position without guarding;
            // nothing is written in that case.
            if (openPosition != null)
            {
                // Dealers get every figure negated, including premium and P&L; for example, a P&L
                // of 500 becomes -500.
                double invert = m_Info.PersonType == PersonType.Dealer ? -1.0 : 1.0;

                // The greeks are read from the given quote through the open position, while
                // premium and P&L are valued at the supplied offset. Each scenario's quote and
                // offset therefore stay paired.
                double delta = invert * openPosition.HypotheticalGreekData(GreekValueTypes.Delta, quote);
                double gamma = invert * openPosition.HypotheticalGreekData(GreekValueTypes.Gamma, quote);
                double theta = invert * openPosition.HypotheticalGreekData(GreekValueTypes.Theta, quote);
                double vega = invert * openPosition.HypotheticalGreekData(GreekValueTypes.Vega, quote);
                double premium = invert * openPosition.HypotheticalValue(offset);
                double pnl = invert * openPosition.HypotheticalPnL(offset);

                switch (calcType)
                {
                    case CalculationType.Platform:
                        optionPosition.DeltaPlatform = delta;
                        optionPosition.GammaPlatform = gamma;
                        optionPosition.ThetaPlatform = theta;
                        optionPosition.VegaPlatform = vega;
                        optionPosition.PremiumPlatform = premium;
                        optionPosition.ProfitLossPlatform = pnl;
                        break;

                    case CalculationType.Modified:
                        optionPosition.Delta = delta;
                        optionPosition.Gamma = gamma;
                        optionPosition.Theta = theta;
                        optionPosition.Vega = vega;
                        optionPosition.Premium = premium;
                        optionPosition.ProfitLoss = pnl;
                        break;

                    case CalculationType.Today:
                        optionPosition.DeltaToday = delta;
                        optionPosition.GammaToday = gamma;
                        optionPosition.ThetaToday = theta;
                        optionPosition.VegaToday = vega;
                        optionPosition.PremiumToday = premium;
                        optionPosition.ProfitLossToday = pnl;
                        break;
                }
            }
        }

        /// <summary>
        /// For "a" positions the quote side is swapped to ask, the opposite of the side
        /// CalculateOffset uses for valuation.
        /// </summary>
        private static void LogDetailedCalcData(Position optionPosition, IOptionQuote quote, CalculationType calcType)
        {
            PriceValueTypes quoteType = PriceValueTypes.Bid;
            PriceValueTypes otherType = PriceValueTypes.Ask;

            if (optionPosition.OffsetType == "a")
            {
                quoteType = PriceValueTypes.Ask;
                otherType = PriceValueTypes.Bid;
            }

            double Delta = 0;
            double Gamma = 0;
            double Theta = 0;
            double Vega = 0;
            double PremiumAmt = 0;

            switch (calcType)
            {
                case CalculationType.Platform:
                    Delta = optionPosition.DeltaPlatform;
                    Gamma = optionPosition.GammaPlatform;
                    Theta = optionPosition.ThetaPlatform;
                    Vega = optionPosition.VegaPlatform;
                    PremiumAmt = optionPosition.PremiumPlatform;
                    break;

                case CalculationType.Modified:
                    Delta = optionPosition.Delta;
                    Gamma = optionPosition.Gamma;
                    Theta = optionPosition.Theta;
                    Vega = optionPosition.Vega;
                    PremiumAmt = optionPosition.Premium;
                    break;

                case CalculationType.Today:
                    Delta = optionPosition.DeltaToday;
                    Gamma = optionPosition.GammaToday;
                    Theta = optionPosition.ThetaToday;
                    Vega = optionPosition.VegaToday;
                    PremiumAmt = optionPosition.PremiumToday;
                    break;
            }


            LoggingService.Instance.Log(string.Format("Risk Manager_CalculateOptionPosition: {0},{1},{2},{3},{4},{5},{6},{7},{8},{9},{10},{11},{12},{13},{14},{15},{16},{17},{18},{19}",
                optionPosition.OrderNumber, optionPosition.Symbol,
                optionPosition.GetPosTypeConverted().ToString().ToLower(), optionPosition.Strike, optionPosition.Expiry,
                optionPosition.Qty, calcType.ToString(),
                // underlyingValue
                quote.UnderlyingValue(quoteType), ((COptionQuote)quote).VolatilityUsed(quoteType), ((COptionQuote)quote).AuditDepth(quoteType),
                quote.GreekDataRaw(GreekValueTypes.Delta, quoteType), Delta,
                quote.GreekDataRaw(GreekValueTypes.Gamma, quoteType), Gamma,
                quote.GreekDataRaw(GreekValueTypes.Theta, quoteType), Theta,
                quote.GreekDataRaw(GreekValueTypes.Vega, quoteType), Vega,
                quote.PriceDataUnrounded(otherType), PremiumAmt));
        }

        private static void LogOptionPositionError(Position optionPosition, double underlyingOverride, Exception ex)
        {
            // The option details are added only for a non-null position; otherwise the message is
            // just the prefix and the exception.
            string errorMsg = "error: ";
            if (optionPosition != null)
            {
                // The underlying part appears only for a positive override; for example, 1.1 adds
                // ", underlying 1.1", and 0 adds nothing.
                errorMsg += string.Format("Risk Manager_CalculateOptionPosition_OrderNo. {0} ({1} {2}, strike {3}, expiry {4}, qty {5}{6}): ",


                    optionPosition.OrderNumber, optionPosition.Symbol, optionPosition.GetPosTypeConverted().ToString().ToLower(),
                      optionPosition.Strike, optionPosition.Expiry,
                                    optionPosition.Qty,
                                    underlyingOverride > 0 ? ", underlying " + underlyingOverride : "");
            }

            errorMsg += ex.ToString();
            LoggingService.Instance.Log(errorMsg);
        }

        /// <summary>
        /// Any pricing failure is rethrown with the side and option date, keeping the original as
        /// inner exception.
        /// </summary>
        private static double GetPriceForOption(IOptionQuote optionQuote, PriceValueTypes priceType)
        {
            try
            {
                // The unrounded price is used, so valuation does not depend on display precision.
                double price = optionQuote.PriceDataUnrounded(priceType);
                // Math.Max(0, NaN) returns NaN, so a NaN price passes through unclamped, while a
                // negative price becomes 0.
                return Math.Max(0, price);
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("Could not get {0} price for option (target date {1})", priceType.ToString().ToLower(), optionQuote.DateOfOption), ex);
            }
        }

        /// <summary>
        /// A zero or negative unit intrinsic gives zero without a conversion lookup, e.g. qty 2,
        /// unit 0.01, rate 1.1, contract size 100000 gives 2200.
        /// </summary>
        private double CalculateIntrinsicValue(string symbol, double contractSize, long signedQty, DateTime requestDate, double unitIntrinsicValue)
        {
            // The result keeps the sign of signedQty, so short or dealer-flipped quantities give
            // negative intrinsic values.
            double intrinsicValue = 0;
            if (unitIntrinsicValue > 0)
            {
                // The conversion rate to the base currency is fetched for the given date, which is
                // calcDate or runDate depending on the caller.
                double exchRate = m_EvtaTroTraderService.GetConversionLast(symbol, m_EvtaTroTraderService.BaseCurrency, requestDate);
                intrinsicValue = signedQty * unitIntrinsicValue * exchRate * contractSize;
            }

            return intrinsicValue;
        }

        /// <summary>
        /// The total is zeroed first, so repeated calls never accumulate across runs.
        /// </summary>
        private static void CalculateTotal(Position total, Position[] positions)
        {
            // Both flags request the full clear, including the platform and today sets, before any
            // row is added.
            PositionClearer.SetZerosForTotalPosition(total, true, true);

            // Every row in the list is summed, including simulated rows that CalculateSimulated
            // skipped, with whatever figures they already hold.
            for (int i = 0; i < positions.Length; i++)
            {
                AddPositionValues(total, positions[i]);
            }
        }

        /// <summary>
        /// Positions with no product add nothing and never flag the total; one erroring position
        /// marks the whole total as having errors.
        /// </summary>
        internal static void AddPositionValues(Position total, Position position)
        {
            if (!string.IsNullOrEmpty(position.Product))
            {
                if (position.HasErrors)
                {
                    total.HasErrors = true;
                }

                // All three figure sets are accumulated side by side, so platform, modified and
                // today totals stay in step with the rows.
                total.Delta += position.Delta;
                total.Gamma += position.Gamma;
                total.Theta += position.Theta;
                total.Vega += position.Vega;
                total.Premium += position.Premium;
                total.Intrinsic += position.Intrinsic;
                total.ProfitLoss += position.ProfitLoss;
                // Qty is added as stored, without the side sign used for lngQtySigned, so a buy of
                // 5 and a sell of 3 sum to 8 rather than netting to 2.
                total.Qty += position.Qty;

                total.DeltaPlatform += position.DeltaPlatform;
                total.GammaPlatform += position.GammaPlatform;
                total.ThetaPlatform += position.ThetaPlatform;
                total.VegaPlatform += position.VegaPlatform;
                total.PremiumPlatform += position.PremiumPlatform;
                total.IntrinsicPlatform += position.IntrinsicPlatform;
                total.ProfitLossPlatform += position.ProfitLossPlatform;

                total.DeltaToday += position.DeltaToday;
                total.GammaToday += position.GammaToday;
                total.ThetaToday += position.ThetaToday;
                total.VegaToday += position.VegaToday;
                total.PremiumToday += position.PremiumToday;
                total.IntrinsicToday += position.IntrinsicToday;
                total.ProfitLossToday += position.ProfitLossToday;
            }
        }

        /// <summary>
        /// Maps a header-symbol index to its filter; the flag tells the provider whether the filter
        /// is for a summary pass.
        /// </summary>
        private ISymbolFilter GetFilterFor(int symbolIndex, bool isSummaryCalculation)
        {
            // symbolIndex must be a valid index into HeaderSymbols; the summary loops pass only
            // inner indexes.
            SymbolData symbolData = m_Info.HeaderSymbols[symbolIndex];
            return m_Info.CreateSymbolFilterFor(symbolData, isSummaryCalculation);
        }

        private void CalculateActual(DateTime runDate, bool forPricing)
        {
            for (int i = 0; i < m_Info.Positions.Actual.Length; i++)
            {
                var position = m_Info.Positions.Actual[i];
                // Every actual row is recalculated with the run's shared server time and no
                // underlying override.
                CalculatePosition(position, runDate);

                if (!forPricing)
                {
                    InvokePositionCalculated(position, PositionType.Actual, i, false);
                }
            }

            // The total is rebuilt after the loop, so it sums the freshly calculated rows.
            CalculateTotal(m_Info.Positions.ActualTotal, m_Info.Positions.Actual);
            InvokeTotalCalculated(m_Info.Positions.ActualTotal, PositionType.Actual, forPricing);
        }

        private void CalculateSimulated(DateTime runDate, bool forPricing)
        {
            for (int i = 0; i < m_Info.Positions.Simulated.Length; i++)
            {
                var position = m_Info.Positions.Simulated[i];
                // Simulated rows whose type cannot be converted yet are skipped, but still count
                // in the total over the whole list.
                if (position.IsPosTypeConvertable())
                {
                    // Totals are turned off per row, so the simulated total is built once after
                    // the loop rather than once for every row.
                    CalculateSimulatedPosition(i, position, false, runDate, forPricing);
                }
            }

            CalculateSimulatedTotals(forPricing);
        }

        /// <summary>
        /// Builds the open position first, since CalculatePosition values the row through
        /// BTOpenPosition and would otherwise use a stale or missing one.
        /// </summary>
        private void CalculateSimulatedPosition(int index, Position position, bool calculateTotals, DateTime runDate, bool forPricing)
        {
            SetSimulatedBTOpenPosition(position);
            CalculatePosition(position, runDate);

            // A clone is stored by order number, so later edits to the row do not change the
            // stored copy; a repeated order number replaces the earlier entry.
            m_Info.Positions.AllSimulated[position.OrderNumber] = position.Clone();

            // The clone is stored by order number just before this, for both normal and pricing
            // runs; only the row event depends on forPricing.
            if (!forPricing)
            {
                InvokePositionCalculated(position, PositionType.Simulated, index, false);
            }

            if (calculateTotals)
            {
                CalculateSimulatedTotals(forPricing);
            }
        }

        /// <summary>
        /// Shared by the bulk path and the single-row path, so both publish the simulated total the
        /// same way.
        /// </summary>
        private void CalculateSimulatedTotals(bool forPricing)
        {
            CalculateTotal(m_Info.Positions.SimulatedTotal, m_Info.Positions.Simulated);
            InvokeTotalCalculated(m_Info.Positions.SimulatedTotal, PositionType.Simulated, forPricing);
        }

        private void CalculateSummaryActual(DateTime runDate)
        {
            // These sums collect only symbols whose total quantity is positive and become the
            // grand total at the end.
            long totalQty = 0;
            double totalTheta = 0;
            double totalPremium = 0;
            double totalIntrinsic = 0;
            double totalPnL = 0;

            // index counts only the emitted rows, so it can trail i. With fewer than three header
            // symbols the loop never runs, and a zero total with zero rows is raised.
            int index = 0;

            // ignore first and last symbols - 'All' and 'Mixed' respectively
            for (int i = 1; i < m_Info.HeaderSymbols.Length - 1; i++)
            {
                // Each header symbol gets its own summary filter, and filtering replaces the
                // Actual list before the inner loop reads it.
                ISymbolFilter filter = GetFilterFor(i, true);
                // Filtering replaces the Actual list with only this symbol's positions, so the
                // total below covers a single symbol.
                m_Filterer.FilterActual(filter);


                // The same total object is reused for every symbol; CalculateTotal zeroes it each
                // time, so nothing carries over between symbols.
                Position actualTotal = m_Info.Positions.ActualTotal;

                for (int j = 0; j < m_Info.Positions.Actual.Length; j++)
                {
                    var position = m_Info.Positions.Actual[j];
                    // Positions are matched to the symbol by product against the header caption,
                    // not by symbol code.
                    if (position.Product == m_Info.HeaderSymbols[i].Caption)
                    {
                        // Only rows whose product matches the caption are recalculated; any other
                        // rows left by the filter are still summed below with their existing
                        // figures.
                        CalculatePosition(position, runDate);
                    }
                }

                CalculateTotal(actualTotal, m_Info.Positions.Actual);
                // Symbols with zero or net-negative quantity are left out of both the rows and the
                // grand total.
                if (actualTotal.Qty > 0)
                {
                    totalQty += actualTotal.Qty;
                    totalTheta += actualTotal.Theta;
                    totalPremium += actualTotal.Premium;
                    totalIntrinsic += actualTotal.Intrinsic;
                    totalPnL += actualTotal.ProfitLoss;

                    // Each summary row is a new Position carrying only the modified figures, so
                    // the platform and today sets are zero on these rows.
                    var summaryPosition = new Position
                    {
                        Symbol = m_Info.HeaderSymbols[i].Symbol,
                        Qty = actualTotal.Qty,
                        Delta = actualTotal.Delta,
                        Gamma = actualTotal.Gamma,
                        Theta = actualTotal.Theta,
                        Vega = actualTotal.Vega,
                        Premium = actualTotal.Premium,
                        Intrinsic = actualTotal.Intrinsic,
                        ProfitLoss = actualTotal.ProfitLoss
                    };

                    // The row index passed on is the position among emitted rows, not the
                    // header-symbol index.
                    InvokePositionCalculated(summaryPosition, PositionType.Actual, index, true);

                    index++;
                }
            }

            // The grand total carries only quantity, theta, premium, intrinsic and P&L; delta,
            // gamma and vega stay zero.
            var newTotal = new Position
            {
                Qty = totalQty,
                Theta = totalTheta,
                Premium = totalPremium,
                Intrinsic = totalIntrinsic,
                ProfitLoss = totalPnL
            };

            // The grand total replaces the stored actual total, and it is announced with
            // forPricing false.
            m_Info.Positions.ResetActualTotal(newTotal);
            InvokeTotalCalculated(newTotal, PositionType.Actual, false);

            // The row count passed on equals the number of summary rows raised above.
            InvokeSummaryCalculated(index, PositionType.Actual);
        }

        private void CalculateSummarySimulated(DateTime runDate)
        {
            // Mirrors the actual summary over the simulated list, using the same filter, caption
            // matching and positive-quantity rule.
            long totalQty = 0;
            double totalTheta = 0;
            double totalPremium = 0;
            double totalIntrinsic = 0;
            double totalPnL = 0;

            int index = 0;

            // ignore first and last symbols - 'All' and 'Mixed' respectively
            for (int i = 1; i < m_Info.HeaderSymbols.Length - 1; i++)
            {
                // This reference is taken before filtering; CalculateTotal zeroes and refills it
                // for each symbol.
                Position totalSimulated = m_Info.Positions.SimulatedTotal;

                ISymbolFilter filter = GetFilterFor(i, true);
                // The simulated list is replaced by this symbol's positions before the inner loop
                // reads it.
                m_Filterer.FilterSimulated(filter);

                for (int j = 0; j < m_Info.Positions.Simulated.Length; j++)
                {
                    var position = m_Info.Positions.Simulated[j];
                    if (position.Product == m_Info.HeaderSymbols[i].Caption)
                    {
                        // Unlike the bulk simulated path, no open position is rebuilt here; each
                        // matching row is valued through whatever BTOpenPosition it already holds.
                        CalculatePosition(position, runDate);
                    }
                }

                CalculateTotal(totalSimulated, m_Info.Positions.Simulated);
                // Only symbols with a positive summed quantity produce a row and feed the grand
                // total.
                if (totalSimulated.Qty > 0)
                {
                    totalQty += totalSimulated.Qty;
                    totalTheta += totalSimulated.Theta;
                    totalPremium += totalSimulated.Premium;
                    totalIntrinsic += totalSimulated.Intrinsic;
                    totalPnL += totalSimulated.ProfitLoss;

                    var summaryPosition = new Position
                    {
                        Symbol = m_Info.HeaderSymbols[i].Symbol,
                        Qty = totalSimulated.Qty,
                        Delta = totalSimulated.Delta,
                        Gamma = totalSimulated.Gamma,
                        Theta = totalSimulated.Theta,
                        Vega = totalSimulated.Vega,
                        Premium = totalSimulated.Premium,
                        Intrinsic = totalSimulated.Intrinsic,
                        ProfitLoss = totalSimulated.ProfitLoss
                    };

                    InvokePositionCalculated(summaryPosition, PositionType.Simulated, index, true);

                    index++;
                }
            }

            var newTotal = new Position
            {
                Qty = totalQty,
                Theta = totalTheta,
                Premium = totalPremium,
                Intrinsic = totalIntrinsic,
                ProfitLoss = totalPnL
            };

            // Replaces the stored simulated total with the grand total, which carries only
            // quantity, theta, premium, intrinsic and P&L.
            m_Info.Positions.ResetSimulatedTotal(newTotal);
            InvokeTotalCalculated(newTotal, PositionType.Simulated, false);

            InvokeSummaryCalculated(index, PositionType.Simulated);
        }

        private void InvokeSummaryCalculated(int numberOfRows, PositionType positionType)
        {
            // With no subscribers, no args object is created and nothing happens.
            if (SummaryCalculated != null)
            {
                SummaryCalculated(this, new SummaryCalculatedEventArgs(positionType, numberOfRows));
            }
        }

        private void InvokePositionCalculated(Position position, PositionType positionType, int index, bool isSummaryPosition)
        {
            if (PositionCalculated != null)
            {
                // The position object is passed as is, so subscribers see the same live row the
                // calculator mutates.
                PositionCalculated(this, new PositionCalculatedEventArgs(index, position, positionType, isSummaryPosition));
            }
        }

        private void InvokeTotalCalculated(Position total, PositionType positionType, bool forPricing)
        {
            if (TotalCalculated != null)
            {
                TotalCalculated(this, new TotalCalculatedEventArgs(total, positionType, forPricing));
            }
        }

        /// <summary>
        /// The copy gets a fresh open position built from an order derived from the source row. If
        /// no order can be built (no buy or sell side, or a type that is not cash, call or put),
        /// the copy's BTOpenPosition is null.
        /// </summary>
        public Position CopyPosition(Position position)
        {
            return CopyPosition(position, CreateOpenOrderFromPosition(position));
        }

        internal Position CopyPosition(Position position, IOrderOpen openOrder)
        {
            // The clone is made before the open position is attached, so the source row's open
            // position is not shared with the copy.
            Position copiedPosition = position.Clone();
            copiedPosition.BTOpenPosition = CreateBTOpenPosition(position, openOrder);

            return copiedPosition;
        }

        /// <summary>
        /// Returns null for a null order; otherwise it imports the order with the row's order date,
        /// opening rate, contract size and offset, plus the base currency.
        /// </summary>
        private IBTOpenPosition CreateBTOpenPosition(Position position, IOrderOpen newOrder)
        {
            if (newOrder != null)
            {
                IBridgeTrader evtaTroTrader = m_EvtaTroTraderService.BridgeTrader;

                CBTOpenPosition newPosition = new CBTOpenPosition();
                newPosition.ImportOpenOrder(ref newOrder,
                                                                         ref evtaTroTrader,
                                                                         position.OrderDate,
                                                                         position.OpeningExchRate,
                                                                         m_EvtaTroTraderService.BaseCurrency,
                                                                         position.ContractSize,
                                                                         position.Offset);

                // The fill price is set from the row after the import, so it reflects the row's
                // entered price.
                newPosition.Filled = position.FilledPrice;

                return newPosition;
            }

            return null;
        }

        /// <summary>
        /// Rebuilds a simulated row's open position from its current fields. When no order can be
        /// built, the row keeps whatever open position it already had.
        /// </summary>
        private void SetSimulatedBTOpenPosition(Position position)
        {
            var newOrder = CreateOpenOrderFromPosition(position);
            if (newOrder != null)
            {
                // Contract size and opening rate are refreshed from current data on each simulated
                // recalculation.
                position.ContractSize = m_EvtaTroTraderService.GetSAMDataContractSize(position.Product);
                position.OpeningExchRate = m_EvtaTroTraderService.GetConversionLast(position.Symbol, m_EvtaTroTraderService.BaseCurrency, m_EvtaTroTraderService.GetServerTime());

                CBTOpenPosition openPosition;
                try
                {
                    // Failures here are expected while a simulated row is only partly filled in;
                    // an empty open position is used instead.
                    openPosition = CreateBTOpenPosition(position, newOrder) as CBTOpenPosition;

                    // The account number and the processed indicator are set only while required
                    // margin is visible.
                    if (m_Info.RequiredMarginVisible)
                    {
                        openPosition.AccountNumber = m_Info.ActiveCustomer;
                        openPosition.processedind = "2";
                    }
                }
                catch (Exception ex)
                {
                    string errorMsg = "simulated position error (perhaps not all fields have been entered yet?): ";
                    errorMsg += ex.Message;
                    LoggingService.Instance.Log(errorMsg);

                    // The empty fallback lets the valuation run with default open-position values
                    // instead of leaving the row without one.
                    openPosition = new CBTOpenPosition();
                }

                // Only a position's first open position sets its fill price, which is taken from
                // the new offset; later recalculations keep the entered price.
                if (position.BTOpenPosition == null)
                {
                    // The chained assignment writes the same offset into both the open position's
                    // fill and the row's FilledPrice.
                    openPosition.Filled = position.FilledPrice = openPosition.Offset;
                }

                // The new open position replaces any earlier one on every call that builds an
                // order.
                position.BTOpenPosition = openPosition;
            }
        }

        internal IOrderOpen CreateOpenOrderFromPosition(Position position)
        {
            // Returns null for a null row, and also below for a row whose side is neither bid nor
            // ask.
            if (position == null)
            {
                return null;
            }

            // Cash is checked first; a forward is not cash, so it reaches the option branch and
            // yields an order only if it also reports call or put.
            bool isCash = position.IsCash();
            bool isBid = position.IsBuySellConvertable() && position.GetBuySellConverted() == BuySell.Bid;
            bool isAsk = position.IsBuySellConvertable() && position.GetBuySellConverted() == BuySell.Ask;

            if (isBid || isAsk)
            {
                IOrderOpen openOrder = null;
                // With margin shown, the active customer string must parse as a number or this
                // throws.
                long customerNumber = m_Info.RequiredMarginVisible ? long.Parse(m_Info.ActiveCustomer) : position.CustomerNumber;
                var buySell = isBid ? BridgeTraderBuyIndicator.Buy : BridgeTraderBuyIndicator.Sell;

                // Quantity is narrowed to int for the order; values beyond int range do not keep
                // their value.
                if (isCash)
                {
                    // Spot rows become market, day orders at the row's fill price and quantity.
                    openOrder = m_EvtaTroTraderService.OrderBuilder.GetOpenSpotOrder(
                        buySell,
                        BridgeTraderOrderType.Market,
                        BridgeTraderTimeInForce.Day,
                        position.Symbol,
                        position.FilledPrice,
                        (int)position.Qty,
                        customerNumber);
                }
                else
                {
                    bool isCall = position.IsCall();
                    bool isPut = position.IsPut();

                    // Positions that are neither cash, call nor put yield no order, so no open
                    // position is created for them.
                    if (isCall || isPut)
                    {
                        var optionType = isCall ? BridgeTraderOptionType.Call : BridgeTraderOptionType.Put;
                        // Option rows become market, day orders carrying strike, type and expiry,
                        // with no hedge.
                        openOrder = m_EvtaTroTraderService.OrderBuilder.GetOpenOptionOrder(
                            buySell,
                            BridgeTraderOrderType.Market,
                            BridgeTraderTimeInForce.Day,
                            position.Symbol,
                            position.FilledPrice,
                            (int)position.Qty,
                            customerNumber,
                            position.Strike,
                            optionType,
                            position.Expiry,
                            IxroLor.HedgeType.NONE);
                    }
                }

                return openOrder;
            }

            return null;
        }

        /// <summary>
        /// Write-only switch. It takes effect on the next option valuation, so a caller sets it
        /// before recalculating.
        /// </summary>
        public bool IsPricingActive
        {
            set { isPricingActive = value; }
        }
    }
}
