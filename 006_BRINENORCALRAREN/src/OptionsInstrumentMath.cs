/*
 * Builds Black-76 and Black-Scholes greek calculators for one option instrument and its
 * underlying. Each calculator is held through a weak reference and rebuilt only after it has been
 * collected. The strike is fixed at construction, while rate, time, volatility, yield and the
 * underlying price are read live on every evaluation. The option's quote for the requested
 * PriceType goes through the instrument's price model and then into a formula wrapper. Results are
 * stored per PriceType with their compute time, so the cacheTime overloads can return a recent
 * value instead of recomputing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.OptionsMath;

namespace BRINENOR.CALRAREN
{
    /// <summary>
    /// Owns the instrument pair and hands out one calculator per GreekModel; Dispose clears the
    /// pair and disposes whichever calculators are still alive.
    /// </summary>
    [Serializable]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public sealed class OptionsInstrumentMath : IDisposable
    {
        private IInstrumentGreek _instrument;
        private IInstrument _underlying;

        private WeakReference<Black76Math> _black76Ref = new WeakReference<Black76Math>(null);
        public Black76Math Black76
        {
            get
            {
                // A null result means nothing is cached yet or the instance was collected, so a
                // new calculator is built from the current fields and a fresh weak reference
                // replaces the old one.
                var value = (Black76Math)_black76Ref;
                if (value == null)
                {
                    value = new Black76Math(_instrument, _underlying);
                    _black76Ref = new WeakReference<Black76Math>(value);
                }
                return value;
            }
        }

        private WeakReference<BlackScholesMath> _blackScholesRef = new WeakReference<BlackScholesMath>(null);
        public BlackScholesMath BlackScholes
        {
            get
            {
                // Same lazy rebuild as Black76, for the Black-Scholes calculator.
                var value = (BlackScholesMath)_blackScholesRef;
                if (value == null)
                {
                    value = new BlackScholesMath(_instrument, _underlying);
                    _blackScholesRef = new WeakReference<BlackScholesMath>(value);
                }
                return value;
            }
        }

        public OptionsInstrumentMath(IInstrumentGreek instrument, IInstrument underlying)
        {
            _instrument = instrument;
            _underlying = underlying;
        }

        public void Dispose()
        {
            _instrument = null;
            _underlying = null;

            (_black76Ref.Target as BaseMath)?.Dispose();
            (_blackScholesRef.Target as BaseMath)?.Dispose();
        }

        /// <summary>
        /// Maps a GreekModel to the matching lazily built calculator; any other value throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        public BaseMath this[GreekModel key]
        {
            get
            {
                switch (key)
                {
                    case GreekModel.BlackScholes: return BlackScholes;
                    case GreekModel.Black76: return Black76;
                    default: throw new ArgumentOutOfRangeException();
                }
            }
        }

        /// <summary>
        /// Shared machinery for a pricing model: derived classes supply seven formula delegates
        /// through SetFunctions in their constructors, and each public greek method reads through
        /// its CachedEvaluator. Reading a greek before SetFunctions has run would reach an
        /// evaluator whose dictionary was never built.
        /// </summary>
        public abstract class BaseMath : IDisposable
        {
            /// <summary>
            /// Holds one formula plus a slot per PriceType with the last value and its compute
            /// time; because the struct holds the dictionary by reference, copies share the same
            /// slots.
            /// </summary>
            private struct CachedEvaluator
            {
                private readonly BaseMath _root;
                private readonly Fn _evaluateFunc;
                private readonly Dictionary<PriceType, ValueContainer> _values;

                /// <summary>
                /// Enum.GetValues lists Midpoint twice because Mid is an alias with the same value,
                /// and ToDictionary would throw on the duplicate key, hence Distinct; None is kept,
                /// so it gets a slot too.
                /// </summary>
                private static readonly PriceType[] s_priceTypes = ((PriceType[])Enum.GetValues(typeof(PriceType))).Distinct().ToArray();

                public CachedEvaluator(BaseMath root, Fn evaluateFunc)
                {
                    _root = root;
                    _evaluateFunc = evaluateFunc;
                    // Each slot starts with NaN and the default DateTime, so the first cached read
                    // recomputes unless cacheTime reaches back to year 1.
                    _values = s_priceTypes.ToDictionary(IdentityFunction<PriceType>.Instance, x => new ValueContainer());
                }

                private class ValueContainer
                {
                    public double Value = double.NaN;
                    public DateTime CalcTime = default(DateTime);
                }

                /// <summary>
                /// Stamps the slot with the request time, which is taken before evaluation starts,
                /// then feeds the option's custom price for this PriceType into the formula and
                /// stores the result.
                /// </summary>
                private double UpdateValue(PriceType priceType, DateTime curTime, ValueContainer value)
                {
                    value.CalcTime = curTime;
                    return value.Value = _evaluateFunc(_root.GetCustomPrice(priceType));
                }
                /// <summary>
                /// Recomputes on every call and refreshes the slot, so later cached reads can reuse
                /// this result; an unknown PriceType throws here, while None passes the lookup and
                /// fails later in GetDecimalPrice.
                /// </summary>
                public double GetValue(PriceType priceType)
                {
                    var curTime = DateTime.Now;
                    ValueContainer value;
                    if (!_values.TryGetValue(priceType, out value))
                        throw new ArgumentOutOfRangeException("priceType");
                    return UpdateValue(priceType, curTime, value);
                }
                public double GetValue(PriceType priceType, TimeSpan cacheTime)
                {
                    var curTime = DateTime.Now;
                    ValueContainer value;
                    if (!_values.TryGetValue(priceType, out value))
                        throw new ArgumentOutOfRangeException("priceType");
                    // Reuses the slot while its compute time plus cacheTime is at or after now:
                    // computed at 10:00:00 with a 5 s cacheTime, a read at 10:00:04 returns the
                    // stored value and one at 10:00:06 recomputes. A zero cacheTime reuses only a
                    // value stamped at exactly the same DateTime.Now reading.
                    if (value.CalcTime.Add(cacheTime) >= curTime)
                        return value.Value;
                    return UpdateValue(priceType, curTime, value);
                }
            }

            /// <summary>
            /// These stay default until SetFunctions assigns them, and each one backs a pair of
            /// public methods below.
            /// </summary>
            private CachedEvaluator _deltaEvaluator, _gammaEvaluator, _vegaEvaluator,
                _rhoEvaluator, _thetaEvaluator, _priceEvaluator, _impliedVolatilityEvaluator;
            
            public IInstrumentGreek Instrument
            {
                get { return _instrument; }
                // Swaps the change subscription when the instrument changes; setting null also
                // resets the instrument price model to the identity model, so later conversions
                // keep numbers unchanged.
                private set
                {
                    if (_instrument == value)
                        return;
                    if (_instrument != null && _instrumentPriceModelChangedSubscription != null)
                    {
                        _instrumentPriceModelChangedSubscription.Dispose();
                        _instrumentPriceModelChangedSubscription = null;
                    }
                    _instrument = value;
                    if (_instrument != null)
                        InstrumentHelper.SubscribePriceModelChanges<BaseMath>(_instrument, this, Instrument_PriceModelChanged);
                    else
                        _instrumentPriceModel = default(IdentityPriceModel);
                }
            }

            public IInstrument Underlying
            {
                get { return _underlying; }
                // Mirrors the Instrument setter for the underlying and its price model.
                private set
                {
                    if (_underlying == value)
                        return;
                    if (_underlying != null && _underlyingPriceModelChangedSubscription != null)
                    {
                        _underlyingPriceModelChangedSubscription.Dispose();
                        _underlyingPriceModelChangedSubscription = null;
                    }
                    _underlying = value;
                    if (_underlying != null)
                        InstrumentHelper.SubscribePriceModelChanges<BaseMath>(_underlying, this, Underlying_PriceModelChanged);
                    else
                        _underlyingPriceModel = default(IdentityPriceModel);
                }
            }

            /// <summary>
            /// The static handlers receive the calculator as target and store the sender's current
            /// price model into the instrument or underlying field through the out parameter.
            /// </summary>
            private static void Instrument_PriceModelChanged(BaseMath target, IInstrument sender)
            {
                target.PriceModelChanged(sender, out target._instrumentPriceModel);
            }
            private static void Underlying_PriceModelChanged(BaseMath target, IInstrument sender)
            {
                target.PriceModelChanged(sender, out target._underlyingPriceModel);
            }
            private void PriceModelChanged(IInstrument sender, out IPriceModel newPriceModel)
            {
                newPriceModel = sender.PriceModel;
            }

            private IInstrumentGreek _instrument;
            private IInstrument _underlying;

            private IPriceModel _instrumentPriceModel;
            private IPriceModel _underlyingPriceModel;

            private IDisposable _instrumentPriceModelChangedSubscription, _underlyingPriceModelChangedSubscription;

            /// <summary>
            /// Throws when the instrument has no strike, before any subscription is made; the
            /// strike is then copied once and, unlike the other inputs, never reread.
            /// </summary>
            protected BaseMath(IInstrumentGreek instrument, IInstrument underlying)
            {
                if (!instrument.Strike.HasValue)
                    throw new InvalidOperationException("No strike");

                Instrument = instrument;
                Underlying = underlying;
                Strike = instrument.Strike.Value;
            }

            /// <summary>
            /// Reads the option's own quote for the PriceType with no validity checks, unlike the
            /// underlying's fallback chain; None or any unlisted value throws.
            /// </summary>
            private double GetDecimalPrice(PriceType priceType)
            {
                var x = _instrument;
                switch (priceType)
                {
                    // Midpoint averages the merged ask and bid, so an ask of 2.10 and a bid of
                    // 2.00 give 2.05.
                    case PriceType.Midpoint: return ((double)x.MergedAsk.Decimal + (double)x.MergedBid.Decimal) * 0.50;
                    case PriceType.Last: return (double)x.Last.Decimal;
                    case PriceType.Settle: return (double)x.Settle.Decimal;
                    case PriceType.Ask: return (double)x.MergedAsk.Decimal;
                    case PriceType.Bid: return (double)x.MergedBid.Decimal;
                    default: throw new ArgumentOutOfRangeException("priceType");
                }
            }
            /// <summary>
            /// Wraps the raw quote as a Default price and converts it to Custom through the
            /// instrument's current price model; with the identity model the number is unchanged.
            /// </summary>
            private double GetCustomPrice(PriceType priceType)
            {
                var decimalPrice = PriceDecimal.Default(GetDecimalPrice(priceType));
                return (double)_instrumentPriceModel.Convert(decimalPrice, PriceDecimalType.Custom);
            }

            /// <summary>
            /// This must run in the derived constructor before any greek is read; each call builds
            /// fresh evaluators and drops any cached values.
            /// </summary>
            protected void SetFunctions(Fn deltaFunc, Fn gammaFunc, Fn vegaFunc, Fn rhoFunc, Fn thetaFunc, Fn priceFunc, Fn impliedVolatilityFunc)
            {
                _deltaEvaluator = new CachedEvaluator(this, deltaFunc);
                _gammaEvaluator = new CachedEvaluator(this, gammaFunc);
                _vegaEvaluator = new CachedEvaluator(this, vegaFunc);
                _rhoEvaluator = new CachedEvaluator(this, rhoFunc);
                _thetaEvaluator = new CachedEvaluator(this, thetaFunc);
                _priceEvaluator = new CachedEvaluator(this, priceFunc);
                _impliedVolatilityEvaluator = new CachedEvaluator(this, impliedVolatilityFunc);
            }
            
            protected bool IsCall { get { return Instrument.CallPut == CallPut.Call; } }
            
            #region Variables:

            protected double Strike { get; private set; }
            /// <summary>
            /// These inputs are read from the instrument at each evaluation, so a cached result
            /// reflects the values at its compute time.
            /// </summary>
            protected double Rate { get { return Instrument.Rate; } }
            protected double Time { get { return Instrument.YearsToExpiry; } }
            protected double Volatility { get { return Instrument.ImpliedVolatility; } }
            protected double Yield { get { return Instrument.Yield; } }
            /// <summary>
            /// Converted through the underlying price model on each read, and NaN when no
            /// underlying quote is usable.
            /// </summary>
            protected double UnderlyingPrice { get { return GetUnderlyingCustomPrice(); } }
            /// <summary>
            /// Used only by the price formulas, in place of the underlying price; it stays 0 until
            /// a caller sets it.
            /// </summary>
            public double FuturePrice { get; set; }

            #endregion

            /// <summary>
            /// In this formula signature, x is the option's custom price for the requested
            /// PriceType.
            /// </summary>
            protected delegate double Fn(double x);

            private double GetUnderlyingCustomPrice()
            {
                var decimalPrice = PriceDecimal.Default(GetUnderlyingDecimalPrice());
                return (double)_underlyingPriceModel.Convert(decimalPrice, PriceDecimalType.Custom);
            }
            /// <summary>
            /// Takes the first valid quote, falling back from mid to last to settle: a valid ask of
            /// 100.5 and bid of 100.3 give 100.4. If either side is invalid, Last is tried next,
            /// and NaN results when nothing is valid or there is no underlying.
            /// </summary>
            private double GetUnderlyingDecimalPrice()
            {
                if (_underlying != null)
                {
                    if (_underlying.MergedAsk.IsValid && _underlying.MergedBid.IsValid)
                        return ((double)_underlying.MergedAsk.Decimal + (double)_underlying.MergedBid.Decimal) * 0.50;
                    if (_underlying.Last.IsValid)
                        return (double)_underlying.Last.Decimal;
                    if (_underlying.Settle.IsValid)
                        return (double)_underlying.Settle.Decimal;
                }
                return double.NaN;
            }

            /// <summary>
            /// None has a cache slot but no price, so requesting it throws; Mid is an alias of
            /// Midpoint and shares its slot.
            /// </summary>
            public enum PriceType
            {
                None,
                Midpoint,
                Last,
                Settle,
                Ask,
                Bid,
                Mid = Midpoint,
            }

            #region Methods:

            /// <summary>
            /// Setting both to null runs the setters, which drop the subscriptions and reset both
            /// price models to identity.
            /// </summary>
            public void Dispose()
            {
                Instrument = null;
                Underlying = null;
            }
            
            /// <summary>
            /// Each greek has a pair of methods: the single-argument form always recomputes, while
            /// the cacheTime form may return the stored value, and both share one slot per
            /// PriceType.
            /// </summary>
            public double Delta(PriceType priceType)
            {
                return _deltaEvaluator.GetValue(priceType);
            }
            public double Delta(PriceType priceType, TimeSpan cacheTime)
            {
                return _deltaEvaluator.GetValue(priceType, cacheTime);
            }
            public double Gamma(PriceType priceType)
            {
                return _gammaEvaluator.GetValue(priceType);
            }
            public double Gamma(PriceType priceType, TimeSpan cacheTime)
            {
                return _gammaEvaluator.GetValue(priceType, cacheTime);
            }
            public double Vega(PriceType priceType)
            {
                return _vegaEvaluator.GetValue(priceType);
            }
            public double Vega(PriceType priceType, TimeSpan cacheTime)
            {
                return _vegaEvaluator.GetValue(priceType, cacheTime);
            }
            public double Rho(PriceType priceType)
            {
                return _rhoEvaluator.GetValue(priceType);
            }
            public double Rho(PriceType priceType, TimeSpan cacheTime)
            {
                return _rhoEvaluator.GetValue(priceType, cacheTime);
            }
            public double Theta(PriceType priceType)
            {
                return _thetaEvaluator.GetValue(priceType);
            }
            public double Theta(PriceType priceType, TimeSpan cacheTime)
            {
                return _thetaEvaluator.GetValue(priceType, cacheTime);
            }
            public double ImpliedVolatility(PriceType priceType)
            {
                return _impliedVolatilityEvaluator.GetValue(priceType);
            }
            public double ImpliedVolatility(PriceType priceType, TimeSpan cacheTime)
            {
                return _impliedVolatilityEvaluator.GetValue(priceType, cacheTime);
            }
            public double Price(PriceType priceType)
            {
                return _priceEvaluator.GetValue(priceType);
            }
            public double Price(PriceType priceType, TimeSpan cacheTime)
            {
                return _priceEvaluator.GetValue(priceType, cacheTime);
            }

            #endregion
            
        }
        
        /// <summary>
        /// In the Black-76 calculator, the price formula takes FuturePrice, implied volatility
        /// receives the option price where the other wrappers pass Volatility, and the remaining
        /// greeks use the converted underlying price.
        /// </summary>
        public sealed class Black76Math : BaseMath
        {
            public Black76Math(IInstrumentGreek instrument, IInstrument underlying) :
                base(instrument, underlying)
            {
                SetFunctions(
                    Wrap(new BRINENOR.OptionsMath.Black76.Delta(IsCall).Evaluate),
                    Wrap(new BRINENOR.OptionsMath.Black76.Gamma().Evaluate),
                    Wrap(new BRINENOR.OptionsMath.Black76.Vega().Evaluate),
                    Wrap(new BRINENOR.OptionsMath.Black76.Rho(IsCall).Evaluate),
                    Wrap(new BRINENOR.OptionsMath.Black76.Theta(IsCall).Evaluate),
                    WrapPrice(new BRINENOR.OptionsMath.Black76.Price(IsCall).Evaluate),
                    WrapVol(new BRINENOR.OptionsMath.Black76.ImpliedVolatility(IsCall).Evaluate));
            }

            /// <summary>
            /// The option price x is ignored, so the result depends only on the live inputs, though
            /// the option quote is still fetched and converted before the call.
            /// </summary>
            private Fn Wrap(Func<double, double, double, double, double, double> evaluate)
            {
                return x => evaluate(UnderlyingPrice, Strike, Rate, Time, Volatility);
            }
            /// <summary>
            /// Substitutes FuturePrice for the underlying price and ignores x.
            /// </summary>
            private Fn WrapPrice(Func<double, double, double, double, double, double> evaluate)
            {
                return x => evaluate(FuturePrice, Strike, Rate, Time, Volatility);
            }
            /// <summary>
            /// Passes the option's custom price x where Wrap passes Volatility and leaves the other
            /// inputs unchanged.
            /// </summary>
            private Fn WrapVol(Func<double, double, double, double, double, double> evaluate)
            {
                return x => evaluate(UnderlyingPrice, Strike, Rate, Time, x);
            }
        }
        /// <summary>
        /// Same layout as Black76Math, except that every formula also takes the instrument's Yield
        /// as a sixth argument.
        /// </summary>
        public sealed class BlackScholesMath : BaseMath
        {
            public BlackScholesMath(IInstrumentGreek instrument, IInstrument underlying) :
                base(instrument, underlying)
            {
                SetFunctions(
                    Wrap(new BRINENOR.OptionsMath.BlackScholes.Delta(IsCall).Evaluate),
                    Wrap(new BRINENOR.OptionsMath.BlackScholes.Gamma().Evaluate),
                    Wrap(new BRINENOR.OptionsMath.BlackScholes.Vega().Evaluate),
                    Wrap(new BRINENOR.OptionsMath.BlackScholes.Rho(IsCall).Evaluate),
                    Wrap(new BRINENOR.OptionsMath.BlackScholes.Theta(IsCall).Evaluate),
                    WrapPrice(new BRINENOR.OptionsMath.BlackScholes.Price(IsCall).Evaluate),
                    WrapVol(new BRINENOR.OptionsMath.BlackScholes.ImpliedVolatility(IsCall).Evaluate));
            }

            /// <summary>
            /// As in the Black-76 wrappers, x is ignored here and in WrapPrice, and only WrapVol
            /// forwards it; Yield is appended in every case.
            /// </summary>
            private Fn Wrap(Func<double, double, double, double, double, double, double> evaluate)
            {
                return x => evaluate(UnderlyingPrice, Strike, Rate, Time, Volatility, Yield);
            }
            private Fn WrapPrice(Func<double, double, double, double, double, double, double> evaluate)
            {
                return x => evaluate(FuturePrice, Strike, Rate, Time, Volatility, Yield);
            }
            private Fn WrapVol(Func<double, double, double, double, double, double, double> evaluate)
            {
                return x => evaluate(UnderlyingPrice, Strike, Rate, Time, x, Yield);
            }
        }
    }
}
