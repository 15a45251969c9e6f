using System;
using System.Globalization;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.CALRAREN.Leasing;
using PriceType = BRINENOR.CALRAREN.OptionsInstrumentMath.BaseMath.PriceType;

namespace BRINENOR.CALRAREN
{
    /// <summary>
    /// The option side of an instrument: the greeks and the implied volatility, worked out by
    /// OptionsInstrumentMath from the option's mid price and its underlying's. An adapter learns
    /// that an instrument is an option only after creating it, so every instrument carries this
    /// part; without a strike or an underlying its greeks are NaN. The instrument holds a lease on
    /// its underlying and drops the underlying when that lease is freed.
    /// </summary>
    public partial class Instrument : IInstrumentGreek
    {
        private IInstrument _underlying;
        private IInstrument _defaultUnderlying;
        private LeasedReference _underlyingLease;
        private OptionsInstrumentMath _math;
        private double _delta, _gamma, _vega, _rho, _theta, _impliedVolatility;
        private double? _volatilityOverride;

        private void InitializeGreeks()
        {
            _delta = _gamma = _vega = _rho = _theta = _impliedVolatility = double.NaN;
        }

        public IInstrument Underlying
        {
            get { return _underlying; }
            set
            {
                LeasedReference oldLease;
                OptionsInstrumentMath oldMath;
                lock (_mutex)
                {
                    if (_underlying == value)
                        return;
                    oldLease = _underlyingLease;
                    oldMath = _math;
                    _underlying = value;
                    _underlyingLease = value == null ? null : value.LeaseStore.Add(this);
                    _math = null;
                }
                if (oldLease != null)
                    oldLease.Free();
                if (oldMath != null)
                    oldMath.Dispose();
                OnPropertyChanged(nameof(Underlying));
                InvalidateGreeks();
            }
        }

        public bool IsDefaultUnderlying
        {
            get { return _underlying != null && _underlying == _defaultUnderlying; }
        }

        private void SetDefaultUnderlying(IInstrument underlying)
        {
            _defaultUnderlying = underlying;
            if (_underlying == null)
                Underlying = underlying;
        }

        public OptionsInstrumentMath Math
        {
            get
            {
                lock (_mutex)
                    return _math ?? (_math = new OptionsInstrumentMath(this, _underlying));
            }
        }

        public double Rate { get; set; }
        public double Time { get; set; }
        public double Yield { get; set; }

        public double Delta { get { return _delta; } }
        public double Gamma { get { return _gamma; } }
        public double Vega { get { return _vega; } }
        public double Rho { get { return _rho; } }
        public double Theta { get { return _theta; } }

        /// <summary>
        /// The volatility that the greeks are worked out with.
        /// </summary>
        public double ImpliedVolatility
        {
            get { return _volatilityOverride ?? _impliedVolatility; }
        }

        public void InvalidateGreeks()
        {
            SetValue(ref _impliedVolatility, double.NaN, InstrumentGreekProperties.ImpliedVolatility);
            SetValue(ref _delta, double.NaN, InstrumentGreekProperties.Delta);
            SetValue(ref _gamma, double.NaN, InstrumentGreekProperties.Gamma);
            SetValue(ref _vega, double.NaN, InstrumentGreekProperties.Vega);
            SetValue(ref _rho, double.NaN, InstrumentGreekProperties.Rho);
            SetValue(ref _theta, double.NaN, InstrumentGreekProperties.Theta);
        }

