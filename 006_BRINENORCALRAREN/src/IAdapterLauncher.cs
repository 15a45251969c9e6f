namespace BRINENOR.CALRAREN
{
	/// <summary>
	/// MarketPrice adapter launcher
	/// </summary>
    [System.Security.SuppressUnmanagedCodeSecurity]
	public interface IAdapterLauncher
	{
		/// <summary>
		/// Launches a market data/price adapter/price source
		/// </summary>
		/// <param name="adapterInfo">Adapter connection information</param>
		/// <param name="offlineConfig">Optional offline config parameters</param>
		/// <returns>New adapter</returns>
		IAdapter Launch(AdapterInfo adapterInfo, object offlineConfig);
	}
}
