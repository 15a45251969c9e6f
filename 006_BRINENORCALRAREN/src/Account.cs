using System;

namespace BRINENOR.CALRAREN {
	/// <summary>
	/// Provides a representation of accounts used by adapters. Uniqueness of the account is
	/// determined by its <see cref="Identifier"/>. <see cref="Text"/> may be used to keep a
	/// more informative text for user perusal.
	/// </summary>
	[Serializable]
	public struct Account : IEquatable<Account>, IComparable<Account> {
		/// <summary>
		/// Both values live in one reference, so a default(Account) has a null _data and reports
		/// null for Identifier and Text.
		/// </summary>
		private readonly Tuple<string, string> _data;

		/// <summary>
		/// Constructs a new instance of the <see cref="Account"/> class. The value of
		/// <see cref="Text"/> is set to the value of <see cref="Identifier"/>.
		/// </summary>
		public Account(string identifier) : this(identifier, identifier) {
		}

		/// <summary>
		/// Constructs a new instance of the <see cref="Account"/> class.
		/// </summary>
		public Account(string identifier, string text) {
			// Both parts are required, so only a default(Account) can have a null Identifier or
			// Text.
			if(identifier == null) {
				throw new ArgumentNullException("identifier");
			}
			if(text == null) {
				throw new ArgumentNullException("text");
			}
			_data = Tuple.Create(identifier, text);
		}

		/// <summary>
		/// False only for default(Account), which never passed through a constructor.
		/// </summary>
		public bool IsValid {
			get { return _data != null; }
		}

		/// <summary>
		/// Gets the unique account identifier.
		/// </summary>
		public string Identifier {
			get {
				if(_data == null) {
					return null;
				}
				return _data.Item1;
			}
		}

		/// <summary>
		/// Gets the text form of the account. This is used to show informative text for
		/// the users and should never be used as a key.
		/// </summary>
		public string Text {
			get {
				if(_data == null) {
					return null;
				}
				return _data.Item2;
			}
		}

		public override int GetHashCode() {
			return _data.GetHashCodeShallow();
		}

		public override bool Equals(object obj) {
			return this.AreEqual(obj);
		}

		/// <summary>
		/// Returns null for a default account.
		/// </summary>
		public override string ToString() {
			return Text;
		}

		#region IEquatable<Account> Members

		/// <summary>
		/// Tuple equality compares both items, so two accounts are equal only when Identifier and
		/// Text both match.
		/// </summary>
		public bool Equals(Account other) {
			// A default account equals only another default account.
			if (_data == null) return other._data == null;
			return _data.Equals(other._data);
		}

		#endregion

		#region IComparable<Account> Members

		/// <summary>
		/// Orders by Text with ordinal comparison; a default account, whose Text is null, sorts
		/// below every valid account.
		/// </summary>
		public int CompareTo(Account other) {
			if (other.Text == null) {
				return 1;
			}
			return String.Compare(Text, other.Text, StringComparison.Ordinal);
		}

		#endregion

		#region Equality Members
		public static bool operator ==(Account accountA, Account accountB) {
			return accountA.Equals(accountB);
		}

		public static bool operator !=(Account accountA, Account accountB) {
			return !accountA.Equals(accountB);
		}

		public static bool operator <=(Account accountA, Account accountB) {
			return accountA.CompareTo(accountB) <= 0;
		}

		public static bool operator <(Account accountA, Account accountB) {
			return accountA.CompareTo(accountB) < 0;
		}

		public static bool operator >=(Account accountA, Account accountB) {
			return accountA.CompareTo(accountB) >= 0;
		}

		public static bool operator >(Account accountA, Account accountB) {
			return accountA.CompareTo(accountB) > 0;
		}
		#endregion
	}
}
