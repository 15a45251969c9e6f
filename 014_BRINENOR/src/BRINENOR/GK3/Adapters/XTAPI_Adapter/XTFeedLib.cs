using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace BRINENOR.GK3.Adapters.XTAPI_Adapter
{       
	#region Imports from XTAPI

	#region enums

	/// <summary>
	/// Order status values
	/// </summary>
	internal enum TTOrdStatus
	{
		/// <summary>
		/// Void - unused for now
		/// </summary>
		Void = 0,
		/// <summary>
		/// Status codes from 8200 up follow the API's numbering and must keep these exact values,
		/// since they are compared with raw status numbers.
		/// </summary>
		New = 8200,
		Accepted = 8201,
		OK = 8202,
		/// <summary>
		/// XTFilled - full fill
		/// </summary>
		XTFilled = 8203,
		Hold = 8204,
		Deleted = 8205,
		Expired = 8206,
		Rejected = 8207,
		Resubmitted = 8208,
		/// <summary>
		/// Unknown sits apart at 8299, outside the run from New to Resubmitted.
		/// </summary>
		Unknown = 8299,
	}


	/// <summary>
	/// Instrument status codes
	/// Status is an active status that can change from one value to another during normal processing
	/// </summary>
	internal enum XTInstrumentStatus
	{		
		/// <summary>
		/// Unknown
		/// </summary>
		Unknown = 0,
		/// <summary>
		/// PreTrading
		/// </summary>
		PreTrading = 1,
		/// <summary>
		/// Trading
		/// </summary>
		Trading = 2,
		/// <summary>
		/// FastMarket
		/// </summary>
		FastMarket = 3,
		/// <summary>
		/// Auction
		/// </summary>
		Auction = 4,
		/// <summary>
		/// PostTrading
		/// </summary>
		PostTrading = 5,
		/// <summary>
		/// Closed
		/// </summary>
		Closed = 6,
		/// <summary>
		/// NonTradable
		/// </summary>
		NonTradeable = 7,
		/// <summary>
		/// PreOpen
		/// </summary>
		PreOpen = 8,
		/// <summary>
		///  Freeze
		/// </summary>
		Freeze = 9,
		/// <summary>
		/// Expired
		/// </summary>
		Expired = 10,
		/// <summary>
		/// OpeningAuction
		/// </summary>
		OpeningAuction = 11,
		/// <summary>
		/// ClosingAuction
		/// </summary>
		ClosingAuction = 12,
		/// <summary>
		/// Reserve
		/// </summary>
		Reserve = 13		
	}

	/// <summary>
	/// Product types (value for "PROD_TYPE" key)
	/// </summary>
	internal enum TTProductType
	{
	    /// <summary>
	    /// Values must match the API's product type numbers exactly, since they are read from and
	    /// written to the PROD_TYPE key.
	    /// </summary>
	    TT_PROD_TYPES_ALL       = -1,  // all types
	            
	    TT_PROD_INVALID         = 0, 
	    TT_PROD_FUTURE          = 1,  
	    TT_PROD_FSPREAD         = 2,
	    TT_PROD_OPTION          = 3,
	    TT_PROD_OSTRATEGY       = 4,
	    TT_PROD_STOCK           = 5,
	    TT_PROD_BOND            = 6,
	    TT_PROD_SWAP            = 7,
	    TT_PROD_WARRANT         = 8,

	    /// <summary>
	    /// ACTIVE and AUCTION share the value 9, so a value of 9 cannot tell them apart and either
	    /// name may be shown for it.
	    /// </summary>
	    TT_PROD_ACTIVE          = 9,
	    TT_PROD_AUCTION         = 9,   // work together

		TT_PROD_WI          = 10,  // when-issued aka emerging aka pre-market

	    /// <summary>
	    /// Values 11 to 14 are for datafeed use only, not for choosing instruments through XTAPI.
	    /// </summary>
	    TT_PROD_ROLL        = 11,  // these are for datafeed use only,
	    TT_PROD_SWAP_ANCHOR = 12,  // not XTAPI
	    TT_PROD_YIELD_CURVE = 13,  // do not use for instrument selecting 
	    TT_PROD_BILL        = 14,  //

	    TT_PROD_UNDER_2YR   = 15, 
	    TT_PROD_2YR         = 16,
	    TT_PROD_2YR_SWAP    = 17,
	    TT_PROD_2YR_BASIS   = 18,
     
	    TT_PROD_5YR         = 19,
	    TT_PROD_5YR_SWAP    = 20,
	    TT_PROD_5YR_BASIS   = 21,
	            
	    TT_PROD_10YR        = 22,
	    TT_PROD_10YR_SWAP   = 23,
	    TT_PROD_10YR_BASIS  = 24,
	            
	    TT_PROD_30YR          = 25,
	    TT_PROD_30YR_SWAP     = 26,
	    TT_PROD_30YR_CALLABLE = 27,
	    TT_PROD_30YR_BASIS    = 28,
		TT_PROD_30YR_OTR_SWAP = 29,

		TT_PROD_ENERGY = 30,

		/// <summary>
		/// FOREX and AUTOSPREADER need the XTAPI version marked here, so an older API may not
		/// return these values.
		/// </summary>
		TT_PROD_FOREX        = 31,  // TT XTAPI 2.34 and higher

		TT_PROD_AUTOSPREADER = 32,  // TT XTAPI 2.34 and higher

		/// <summary>
		/// NDF, like FOREX, keeps its upper-case name in GetIdentifier.
		/// </summary>
		TT_PROD_NDF          = 33,  // TT Talisman CME + ICE	
	    
	}
	#endregion

	#endregion
}

