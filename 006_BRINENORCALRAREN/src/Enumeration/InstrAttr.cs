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
        CanHold = 1
    }
}
