using System.Drawing;

namespace BRINENOR
{
    public static class ColorHelper
    {
        /// <summary>
        /// The colour as 0x00BBGGRR, the order that Win32 and COM colour values use.
        /// </summary>
        public static int ToBgr(this Color @this)
        {
            return @this.B << 16 | @this.G << 8 | @this.R;
        }
    }
}
