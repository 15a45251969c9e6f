using BRINENOR.CALRAREN;
using BRINENOR.GK3.Adapters.XTAPI_Adapter;
using JALVANEX;

// The core finds the adapter by this attribute; its name is the assembly's, which names the
// adapter's thread. Facets are exchange, product type, product and contract.
[assembly: Adapter("XTAPI", typeof(XTAPILauncher), "{3}", "{0} {1} {3}", typeof(XTAPIConfig), UserSession.Service.XT)]
