/*
 * C-style truth constants and a null pointer; ConvertBoolean maps any nonzero Int32 to true and
 * zero to false.
 */
using System;

namespace BRINENOR
{
    public static class CStyle
    {
        public const Int32 TRUE = 1;

        public const Int32 FALSE = 0;

        public static Boolean ConvertBoolean(Int32 boolean)
        {
            return boolean != FALSE;
        }

        public static readonly IntPtr NULL = IntPtr.Zero;
    }
}
