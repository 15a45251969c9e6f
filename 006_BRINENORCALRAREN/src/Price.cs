using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.Serialization;
using BRINENOR.CALRAREN.Enumeration;

namespace BRINENOR.CALRAREN
{
	/// <summary>
	/// Represents a price in a variety of forms.
	/// </summary>
	[Serializable]
	[ImmutableObject(true)]
	[DebuggerDisplay("{IsValid ? '[' + String + \", \" + Decimal + \"] \" + Instrument.ShortDescription : \"(Empty)\", nq}")]
	public struct Price : IEquatable<Price>, IComparable<Price>, IFormattable
	{
		/// <summary>
		/// Held weakly, so a price never keeps its instrument alive. Instrument returns null once
		/// the target is collected.
		/// </summary>
		[DebuggerBrowsable(DebuggerBrowsableState.Never)]
		private readonly WeakReference<IInstrument> _instrument;

		[DebuggerBrowsable(DebuggerBrowsableState.Never)]
		private readonly string _priceString;

		[DebuggerBrowsable(DebuggerBrowsableState.Never)]
		private readonly double _priceDecimal;

		/// <summary>
		/// Not serialized. Initialize recomputes it after deserialization.
		/// </summary>
		[NonSerialized]
		[DebuggerBrowsable(DebuggerBrowsableState.Never)]
		private int _hashCode;

		/// <summary>
		/// An empty instance of the <see cref="Price"/> struct that represents an unspecified price.
		/// </summary>
		public static readonly Price Empty = new Price();

		/// <summary>
		/// Creates a new <see cref="Price" /> instance using the specified price string. Conversion is performed using the specified rounding option.
		/// </summary>
		/// <param name="instrument">The instrument related to the price.</param>
		/// <param name="priceString">A string representation of the price. The price model provides validation.</param>
		/// <param name="roundingOption">An option indicating how the price should be converted to a compatible increment.</param>
		/// <returns><see cref="Price" /> instance.</returns>
		/// <exception cref="ArgumentNullException">Either <paramref name="instrument"/> or <paramref name="priceString"/> was null.</exception>
		/// <exception cref="RoundingException">Cannot convert the price using the specified option.</exception>
		/// <exception cref="ValidationException">The specified price string is invalid.</exception>
		public static Price Create(IInstrument instrument, string priceString, RoundingOption roundingOption)
		{
			if (instrument == null)
				throw new ArgumentNullException("instrument");
			if (priceString == null)
				throw new ArgumentNullException("priceString");
			// Parsing, validation and rounding all belong to the instrument.
			return instrument.GetPrice(priceString, roundingOption);
		}

		/// <summary>
		/// Creates a new <see cref="Price" /> instance using the specified decimal representation of the price.
		/// </summary>
		/// <param name="instrument">The instrument related to the price.</param>
		/// <param name="priceString">A string representation of the price.</param>
		/// <param name="priceDecimal">A unified decimal representation of the price.</param>
		/// <returns><see cref="Price" /> instance.</returns>
		public static Price Create(IInstrument instrument, string priceString, double priceDecimal)
		{
			// The constructor throws on null arguments. A non-finite decimal yields an invalid
			// price rather than an exception.
			return new Price(instrument, priceString, priceDecimal);
		}

		/// <summary>
		/// Creates a new <see cref="Price" /> instance using the specified price string.
		/// </summary>
		/// <param name="instrument">The instrument related to the price.</param>
		/// <param name="priceString">A string representation of the price. The price model provides validation.</param>
		/// <returns><see cref="Price" /> instance.</returns>
		/// <exception cref="ArgumentNullException">Either <paramref name="instrument"/> or <paramref name="priceString"/> was null.</exception>
		/// <exception cref="ValidationException">The specified price string is invalid.</exception>
		public static Price Create(IInstrument instrument, string priceString)
		{
			if (instrument == null)
				throw new ArgumentNullException("instrument");
			if (priceString == null)
				throw new ArgumentNullException("priceString");
			return instrument.GetPrice(priceString);
		}