namespace XTAPI
{
	#region Imports from XTAPI

	#region interfaces

	#region ITTCustomerProfile
	/// <summary>
	/// Defines the interface for customer profile.
	/// </summary>
	[ComImport, Guid("6E19CBF5-D0C8-46F6-B0C9-EFD35B6229E2")]
	public interface ITTCustomerProfile
	{
		/// <summary>
		/// String. 
		/// </summary>
		[DispId(1)]
		string Customer{[return: MarshalAs(UnmanagedType.BStr)] get;}

		/// <summary>
		/// String. 
		/// </summary>
		[DispId(5)]
		string Acct{[return: MarshalAs(UnmanagedType.BStr)] get;}

		/// <summary>
		/// String. 
		/// </summary>
		[DispId(6)]
		string AcctType{[return: MarshalAs(UnmanagedType.BStr)] get;}

		/// <summary>
		/// String 
		/// </summary>
		[DispId(7)]
		string GiveUp{[return: MarshalAs(UnmanagedType.BStr)] get;}

		/// <summary>
		/// String 
		/// </summary>
		[DispId(8)]
		string FFT2{[return: MarshalAs(UnmanagedType.BStr)] get;}

		/// <summary>
		/// String 
		/// </summary>
		[DispId(9)]
		string FFT3{[return: MarshalAs(UnmanagedType.BStr)] get;}
	}
    #endregion

	#region ITTInstrObj
	/// <summary>
	/// Defines the interface for the instrument object. 
	/// </summary>
	[ComImport, Guid("98B8AE24-466F-11D6-A27B-00B0D0F3CCA6")]
	public interface ITTInstrObj
	{
		/// <summary>
		/// String	
		/// </summary>
		[DispId(1)]
		string Alias{[return: MarshalAs(UnmanagedType.BStr)] get; [param: In, MarshalAs(UnmanagedType.BStr)] set;}

		/// <summary>
		/// String	
		/// </summary>
		[DispId(2)]
		string Exchange{[return: MarshalAs(UnmanagedType.BStr)] get; [param: In, MarshalAs(UnmanagedType.BStr)] set;}

		/// <summary>
		/// String	
		/// </summary>
		[DispId(3)]
		string Product{[return: MarshalAs(UnmanagedType.BStr)] get; [param: In, MarshalAs(UnmanagedType.BStr)] set;}

		/// <summary>
		/// String	
		/// </summary>
		[DispId(4)]
		string ProdType{[return: MarshalAs(UnmanagedType.BStr)] get; [param: In, MarshalAs(UnmanagedType.BStr)] set;}

		/// <summary>
		/// String	
		/// </summary>
		[DispId(5)]
		string Contract{[return: MarshalAs(UnmanagedType.BStr)] get; [param: In, MarshalAs(UnmanagedType.BStr)] set;}

		/// <summary>
		/// String	
		/// </summary>
		[DispId(6)]
		string SeriesKey{[return: MarshalAs(UnmanagedType.BStr)] get; [param: In, MarshalAs(UnmanagedType.BStr)] set;}

		/// <summary>
		/// Open book describing instrument
		/// </summary>
		[DispId(7)]
		void Open([In, Optional, DefaultParameterValue(0)] int bDepth);

