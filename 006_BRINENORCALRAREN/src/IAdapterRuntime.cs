using System;
using System.Windows.Threading;

namespace BRINENOR.CALRAREN
{
	/// <summary>
	/// IAdapter wrapper for adapter threads
	/// </summary>
	public interface IAdapterRuntime : System.IDisposable
	{
		/// <summary>
		/// Adapter that is being managed
		/// </summary>
		IAdapter Adapter { get; }

		/// <summary>
		/// Adapter information
		/// </summary>
		AdapterInfo Info { get; }

		/// <summary>
		/// Underlying Dispatcher Queue
		/// </summary>
		Dispatcher Dispatcher { get; }
	}
}