		public static Price Create(IInstrument instrument, PriceDecimal priceDecimal, RoundingOption roundingOption)
		{
			if (instrument == null)
				throw new ArgumentNullException("instrument");

			// A NaN or infinite decimal returns Empty without consulting the instrument.
			if (!priceDecimal.HasFiniteValue)
				return Empty;

			return instrument.GetPrice(priceDecimal, roundingOption);
		}

		[DebuggerBrowsable(DebuggerBrowsableState.Never)]
		public bool IsValid
		{
			// Validity depends only on the string, not on whether the instrument is still alive.
			get { return _priceString != null; }
		}

		public IInstrument Instrument
		{
			// Null for Empty, for prices built from a non-finite decimal, and after the instrument
			// is collected.
			get { return _instrument == null ? null : _instrument.Target; }
		}

		public PriceDecimal Decimal
		{
			get { return PriceDecimal.Default(_priceDecimal); }
		}

		public string String
		{
			get { return _priceString; }
		}

		public PriceDecimal Custom
		{
			get
			{
				var instrument = Instrument;
				// Without a live instrument there is no price model to convert with, so NaN is
				// returned.
				if (instrument == null)
					return PriceDecimal.Custom(Double.NaN);
				return instrument.PriceModel.Convert(Decimal, PriceDecimalType.Custom);
			}
		}

		private Price(IInstrument instrument, string priceString, double priceDecimal)
		{
			if (instrument == null)
				throw new ArgumentNullException("instrument");
			if (priceString == null)
				throw new ArgumentNullException("priceString");
			// A non-finite decimal clears all three values, giving an invalid price. It still
			// differs from Empty: its decimal is NaN and Empty's is 0, so Equals returns false.
			if (!RealHelper.IsFinite(priceDecimal))
			{
				instrument = null;
				priceString = null;
				priceDecimal = Double.NaN;
			}

			_instrument = new WeakReference<IInstrument>(instrument);
			_priceString = priceString;
			_priceDecimal = priceDecimal;
			// A struct constructor must assign every field before calling an instance method such
			// as Initialize.
			_hashCode = 0;

			Initialize();
		}

		/// <summary>
		/// The optional context lets the constructor share this with the deserialization callback.
		/// </summary>
		[OnDeserialized]
		private void Initialize(StreamingContext context = default(StreamingContext))
		{
			// The hash is taken from the instrument as it is now. It stays cached even if the
			// instrument is collected later.
			_hashCode = HashCodeHelper.GetHashCodeShallow(_instrument == null ? null : _instrument.Target, _priceString, _priceDecimal);
		}

		public override string ToString()
		{
			// Tests the field, not the target. A price whose instrument was collected still
			// returns its string, and one built from a non-finite decimal returns null.
			if (_instrument == null)
				return String.Empty;
			return _priceString;
		}

		private Price Increment(int priceIncrements)
		{
			var instrument = Instrument;
			if (instrument == null)
				return Empty;
			// Stepping by increments is delegated to the instrument. Without a live instrument the
			// result is Empty.
			return instrument.GetPrice(this, priceIncrements);
		}

		/// <summary>
		/// Returns the result of adding the specified number of price increments to this <see cref="Price"/>.
		/// </summary>
		/// <param name="priceIncrements">The number of price increments to add.</param>
		/// <returns>
		/// A new <see cref="Price"/> instance whose value is </c>this</code> incremented by the specified number of price increments.
		/// </returns>
		public Price Add(int priceIncrements)
		{
			return Increment(priceIncrements);
		}

		/// <summary>
		/// Returns the result of subtracting the specified number of price increments to this <see cref="Price"/>.
		/// </summary>
		/// <param name="priceIncrements">The number of price increments to subtract.</param>
		/// <returns>A new <see cref="Price"/> instance whose value is </c>this</code> decremented by the specified number of price increments.</returns>
		public Price Subtract(int priceIncrements)
		{
			// Negating Int32.MinValue overflows. In the default unchecked context it stays
			// Int32.MinValue.
			return Increment(-priceIncrements);
		}

