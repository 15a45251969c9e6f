using System;

namespace BRINENOR.GK3.Controls.Filtering
{
	/// <summary>
	/// Represents a filter criterion which accepts strings which contains a given substring.
	/// </summary>
	[Serializable]
	internal struct StringContainsFilterCriterion : IFilterCriterion, IEquatable<StringContainsFilterCriterion>
	{
		/// <summary>
		/// A default instance has a null fragment. This is handled the same as an empty one in
		/// Accepts and GetHashCode.
		/// </summary>
		private readonly string _fragment;

		/// <summary>
		/// Gets the string fragment to filter by.
		/// </summary>
		public string Fragment
		{
			get { return _fragment; }
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="StringContainsFilterCriterion"/> structure.
		/// </summary>
		/// <param name="fragment">The string fragment to filter by.</param>
		public StringContainsFilterCriterion(string fragment)
		{
			_fragment = fragment;
		}

		/// <summary>
		/// Checks if the object is acceptable.
		/// </summary>
		/// <param name="value">The value to check.</param>
		/// <returns><see langword="true"/> if <paramref name="value"/> is acceptable.</returns>
		public bool Accepts(object value)
		{
			// A null or empty fragment accepts every value, including null.
			if (string.IsNullOrEmpty(_fragment))
			{
				return true;
			}

			// Non-string values are matched on their ToString text. For example, the int 1234 with
			// fragment "23" is accepted. A null value is rejected.
			string s = value as string ?? (value != null ? value.ToString() : null);
			if (s == null)
			{
				return false;
			}

			// The match is ordinal and culture-independent but ignores case, so "ABC" contains
			// "bc".
			return (s.IndexOf(_fragment, StringComparison.OrdinalIgnoreCase) != -1);
		}

		/// <summary>
		/// Implements the equality operator for <see cref="StringContainsFilterCriterion"/>.
		/// </summary>
		/// <param name="a">The first instance.</param>
		/// <param name="b">The second instance.</param>
		/// <returns><see langword="true"/> if <paramref name="a"/> and <paramref name="b"/> are equal; otherwise, <see langword="false"/>.</returns>
		public static bool operator ==(StringContainsFilterCriterion a, StringContainsFilterCriterion b)
		{
			// Equality is ordinal and case-sensitive. "Abc" and "abc" are therefore unequal
			// criteria, even though they accept the same values. Null and "" are also unequal,
			// though both accept everything.
			return (a._fragment == b._fragment);
		}

		/// <summary>
		/// Implements the inequality operator for <see cref="StringContainsFilterCriterion"/>.
		/// </summary>
		/// <param name="a">The first instance.</param>
		/// <param name="b">The second instance.</param>
		/// <returns><see langword="true"/> if <paramref name="a"/> and <paramref name="b"/> are not equal; otherwise, <see langword="false"/>.</returns>
		public static bool operator !=(StringContainsFilterCriterion a, StringContainsFilterCriterion b)
		{
			return (a._fragment != b._fragment);
		}

		/// <summary>
		/// Gets a suitable hash code for this object.
		/// </summary>
		/// <returns>A value suitable for use in hashlike collection types.</returns>
		public override int GetHashCode()
		{
			// A null fragment hashes to 0, so a default instance can still be used as a key.
			return ((_fragment != null) ? _fragment.GetHashCode() : 0);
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
		public bool Equals(StringContainsFilterCriterion other)
		{
			return (_fragment == other._fragment);
		}
	}
}
