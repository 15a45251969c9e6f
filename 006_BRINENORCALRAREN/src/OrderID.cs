using System;

namespace BRINENOR.CALRAREN
{
	/// <summary>
	/// Identifies a server side entity (an order, order list, order group or batch). Values are server-assigned and
	/// guaranteed unique. There are no relationships between the different entity types.
	/// </summary>
	[Serializable]
	public struct OrderID : IEquatable<OrderID>, IComparable, IComparable<OrderID>
	{
		/// <summary>
		/// A default OrderID has a null value, and so does any instance built from null.
		/// </summary>
		private readonly string _value;

		/// <summary>
		/// Gets the literal ID value.
		/// </summary>
		public string Value
		{
			get { return _value; }
		}

		public OrderID(string value)
		{
			this._value = value;
		}

		public bool Equals(OrderID other)
		{
			return EquatableHelper.AreEqual(_value, other._value);
		}

		public int CompareTo(object obj)
		{
			// A boxed OrderID unboxes here. Null or any other type yields null, so this throws
			// rather than ranking null first.
			var value = obj as OrderID?;
			if (value == null)
				throw new ArgumentException("obj is not of type " + typeof(OrderID).FullName, "obj");
			return CompareTo(value.Value);
		}

		public int CompareTo(OrderID other)
		{
			// Ordinal, case-sensitive comparison. A null value sorts before any non-null value.
			return String.Compare(_value, other._value, StringComparison.Ordinal);
		}

		public override bool Equals(object obj)
		{
			return EquatableHelper.AreEqual(this, obj);
		}

		public override int GetHashCode()
		{
			// Keeps default instances hashable, since their value is null.
			if (_value == null)
				return Int32.MaxValue;
			return _value.GetHashCode();
		}

		public override string ToString()
		{
			// Returns null for a default instance.
			return _value;
		}

		public static bool operator ==(OrderID a, OrderID b)
		{
			return a.Equals(b);
		}

		public static bool operator !=(OrderID a, OrderID b)
		{
			return !a.Equals(b);
		}
	}
}