		/// <summary>
		/// Returns the result of adding the specified number of price increments to a <see cref="Price"/>.
		/// </summary>
		/// <param name="price">A <see cref="Price"/> to increment.</param>
		/// <param name="priceIncrements">The number of price increments to add.</param>
		/// <returns>
		/// A new <see cref="Price"/> instance whose value is </c>price</code> incremented by the specified number of price increments.
		/// </returns>
		public static Price operator +(Price price, int priceIncrements)
		{
			return price.Add(priceIncrements);
		}

		/// <summary>
		/// Returns the result of subtracting the specified number of price increments to a <see cref="Price"/>.
		/// </summary>
		/// <param name="price">A <see cref="Price"/> to decrement.</param>
		/// <param name="priceIncrements">The number of price increments to subtract.</param>
		/// <returns>A new <see cref="Price"/> instance whose value is </c>price</code> decremented by the specified number of price increments.</returns>
		public static Price operator -(Price price, int priceIncrements)
		{
			return price.Subtract(priceIncrements);
		}

		/// <summary>
		/// Less than or equal comparison operator.
		/// </summary>
		/// <param name="price1">The first <see cref="Price"/> to compare.</param>
		/// <param name="price2">The second <see cref="Price"/> to compare.</param>
		/// <returns><c>true</c> if <c>price1</c> is less than or equal to <c>price2</c>; otherwise, <c>false</c>.</returns>
		/// <exception cref="ArgumentException">The <see cref="Price.Instrument">Instrument</see>s are not the same.</exception>
		public static bool operator <=(Price price1, Price price2)
		{
			// Comparing with Empty, or with a price whose instrument was collected, throws unless
			// both instruments are null. Any comparison involving a NaN decimal is false.
			ThrowIfNotSameInstrument(ref price1, ref price2);
			return price1._priceDecimal <= price2._priceDecimal;
		}

		/// <summary>
		/// Less than comparison operator.
		/// </summary>
		/// <param name="price1">The first <see cref="Price"/> to compare.</param>
		/// <param name="price2">The second <see cref="Price"/> to compare.</param>
		/// <returns><c>true</c> if <c>price1</c> is less than <c>price2</c>; otherwise, <c>false</c>.</returns>
		/// <exception cref="ArgumentException">The <see cref="Price.Instrument">Instrument</see>s are not the same.</exception>
		public static bool operator <(Price price1, Price price2)
		{
			ThrowIfNotSameInstrument(ref price1, ref price2);
			return price1._priceDecimal < price2._priceDecimal;
		}

		/// <summary>
		/// Greater than or equal comparison operator.
		/// </summary>
		/// <param name="price1">The first <see cref="Price"/> to compare.</param>
		/// <param name="price2">The second <see cref="Price"/> to compare.</param>
		/// <returns><c>true</c> if <c>price1</c> is greater than or equal to <c>price2</c>; otherwise, <c>false</c>.</returns>
		/// <exception cref="ArgumentException">The <see cref="Price.Instrument">Instrument</see>s are not the same.</exception>
		public static bool operator >=(Price price1, Price price2)
		{
			ThrowIfNotSameInstrument(ref price1, ref price2);
			return price1._priceDecimal >= price2._priceDecimal;
		}

		/// <summary>
		/// Greater than comparison operator.
		/// </summary>
		/// <param name="price1">The first <see cref="Price"/> to compare.</param>
		/// <param name="price2">The second <see cref="Price"/> to compare.</param>
		/// <returns><c>true</c> if <c>price1</c> is greater than <c>price2</c>; otherwise, <c>false</c>.</returns>
		/// <exception cref="ArgumentException">The <see cref="Price.Instrument">Instrument</see>s are not the same.</exception>
		public static bool operator >(Price price1, Price price2)
		{
			ThrowIfNotSameInstrument(ref price1, ref price2);
			return price1._priceDecimal > price2._priceDecimal;
		}

