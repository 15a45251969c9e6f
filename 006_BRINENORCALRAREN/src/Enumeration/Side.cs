using System.Runtime.Serialization;

namespace BRINENOR.CALRAREN.Enumeration
{
    /// <summary>
    /// Order side.
    /// </summary>
    public enum Side : int
    {
        /// <summary>
        /// Side not set.
        /// </summary>
        [EnumMember]
        _ = 0,

        /// <summary>
        /// Buy side.
        /// </summary>
        [EnumMember]
        Buy = +1,

        /// <summary>
        /// Sell side.
        /// </summary>
        [EnumMember]
        Sell = -1,

        // Names that callers use for the sides above; no side also stands for both sides.
        None = _,
        Both = _,
        Blank = _,
        Undefined = _,
        Unknown = _,
        Bid = Buy,
        Offer = Sell
    }
}
