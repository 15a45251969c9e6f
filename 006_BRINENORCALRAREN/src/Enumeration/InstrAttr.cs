using System;

namespace BRINENOR.CALRAREN.Enumeration
{
    /// <summary>
    /// Instrument attributes.
    /// </summary>
    [Flags]
    public enum InstrAttr : int
    {
        /// <summary>
        /// No attributes.
        /// </summary>
        None = 0,

        /// <summary>
        /// Can hold.
        /// </summary>
        CanHold = 1,

        /// <summary>
        /// The attributes are known.
        /// </summary>
        InstrAttrAvailable = 2
    }
}
