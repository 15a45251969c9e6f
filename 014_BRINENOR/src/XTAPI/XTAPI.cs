/*
 * Declares managed views of COM types from a single type library, identified by the scope GUID
 * shared by every TypeIdentifier attribute: two event-handler delegates for order-set events and
 * five enums of gate, order and rounding codes. The runtime treats each type as equivalent to any
 * other type carrying the same scope and identifier, so instances can pass between assemblies as
 * one type. Enum values cross the COM boundary as plain integers, so their numbers must not
 * change.
 */
namespace XTAPI
{
    /// <summary>
    /// The argument arrives as a COM interface pointer and is marshalled to a TTOrderObj before the
    /// handler runs.
    /// </summary>
    [System.Runtime.InteropServices.TypeIdentifier("98b8ae14-466f-11d6-a27b-00b0d0f3cca6", "XTAPI._ITTOrderSetEvents_OnOrderRejectedEventHandler")]
    public delegate void _ITTOrderSetEvents_OnOrderRejectedEventHandler([System.Runtime.InteropServices.In] [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)] TTOrderObj pRejectedOrderObj);

    /// <summary>
    /// The handler receives the whole TTOrderSet rather than a single order.
    /// </summary>
    [System.Runtime.InteropServices.TypeIdentifier("98b8ae14-466f-11d6-a27b-00b0d0f3cca6", "XTAPI._ITTOrderSetEvents_OnOrderSetUpdateEventHandler")]
    public delegate void _ITTOrderSetEvents_OnOrderSetUpdateEventHandler([System.Runtime.InteropServices.In] [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)] TTOrderSet pOrderSet);

    /// <summary>
    /// Each nonzero value is a distinct power of two, so states can be combined with OR. For
    /// example, GATE_XT_CONNECT | GATE_XT_AVAILABLE gives 33, and (status &amp; GATE_XT_AVAILABLE)
    /// != 0 tests for one bit.
    /// </summary>
    [System.Runtime.InteropServices.TypeIdentifier("98b8ae14-466f-11d6-a27b-00b0d0f3cca6", "XTAPI.enumGateStatus")]
    [System.Runtime.InteropServices.Guid("E02B87C7-3127-4566-8D8A-DF13BFF54056")]
    public enum enumGateStatus
    {
        /// <summary>
        /// Zero has no bit set, so a bitwise AND test can never detect it; compare for equality
        /// instead.
        /// </summary>
        GATE_INIT = 0,
        GATE_XT_CONNECT = 1,
        GATE_XT_CLOSED = 2,
        GATE_XT_EXCHANGE = 4,
        GATE_XT_CUSTLIST = 8,
        GATE_XT_UNAVAILABLE = 16,
        GATE_XT_AVAILABLE = 32,
        GATE_XTAPI_SERVERMODE = 64,
        GATE_CURRENCY_TABLE = 128,
        GATE_LOAD_WORKSPACE = 256,
        GATE_SAVE_WORKSPACE = 512,
        GATE_TT_TRADER_MODE = 1024,
        GATE_CLOSE_ALL_WINDOWS = 2048,
        GATE_XTAPI_VERSION_REJECT = 4096
    }

    [System.Runtime.InteropServices.TypeIdentifier("98b8ae14-466f-11d6-a27b-00b0d0f3cca6", "XTAPI.enumOrderAction")]
    [System.Runtime.InteropServices.Guid("6D722D0B-F6D1-4F5E-ABAC-91D770274239")]
    public enum enumOrderAction
    {
        /// <summary>
        /// These values run from 0 to 7 with no gaps and are not bit flags, so they are compared by
        /// equality, not combined.
        /// </summary>
        ORD_ACTION_NONE = 0,
        ORD_ACTION_ADD = 1,
        ORD_ACTION_CHANGE = 2,
        ORD_ACTION_DELETE = 3,
        ORD_ACTION_SUBMIT = 4,
        ORD_ACTION_HOLD = 5,
        ORD_ACTION_REPLACE = 6,
        ORD_ACTION_UNKNOWN = 7
    }

    [System.Runtime.InteropServices.TypeIdentifier("98b8ae14-466f-11d6-a27b-00b0d0f3cca6", "XTAPI.enumOrderNotifyState")]
    [System.Runtime.InteropServices.Guid("B162A773-285B-4BAE-885E-99BE4FEEC22B")]
    public enum enumOrderNotifyState
    {
        ORD_STATE_NONE = 0,
        ORD_STATE_WORKING = 1,
        ORD_STATE_HOLD = 2,
        ORD_STATE_COMPLETED = 3,
        ORD_STATE_UNKNOWN = 4
    }

    [System.Runtime.InteropServices.Guid("EE0889E5-69F5-4B82-A19F-F1FBA68F3CA5")]
    [System.Runtime.InteropServices.TypeIdentifier("98b8ae14-466f-11d6-a27b-00b0d0f3cca6", "XTAPI.enumOrderStatusNotifyMode")]
    public enum enumOrderStatusNotifyMode
    {
        ORD_NOTIFY_NONE = 0,
        ORD_NOTIFY_NORMAL = 1,
        ORD_NOTIFY_VERBOSE = 2
    }

    [System.Runtime.InteropServices.TypeIdentifier("98b8ae14-466f-11d6-a27b-00b0d0f3cca6", "XTAPI.enumRoundPriceType")]
    [System.Runtime.InteropServices.Guid("875A966F-C4DF-44BC-98FC-EFA7230629BB")]
    public enum enumRoundPriceType
    {
        /// <summary>
        /// ROUND_ERROR is an ordinary value at 4, outside the 0 to 3 rounding modes, and callers
        /// must check for it by equality.
        /// </summary>
        ROUND_NONE = 0,
        ROUND_UP = 1,
        ROUND_DOWN = 2,
        ROUND_NEAREST = 3,
        ROUND_ERROR = 4
    }
}
