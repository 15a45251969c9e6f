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
        Sell = -1
    }
}
