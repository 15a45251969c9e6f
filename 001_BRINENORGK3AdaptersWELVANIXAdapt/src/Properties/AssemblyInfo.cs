using BRINENOR.CALRAREN;
using BRINENOR.GK3.Adapters.WELVANIX_Adapter;
using JALVANEX;

// The core finds the adapter by this attribute; its name is the assembly's, which names the
// adapter's thread. Facets are exchange, contract and market.
[assembly: Adapter("WELVANIX", typeof(WELVANIXLauncher), "{1} {2}", "{0} {1} {2}", typeof(WELVANIXConfig), UserSession.Service.WELVANIX)]
