/*
 * Adapts a trading API to the adapter framework: a one-field config class, extension methods that
 * read keyed values from instrument, order and fill objects, and conversion between instruments
 * and a four-facet "XTAPI" identifier. The launcher casts the offline config to XTAPIConfig and
 * passes it, with the adapter info, to the XTAPI constructor.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Security;
using System.Windows;
using BRINENOR.CALRAREN;
using XTAPI;

namespace BRINENOR.GK3.Adapters.XTAPI_Adapter
{
	/// <summary>
	///		XTAPI adapter configuration
	/// </summary>
	[SuppressUnmanagedCodeSecurity]
	internal class XTAPIConfig
	{
		#region Config fields

		[ConfigField(0, DisplayName = "Instrument Drop", DefaultValue = true)]
		public bool InstrumentDrop { get; private set; }

		#endregion
	}

	/// <summary>
	///		Extension methods
	/// </summary>
	[SuppressUnmanagedCodeSecurity]
	internal static class TTExtensions
	{
		public static Popper<dynamic> GetValues(this TTInstrObj @this, string keys)
		{
			// Extension methods can be called on a null receiver, so the null case is rejected
			// before the indexer is touched.
			if (@this == null) throw new NullReferenceException();
			object obj = @this[keys];
			// A string result is not an IEnumerable<object>, because char is a value type and
			// covariance does not apply, so it is wrapped as a single value. A null result becomes
			// a one-element array holding null.
			return new Popper<dynamic>(obj as IEnumerable<object> ?? new [] { obj });
		}

		public static Popper<dynamic> GetValues(this TTOrderObj @this, string keys)
		{
			if (@this == null) throw new NullReferenceException();
			object obj = @this[keys];
			return new Popper<dynamic>(obj as IEnumerable<object> ?? new[] { obj });
		}

		public static Popper<dynamic> GetValues(this TTFillObj @this, string keys)
		{
			if (@this == null) throw new NullReferenceException();
			object obj = @this[keys];
			return new Popper<dynamic>(obj as IEnumerable<object> ?? new[] { obj });
		}

		public static dynamic GetValue(this TTInstrObj @this, string key)
		{
			if (@this == null) throw new NullReferenceException();
			// Reads a single key by delegating to GetValues and returning whatever Pop yields.
			return GetValues(@this, key).Pop();
		}

		public static dynamic GetValue(this TTOrderObj @this, string key)
		{
			if (@this == null) throw new NullReferenceException();
			return GetValues(@this, key).Pop();
		}

		public static dynamic GetValue(this TTFillObj @this, string key)
		{
			if (@this == null) throw new NullReferenceException();
			return GetValues(@this, key).Pop();
		}

		/// <summary>
		///		Retrieve identifier from XTAPI instrument
		/// </summary>
		public static InstrumentIdentifier GetIdentifier(this TTInstrObj @this)
		{
			if (@this == null) throw new NullReferenceException();
			string prodTypeValue = @this.ProdType;
			// FOREX and NDF keep their upper-case form as the display name. Any other type keeps
			// its first letter and lowercases the rest, so "FUTURE" becomes "Future". An empty
			// ProdType throws at index 0.
			string prodTypeName = 
				prodTypeValue == "FOREX" || 
				prodTypeValue == "NDF" ? prodTypeValue : prodTypeValue[0] + prodTypeValue.Substring(1).ToLower();
			// Facet order is exchange, product type, product, contract. CreateInstrObj reads the
			// facets back by these positions, so reordering them breaks the round trip.
			return new InstrumentIdentifier("XTAPI", new[]
				{
					new InstrumentIdentifier.Facet(@this.Exchange),
					new InstrumentIdentifier.Facet(prodTypeValue, prodTypeName),
					new InstrumentIdentifier.Facet(@this.Product),
					new InstrumentIdentifier.Facet(@this.Contract)
				});
		}

		/// <summary>
		///		Retrieve identifier
		/// </summary>
		public static InstrumentIdentifier GetIdentifier(this string exchange, string prodType, string product, string contract)
		{
			// Uses the same naming rule as the instrument overload, so the two methods must stay
			// in step.
			string prodTypeName =
				prodType == "FOREX" ||
				prodType == "NDF" ? prodType : prodType[0] + prodType.Substring(1).ToLower();
			return new InstrumentIdentifier("XTAPI", new[]
				{
					new InstrumentIdentifier.Facet(exchange),
					new InstrumentIdentifier.Facet(prodType, prodTypeName),
					new InstrumentIdentifier.Facet(product),
					new InstrumentIdentifier.Facet(contract)
				});
		}

		/// <summary>
		///		Create XTAPI instrument object from identifier
		/// </summary>
		public static TTInstrObj CreateInstrObj(this InstrumentIdentifier identifier)
		{
			// Needs at least four facets and reads the Identifier of each facet, not its display
			// name.
			TTInstrObj instrument = new TTInstrObj();
			instrument.Exchange = identifier[0].Identifier;
			instrument.ProdType = identifier[1].Identifier;
			instrument.Product = identifier[2].Identifier;
			instrument.Contract = identifier[3].Identifier;
			return instrument;
		}
	}

	/// <summary>
	///		XTAPI adapter launcher factory
	/// </summary>
	[SuppressUnmanagedCodeSecurity]
	internal class XTAPILauncher : IAdapterLauncher
	{
		/// <summary>
		///		Launch adapter in production mode
		/// </summary>
		public IAdapter Launch(AdapterInfo adapterInfo, object offlineConfig)
		{
			// Any other config type throws InvalidCastException here, while a null config passes
			// through as null.
			return new XTAPI(adapterInfo, (XTAPIConfig)offlineConfig);
		}
	}
}
