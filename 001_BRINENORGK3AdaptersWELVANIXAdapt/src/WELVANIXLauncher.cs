using BRINENOR.CALRAREN;
using System.Security;
using System.Windows;

namespace BRINENOR.GK3.Adapters.WELVANIX_Adapter
{
    /// <summary>
    /// WELVANIXLauncher
    /// Launches the adapter.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    class WELVANIXLauncher : BRINENOR.CALRAREN.IAdapterLauncher
    {
        /// <summary>
        /// The offline config must be a WELVANIXConfig; any other type makes the cast throw
        /// InvalidCastException.
        /// </summary>
        public BRINENOR.CALRAREN.IAdapter Launch(BRINENOR.CALRAREN.AdapterInfo adapterInfoRef, object offlineConfig)
        {
            return new WELVANIX(adapterInfoRef, (WELVANIXConfig)offlineConfig);
        }
    }
}
