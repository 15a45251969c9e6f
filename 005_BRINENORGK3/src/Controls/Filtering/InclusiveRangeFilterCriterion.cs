using System;

namespace BRINENOR.GK3.Controls.Filtering
{
	/// <summary>
	/// Represents an inclusive range-based filter criterion.
	/// </summary>
	/// <typeparam name="T">The value type.</typeparam>
	[Serializable]
	internal struct InclusiveRangeFilterCriterion<T> : IFilterCriterion, IEquatable<InclusiveRangeFilterCriterion<T>>
		where T : struct, IEquatable<T>, IComparable<T>
	{
		/// <summary>
		/// The constructors keep _minimum from comparing greater than _maximum. A default instance
		/// has both fields at default(T), so it also satisfies this.
		/// </summary>
		private T _minimum;
		private T _maximum;

		/// <summary>
		/// Gets the minimum value to filter by.
		/// </summary>
		public T Minimum
		{
			get { return _minimum; }
		}

		/// <summary>
		/// Gets the maximum value to filter by.
		/// </summary>
		public T Maximum
		{
			get { return _maximum; }
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="InclusiveRangeFilterCriterion{T}"/> structure.
		/// </summary>
		/// <param name="value">The value to filter against.</param>
		public InclusiveRangeFilterCriterion(T value)
		{
			// Builds a range of one value, so only values equal to it fall inside. For example, 5
			// gives the range 5..5.
			_minimum = value;
			_maximum = value;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="InclusiveRangeFilterCriterion{T}"/> structure.
		/// </summary>
		/// <param name="minimum">The minimum value to filter by.</param>
		/// <param name="maximum">The maximum value to filter by.</param>
		/// <exception cref="ArgumentOutOfRangeException">
		/// <paramref name="maximum"/> was less than <paramref name="minimum"/>.
		/// </exception>
		public InclusiveRangeFilterCriterion(T minimum, T maximum)
		{
			// Only a strictly greater minimum is rejected, so equal bounds are allowed. For
			// example, (3, 3) is accepted, but (4, 3) throws.
			if (minimum.CompareTo(maximum) > 0)
			{
				throw new ArgumentOutOfRangeException("maximum", "maximum is less than minimum");
			}

			_minimum = minimum;
			_maximum = maximum;
		}

		/// <summary>
		/// A value passes when it lies from Minimum to Maximum, both included. Null, or a value of
		/// another type, does not pass; a number of another type (the numeric columns are filtered
		/// with a decimal range) is taken as T.
		/// </summary>
		public bool Accepts(object value)
		{
			if (value != null && !(value is T) && value.GetType().IsPrimitive) value = Convert.ChangeType(value, typeof(T));
			return value is T && ((T)value).CompareTo(_minimum) >= 0 && ((T)value).CompareTo(_maximum) <= 0;
		}

		/// <summary>
		/// Implements the equality operator for <see cref="InclusiveRangeFilterCriterion{T}"/>.
		/// </summary>
		/// <param name="a">The first instance.</param>
		/// <param name="b">The second instance.</param>
		/// <returns><see langword="true"/> if <paramref name="a"/> and <paramref name="b"/> are equal; otherwise, <see langword="false"/>.</returns>
		public static bool operator ==(InclusiveRangeFilterCriterion<T> a, InclusiveRangeFilterCriterion<T> b)
		{
			// This operator compares with CompareTo, while Equals(InclusiveRangeFilterCriterion)
			// uses T.Equals. The two agree only where T's CompareTo and Equals agree.
			return
				a._minimum.CompareTo(b._minimum) == 0 &&
				a._maximum.CompareTo(b._maximum) == 0;
		}

		/// <summary>
		/// Implements the inequality operator for <see cref="InclusiveRangeFilterCriterion{T}"/>.
		/// </summary>
		/// <param name="a">The first instance.</param>
		/// <param name="b">The second instance.</param>
		/// <returns><see langword="true"/> if <paramref name="a"/> and <paramref name="b"/> are not equal; otherwise, <see langword="false"/>.</returns>
		public static bool operator !=(InclusiveRangeFilterCriterion<T> a, InclusiveRangeFilterCriterion<T> b)
		{
			return !(a == b);
		}

		/// <summary>
		/// Gets a suitable hash code for this object.
		/// </summary>
		/// <returns>A value suitable for use in hashlike collection types.</returns>
		public override int GetHashCode()
		{
			// Both bounds feed the hash, the same fields that Equals compares, so equal criteria
			// get equal hash codes.
			return HashCodeHelper.CombineHashCodes(_minimum.GetHashCode(), _maximum.GetHashCode());
		}

		/// <summary>
		/// Determines whether the specified object is equivalent to this one.
		/// </summary>
		/// <param name="obj">The object to check for equality.</param>
		/// <returns><see langword="true"/> if <paramref name="obj"/> is equivalent to this instance; otherwise, <see langword="false"/>.</returns>
		public override bool Equals(object obj)
		{
			return EquatableHelper.AreEqual(this, obj);
		}

		/// <summary>
		/// Indicates whether the current instance is equal to another instance of the same type.
		/// </summary>
		/// <param name="other">An instance to compare with this one.</param>
		/// <returns><see langword="true"/> if the current instance is equal to the other parameter; otherwise, <see langword="false"/>.</returns>
		public bool Equals(InclusiveRangeFilterCriterion<T> other)
		{
			return
				_minimum.Equals(other._minimum) &&
				_maximum.Equals(other._maximum);
		}
	}
}
