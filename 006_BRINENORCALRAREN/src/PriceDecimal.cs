/*
 * Pairs a double price with a PriceDecimalType tag that says whether it is a Default or Custom
 * price. Equality and hashing use both the number and the tag. Ordering, formatting and the
 * implicit conversion to double use only the number. The Empty instance skips the constructor's
 * tag check.
 */
using System;
using System.Diagnostics;

namespace BRINENOR.CALRAREN {
    [Serializable]
    [DebuggerDisplay("{Value}, Type={Type, nq}")]
    public struct PriceDecimal : IEquatable<PriceDecimal>, IComparable<PriceDecimal>, IFormattable {
        private readonly double _value;
        private readonly PriceDecimalType _type;


        /*==========[ STATIC PROPERTIES ]==========*/
        public static PriceDecimal Empty { get { return new PriceDecimal(); } }
        public static PriceDecimal Default(double value) { return new PriceDecimal(value, PriceDecimalType.Default); }
        public static PriceDecimal Custom(double value) { return new PriceDecimal(value, PriceDecimalType.Custom); }


        /*==========[ CONSTRUCTORS ]==========*/
        public PriceDecimal(double value, PriceDecimalType type) {
            // Any tag other than Default or Custom throws, None included, so only the
            // parameterless instance can hold an unchecked tag.
            switch (type) {
                case PriceDecimalType.Default:
                case PriceDecimalType.Custom:
                    _type = type;
                    _value = value;
                    break;
                default:
                    throw new ArgumentOutOfRangeException("type", "type contains an unsupported value");
            }
        }


        /*==========[ PROPERTIES ]==========*/
        public double Value { get { return _value; } }
        public PriceDecimalType Type { get { return _type; } }

        public bool IsEmpty { get { return _type == PriceDecimalType.None; } }
        public bool HasFiniteValue { get { return _value.IsFinite(); } }


        /*==========[ EQUALS ]==========*/
        public override bool Equals(object obj) { return this.AreEqual(obj); }
        /// <summary>
        /// Hashes both fields, matching Equals, which needs both to match.
        /// </summary>
        public override int GetHashCode() { return HashCodeHelper.GetHashCodeShallow(_value, _type); }


        /*==========[ TO STRING ]==========*/
        public override string ToString() { return _value.ToString(); }
        public string ToString(string format) { return _value.ToString(format); }
        public string ToString(IFormatProvider formatProvider) { return _value.ToString(formatProvider); }
        public string ToString(string format, IFormatProvider formatProvider) { return _value.ToString(format, formatProvider); }


        /*==========[ INTERFACES ]==========*/
        public bool Equals(PriceDecimal other) {
            // Default(2.5) and Custom(2.5) are unequal here, although CompareTo returns 0 for
            // them.
            if (_type != other._type) return false;
            // double.Equals treats NaN as equal to NaN, so two NaN prices with the same tag
            // compare equal.
            return _value.Equals(other._value);
        }

        public int CompareTo(PriceDecimal other) { return _value.CompareTo(other._value); }
        
        
        /*==========[ OPERATORS ]==========*/
        public static bool operator ==(PriceDecimal a, PriceDecimal b) { return a.Equals(b); }
        public static bool operator !=(PriceDecimal a, PriceDecimal b) { return !a.Equals(b); }
        /// <summary>
        /// Converting drops the tag, so comparisons made on the double ignore it.
        /// </summary>
        public static implicit operator double(PriceDecimal a) { return a._value; }
    }
}
