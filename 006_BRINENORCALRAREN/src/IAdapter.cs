using System;
using BRINENOR.CALRAREN.Enumeration;

namespace BRINENOR.CALRAREN
{
	#region IAdapter

	/// <summary>
	/// Public interface for IAdapter
	/// </summary>
	[System.Security.SuppressUnmanagedCodeSecurity]
	public interface IAdapter : IAccountProvider, System.IDisposable
	{
		/// <summary>
		/// Adapter information description
		/// </summary>
		AdapterInfo Info { get; set; }

		/// <summary>
		/// True if connection is up
		/// </summary>
		bool Connected { get; }

		/// <summary>
		/// True if auto-reconnect is enabled
		/// </summary>
		bool AutoReconnect { get; }

		/// <summary>
		/// Returns the reason why the adapter was disconnected
		/// </summary>
		AdapterDisconnectReason DisconnectReason { get; }

		/// <summary>
		/// Called when formally closing the adapter
		/// </summary>
		void Close();

		/// <summary>
		/// Begin opening the specified instrument
		/// </summary>
		/// <param name="instrument">Instrument to open</param>
		void BeginOpenInstrument(IInstrumentAdapter instrument);

		/// <summary>
		/// Retrieve the specified instrument facet
		/// </summary>
		/// <param name="basis">Instrument identification (including facet of facets)</param>
		/// <returns>Instrument facet found</returns>
		InstrumentFacet GetInstrumentFacet(InstrumentIdentifier basis);

		/// <summary>
		/// Occurs when the adapter is closing
		/// </summary>
		event System.EventHandler<EventArgs<AdapterInfo>> Closing;

		/// <summary>
		/// Occurs when the adapter is closed
		/// </summary>
		event System.EventHandler<EventArgs<AdapterInfo>> Closed;

		/// <summary>
		/// Occurs when the adapter has opened successfully
		/// </summary>
		event System.EventHandler<EventArgs<AdapterInfo>> Opened;

		/// <summary>
		/// Occurs periodically when the adapter has been idle
		/// </summary>
		event System.EventHandler IdleTick;

		/// <summary>
		/// Event notification
		/// </summary>
		event BRINENOR.CALRAREN.Event.InstrumentEventHandler InstrumentSubscribed;
	}

	#endregion
}
