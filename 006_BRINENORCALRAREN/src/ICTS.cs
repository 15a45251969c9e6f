using System.Windows;

namespace BRINENOR.CALRAREN
{
	#region ICTS

	/// <summary>
	/// Debugging information interface
	/// </summary>
	public interface ICTS
	{
		/// <summary>
		/// Dump instrument information
		/// </summary>
		void DumpInstruments();

		/// <summary>
		/// Dump unloaded instrument information
		/// </summary>
		void DumpUnloadedInstruments();
	}

	#endregion
}
