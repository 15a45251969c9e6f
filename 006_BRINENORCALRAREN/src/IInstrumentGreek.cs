using System;
using BRINENOR.CALRAREN.Enumeration;
using static JALVANEX.UserSession;
using BRINENOR.CALRAREN.Event;

namespace BRINENOR.CALRAREN
{
	#region IInstrumentGreek

	/// <summary>
	/// Public interface for IInstrumentGreek
	/// </summary>
	public interface IInstrumentGreek : IInstrument, BRINENOR.CALRAREN.Leasing.IReferenceLessee
	{
		/// <summary>
		/// Underlying instrument
		/// </summary>
		IInstrument Underlying { get; set; }

		/// <summary>
		/// Returns true if the underlying has been defaulted
		/// </summary>
		bool IsDefaultUnderlying { get; }

		/// <summary>
		/// Instrument maths calculator
		/// </summary>
		OptionsInstrumentMath Math { get; }

		/// <summary>
		/// Interest rate
		/// </summary>
		double Rate { get; set; }

		/// <summary>
		/// Time value
		/// </summary>
		double Time { get; set; }

		/// <summary>
		/// Dividend yield
		/// </summary>
		double Yield { get; set; }

		/// <summary>
		/// Delta
		/// </summary>
		double Delta { get; }

		/// <summary>
		/// Gamma
		/// </summary>
		double Gamma { get; }

		/// <summary>
		/// Vega
		/// </summary>
		double Vega { get; }

		/// <summary>
		/// Rho
		/// </summary>
		double Rho { get; }

		/// <summary>
		/// Theta
		/// </summary>
		double Theta { get; }

		/// <summary>
		/// Implied Volatility
		/// </summary>
		double ImpliedVolatility { get; }

		/// <summary>
		/// Discard any old greek updates
		/// </summary>
		void InvalidateGreeks();

		/// <summary>
		/// Cause all greeks to update or reuse last update
		/// </summary>
		/// <param name="greekModel">Model type to use, null to guess</param>
		/// <param name="timeUntilStale">Maximum age of the greeks</param>
		void UpdateGreeks(GreekModel? greekModel = null, TimeSpan timeUntilStale = default(TimeSpan));

		/// <summary>
		/// Overrides the ask and bid prices
		/// </summary>
		/// <param name="ask">Overridden ask price</param>
		/// <param name="bid">Overridden bid price</param>
		void OverridePrices(double ask, double bid);

		/// <summary>
		/// Update the implied volatility
		/// </summary>
		void UpdateImpliedVol(GreekModel? greekModel);

        /// <summary>
        /// Get delta for the given volatility
        /// </summary>
        /// <param name="greekModel">Model type to use, null to guess</param>
        /// <param name="volatility">Volatility to plug</param>
        /// <returns>Delta</returns>
        double GetDelta(GreekModel? greekModel, double volatility);

        /// <summary>
        /// Get implied price from volatility
        /// </summary>
        /// <param name="greekModel">Model type to use, null to guess</param>
        /// <param name="volaility">Volatility</param>
        /// <returns>Implied price</returns>
        double GetImpliedPrice(GreekModel? greekModel, double volaility);

        /// <summary>
        /// Event is triggered when the underlying is not found
        /// </summary>
		event EventHandler UnderlyingNotFound;

		/// <summary>
		/// Triggers underlying not found event
		/// </summary>
		void SignalUnderlyingNotFound();
	}

	#endregion

	#region IInstrumentGreekWriter

	/// <summary>
	/// Public interface for IInstrumentGreekWriter
	/// </summary>
	public interface IInstrumentGreekWriter
	{
		/// <summary>
		/// Default Underlying
		/// </summary>
		IInstrument DefaultUnderlying { set; }
	}

	#endregion
}