		/// <summary>
		/// Comparison method.
		/// </summary>
		/// <param name="other">A <see cref="Price"/> instance to compare to this instance.</param>
		/// <returns>1 if this instance is greater than <paramref name="other"/>; -1 if this instance is less than <paramref name="other"/>; 0 if both instances are equal.</returns>
		/// <exception cref="ArgumentException">The <see cref="Price.Instrument">Instrument</see>s are not the same.</exception>
		public int CompareTo(Price other)
		{
			// Passing this by ref avoids copying the struct. CompareTo, unlike the operators,
			// orders NaN below every number and equal to NaN.
			ThrowIfNotSameInstrument(ref this, ref other);
			return _priceDecimal.CompareTo(other._priceDecimal);
		}

		/// <summary>
		/// Equality operator.
		/// </summary>
		/// <param name="price1">The first <see cref="Price"/> to compare.</param>
		/// <param name="price2">The second <see cref="Price"/> to compare.</param>
		/// <returns><c>true</c> if all member values are considered equal; otherwise, <c>false</c>.</returns>
		public static bool operator ==(Price price1, Price price2)
		{
			return price1.Equals(price2);
		}

		/// <summary>
		/// Inequality operator.
		/// </summary>
		/// <param name="price1">The first <see cref="Price"/> to compare.</param>
		/// <param name="price2">The second <see cref="Price"/> to compare.</param>
		/// <returns><c>true</c> if any of the member values are considered not equal; otherwise, <c>false</c>.</returns>
		public static bool operator !=(Price price1, Price price2)
		{
			return !price1.Equals(price2);
		}

		/// <summary>
		/// Indicates whether this instance and a specified object are equal.
		/// </summary>
		/// <param name="obj">The object to compare with the current instance.</param>
		/// <returns><c>true</c> if <paramref name="obj"/> and this instance are the same type and represent the same value; otherwise, false.</returns>
		public override bool Equals(object obj)
		{
			return EquatableHelper.AreEqual(this, obj);
		}

		/// <summary>
		/// Indicates whether this instance and another <see cref="Price"/> instance are equal.
		/// </summary>
		/// <param name="other">The <see cref="Price"/> to compare with the current instance.</param>
		/// <returns><c>true</c> if the value of the the <paramref name="other"/> parameter is the same as the value of this instance; otherwise, false.</returns>
		public bool Equals(Price other)
		{
			// Needs the same instrument instance, the same string and the same decimal. Strings
			// "1.5" and "1.50" are unequal even with equal decimals. double.Equals treats NaN as
			// equal to NaN.
			if (ReferenceEquals(Instrument, other.Instrument) && EquatableHelper.AreEqual(_priceString, other._priceString))
				return _priceDecimal.Equals(other._priceDecimal);
			return false;
		}

		/// <summary>
		/// Returns the hash code for this <see cref="Price"/>.
		/// </summary>
		/// <returns>A 32-bit signed integer hash code.</returns>
		public override int GetHashCode()
		{
			// Cached rather than recomputed, so it must be set in both the constructor and
			// Initialize.
			return _hashCode;
		}

		public string ToString(string format, IFormatProvider formatProvider)
		{
			if (_instrument == null)
				return String.Empty;
			// Only the exact format "d" yields the decimal. Every other format, including null,
			// returns the price string unchanged.
			if (format != null && format.Length == 1 && format[0] == 'd')
				return _priceDecimal.ToString(formatProvider);
			return _priceString;
		}

		private static void ThrowIfNotSameInstrument(ref Price price1, ref Price price2)
		{
			// Do not compare by value!
			if (!ReferenceEquals(price1.Instrument, price2.Instrument))
				throw new ArgumentException("Price instances do not belong to the same instrument", "price2");
		}
	}
}