        /// <summary>
        /// Works out the implied volatility from the option's mid price, then the greeks at that
        /// volatility. Values younger than timeUntilStale are reused. Without a model, Black76 is
        /// used.
        /// </summary>
        public void UpdateGreeks(GreekModel? greekModel = null, TimeSpan timeUntilStale = default(TimeSpan))
        {
            OptionsInstrumentMath.BaseMath math;
            if (!TryGetMath(greekModel, out math))
                return;
            SetValue(ref _impliedVolatility, math.ImpliedVolatility(PriceType.Midpoint, timeUntilStale), InstrumentGreekProperties.ImpliedVolatility);
            SetValue(ref _delta, math.Delta(PriceType.Midpoint, timeUntilStale), InstrumentGreekProperties.Delta);
            SetValue(ref _gamma, math.Gamma(PriceType.Midpoint, timeUntilStale), InstrumentGreekProperties.Gamma);
            SetValue(ref _vega, math.Vega(PriceType.Midpoint, timeUntilStale), InstrumentGreekProperties.Vega);
            SetValue(ref _rho, math.Rho(PriceType.Midpoint, timeUntilStale), InstrumentGreekProperties.Rho);
            SetValue(ref _theta, math.Theta(PriceType.Midpoint, timeUntilStale), InstrumentGreekProperties.Theta);
        }

        public void UpdateImpliedVol(GreekModel? greekModel)
        {
            OptionsInstrumentMath.BaseMath math;
            if (TryGetMath(greekModel, out math))
                SetValue(ref _impliedVolatility, math.ImpliedVolatility(PriceType.Midpoint), InstrumentGreekProperties.ImpliedVolatility);
        }

        /// <summary>
        /// The delta at the given volatility; the instrument's own values stay as they are.
        /// </summary>
        public double GetDelta(GreekModel? greekModel, double volatility)
        {
            return AtVolatility(greekModel, volatility, x => x.Delta(PriceType.Midpoint));
        }

        /// <summary>
        /// The option's price at the given volatility, for the math's FuturePrice.
        /// </summary>
        public double GetImpliedPrice(GreekModel? greekModel, double volatility)
        {
            return AtVolatility(greekModel, volatility, x => x.Price(PriceType.Midpoint));
        }

        private double AtVolatility(GreekModel? greekModel, double volatility, Func<OptionsInstrumentMath.BaseMath, double> evaluate)
        {
            OptionsInstrumentMath.BaseMath math;
            if (!TryGetMath(greekModel, out math))
                return double.NaN;
            lock (_mutex)
            {
                _volatilityOverride = volatility;
                try
                {
                    return evaluate(math);
                }
                finally
                {
                    _volatilityOverride = null;
                }
            }
        }

        /// <summary>
        /// Quotes the option at the given prices, for the greeks to be worked out from.
        /// </summary>
        public void OverridePrices(double ask, double bid)
        {
            SetValue(ref _ask, Price.Create(this, ask.ToString(CultureInfo.InvariantCulture), ask), InstrumentProperties.DirectAsk, InstrumentProperties.MergedAsk);
            SetValue(ref _bid, Price.Create(this, bid.ToString(CultureInfo.InvariantCulture), bid), InstrumentProperties.DirectBid, InstrumentProperties.MergedBid);
        }

        /// <summary>
        /// False, with the greeks made NaN, for an instrument without an underlying or a strike.
        /// </summary>
        private bool TryGetMath(GreekModel? greekModel, out OptionsInstrumentMath.BaseMath math)
        {
            math = null;
            if (_underlying != null && _strike.HasValue)
                math = Math[greekModel ?? GreekModel.Black76];
            if (math == null)
                InvalidateGreeks();
            return math != null;
        }

        public event EventHandler UnderlyingNotFound;

        public void SignalUnderlyingNotFound()
        {
            UnderlyingNotFound?.Invoke(this, EventArgs.Empty);
        }

        private void DisposeGreeks()
        {
            Underlying = null;
            var math = _math;
            if (math != null)
                math.Dispose();
        }

        ILeaseRoot IReferenceLessee.GetLeaseRoot(LeasedReference leasedRef)
        {
            return null;
        }

        /// <summary>
        /// The underlying is going away: the option lets go of it.
        /// </summary>
        void IReferenceLessee.Free(LeasedReference leasedRef)
        {
            if (ReferenceEquals(leasedRef, _underlyingLease))
                Underlying = null;
            else
                leasedRef.Free();
        }
    }
}