		/// <summary>
		/// Retrieve value of instrument key
		/// </summary>
		[DispId(8), IndexerName("Get")]
		object this[[ MarshalAs(UnmanagedType.Struct), In] object vKey]{[return: MarshalAs(UnmanagedType.Struct)] get;}

		/// <summary>
		/// Declared as a method rather than an indexed property so the optional output type can be
		/// left out. lTickOffset moves the price by that many ticks.
		/// </summary>
		[DispId(13), SpecialName]
		[return: MarshalAs(UnmanagedType.Struct)]
		object get_TickPrice([In, MarshalAs(UnmanagedType.Struct)] object vValue, int lTickOffset, [In, MarshalAs(UnmanagedType.BStr), Optional] string sOutType);
		/// <summary>
		/// Rounds a price using the given rounding type. The optional sOutType selects the output
		/// format.
		/// </summary>
		[DispId(104), SpecialName]
		[return: MarshalAs(UnmanagedType.Struct)]
		object get_RoundPrice([In, MarshalAs(UnmanagedType.Struct)] object vValue, enumRoundPriceType roundPriceType, [In, MarshalAs(UnmanagedType.BStr), Optional] string sOutType);
		
		/// <summary>
		/// A nonzero value asks for implied prices to be merged into the direct book.
		/// </summary>
		[DispId(106)]
		int MergeImpliedsIntoDirect {get;set;}

		/// <param name="vPrice">Price</param>
		/// <returns>1 if price legal; 0 otherwise</returns>
		[DispId(107), SpecialName]
		int get_IsTradablePrice([In, MarshalAs(UnmanagedType.Struct)] object vPrice);
	}
    #endregion

	#region ITTOrderSet
	/// <summary>
	/// Defines the interface for the order management interface.
	/// </summary>
	[ComImport, Guid("53EF4247-66B4-11D6-A287-00B0D0F3CCA6")]
	public interface ITTOrderSet : System.Collections.IEnumerable
	{
		/// <summary>
		/// Open book describing order
		/// </summary>
		[DispId(2)]
		void Open([In, Optional, MarshalAs(UnmanagedType.Struct)]object bEnableOrderSend);

		/// <summary>
		/// This method must be called when finished using the service (not required if Open was called with no arguments)
		/// </summary>
		[DispId(4)]
		void Close();

		/// <summary>
		/// Send a new order
		///	</summary>
		/// <param name="pOrderProfile">An interface to the user profile to send with the order.</param>
		[DispId(7), IndexerName("SendOrder")]
		int this[[In, MarshalAs(UnmanagedType.Interface)] TTOrderProfile pOrderProfile]{get;}

		/// <summary>
		/// Key and value are passed as variants, so the types handed in must be ones the COM side
		/// accepts for that key.
		/// </summary>
		[DispId(9)]
		void Set([MarshalAs(UnmanagedType.Struct), In] object vKey, [MarshalAs(UnmanagedType.Struct), In] object newVal);
		
		/// <summary>
		/// These flags are ints rather than bools because the COM interface uses ints; nonzero
		/// means enabled.
		/// </summary>
		[DispId(13)]
		int EnableOrderFillData {get;set;}
		
		[DispId(14)]
		int EnableOrderSend {get;set;}

		/// <summary>
		/// Updates an existing order with new values.
		/// </summary>
		/// <param name="pOrderProfile">An interface to the user profile to send with the order.</param>
		/// <param name="bCancelReplace">Parameter no longer used.</param>
		[DispId(18)]
		void UpdateOrder([In, MarshalAs(UnmanagedType.Interface)]TTOrderProfile pOrderProfile, [In, Optional,DefaultParameterValue(0)] int bCancelReplace);

		/// <summary>
		/// The site key is passed as an ANSI string, not a BSTR, unlike the other string parameters
		/// here.
		/// </summary>
		[DispId(28), SpecialName]
		[return: MarshalAs(UnmanagedType.Struct)]
		object get_SiteKeyLookup([In, MarshalAs(UnmanagedType.LPStr)] string sSiteKey);
        
		[DispId(29)]
		int EnableOrderUpdateData { get; set; }

		/// <summary>
		/// Each read may return a different tracker object, so read it once and keep the result.
		/// </summary>
		[DispId(30)]
		TTOrderTrackerObj NextOrderTracker{[return: MarshalAs(UnmanagedType.Interface)] get;}

