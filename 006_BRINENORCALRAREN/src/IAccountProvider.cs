using System.Collections.Generic;

namespace BRINENOR.CALRAREN
{
	#region IAccountProvider

	/// <summary>
	/// Public interface for IAccountProvider
	/// </summary>
	public interface IAccountProvider
	{
		/// <summary>
		/// List of valid Account
		/// </summary>
		IList<Account> Accounts { get; }

		/// <summary>
		/// Gets or sets the default account.
		/// An account can be specified from Accounts collection or provided by the underlying adapter
		/// </summary>
		Account DefaultAccount { get; set; }

		/// <summary>
		/// true if setting DefaultAccount does nothing, false otherwise
		/// </summary>
		bool IsDefaultAccountReadOnly { get; }

		/// <summary>
		/// Notification
		/// </summary>
		event System.EventHandler AccountsChanged;
	}

	#endregion
}