		/// <summary>
		/// Controls how order status changes are reported through the order set events.
		/// </summary>
		[DispId(109)]
		enumOrderStatusNotifyMode OrderStatusNotifyMode {get;set;}
	}
    #endregion

	#endregion

	#region events

	#region _ITTDropHandlerEvents
	/// <summary>
	/// Defines the interface for the _ITTDropHandlerEvents events. 
	/// </summary>
	[TypeIdentifier("98b8ae14-466f-11d6-a27b-00b0d0f3cca6", "XTAPI._ITTDropHandlerEvents_OnNotifyDropEventHandler")]
	public delegate void _ITTDropHandlerEvents_OnNotifyDropEventHandler();

	#endregion

	#region _ITTInstrNotifyEvents
	/// <summary>
	/// Defines the interface for the _ITTInstrNotifyEvents events. 
	/// </summary>
	[TypeIdentifier("98b8ae14-466f-11d6-a27b-00b0d0f3cca6", "XTAPI._ITTInstrNotifyEvents_OnNotifyDepthDataEventHandler")]
	public delegate void _ITTInstrNotifyEvents_OnNotifyDepthDataEventHandler([In, MarshalAs(UnmanagedType.Interface)] TTInstrNotify pNotify, [In, MarshalAs(UnmanagedType.Interface)] TTInstrObj pInstr);

	/// <summary>
	/// The found and not-found handlers share one signature. Both receive the notifier and the
	/// instrument that was asked for.
	/// </summary>
	[TypeIdentifier("98b8ae14-466f-11d6-a27b-00b0d0f3cca6", "XTAPI._ITTInstrNotifyEvents_OnNotifyFoundEventHandler")]
	public delegate void _ITTInstrNotifyEvents_OnNotifyFoundEventHandler([In, MarshalAs(UnmanagedType.Interface)] TTInstrNotify pNotify, [In, MarshalAs(UnmanagedType.Interface)] TTInstrObj pInstr);

	/// <summary>
	/// On not-found the instrument carries only the fields that were set for the lookup.
	/// </summary>
	[TypeIdentifier("98b8ae14-466f-11d6-a27b-00b0d0f3cca6", "XTAPI._ITTInstrNotifyEvents_OnNotifyNotFoundEventHandler")]
	public delegate void _ITTInstrNotifyEvents_OnNotifyNotFoundEventHandler([In, MarshalAs(UnmanagedType.Interface)] TTInstrNotify pNotify, [In, MarshalAs(UnmanagedType.Interface)] TTInstrObj pInstr);

	[TypeIdentifier("98b8ae14-466f-11d6-a27b-00b0d0f3cca6", "XTAPI._ITTInstrNotifyEvents_OnNotifyUpdateEventHandler")]
	public delegate void _ITTInstrNotifyEvents_OnNotifyUpdateEventHandler([In, MarshalAs(UnmanagedType.Interface)] TTInstrNotify pNotify, [In, MarshalAs(UnmanagedType.Interface)] TTInstrObj pInstr);
	#endregion

	#region _ITTOrderSetEvents

	/// <summary>
	/// Defines the interface for the _ITTOrderSetEvents events. 
	/// </summary>
	[TypeIdentifier("98b8ae14-466f-11d6-a27b-00b0d0f3cca6", "XTAPI._ITTOrderSetEvents_OnOrderFillBlockEndEventHandler")]
	public delegate void _ITTOrderSetEvents_OnOrderFillBlockEndEventHandler();

	/// <summary>
	/// Defines the interface for the _ITTOrderSetEvents events. 
	/// </summary>
	[TypeIdentifier("98b8ae14-466f-11d6-a27b-00b0d0f3cca6", "XTAPI._ITTOrderSetEvents_OnOrderFillBlockStartEventHandler")]
	public delegate void _ITTOrderSetEvents_OnOrderFillBlockStartEventHandler();

	/// <summary>
	/// Defines the interface for the _ITTOrderSetEvents events. 
	/// </summary>
	[TypeIdentifier("98b8ae14-466f-11d6-a27b-00b0d0f3cca6", "XTAPI._ITTOrderSetEvents_OnOrderFillDataEventHandler")]
	public delegate void _ITTOrderSetEvents_OnOrderFillDataEventHandler([In, MarshalAs(UnmanagedType.Interface)] TTFillObj pFillObj);

	#endregion
	#endregion
	#endregion
}
