/*
 * Extension predicates for NaN and infinity on double and float, plus conversions that turn NaN
 * into null so a missing number can travel as a nullable value.
 */
using System;

namespace BRINENOR
{
    public static class RealHelper
    {
        /// <summary>
        /// NaN needs IsNaN because NaN compares unequal to everything, itself included, while each
        /// infinity can be tested with ==.
        /// </summary>
        public static bool IsNaN(this double @this)
        {
            return Double.IsNaN(@this);
        }

        public static bool IsNegativeInfinity(this double @this)
        {
            return @this == Double.NegativeInfinity;
        }

        public static bool IsInfinity(this double @this)
        {
            return Double.IsInfinity(@this);
        }

        public static bool IsPositiveInfinity(this double @this)
        {
            return @this == Double.PositiveInfinity;
        }

        /// <summary>
        /// Finite means neither NaN nor an infinity. For example, 1e308 is finite, but 1e308 * 10
        /// overflows to positive infinity and is not.
        /// </summary>
        public static bool IsFinite(this double @this)
        {
            return !Double.IsNaN(@this) && !Double.IsInfinity(@this);
        }

        public static bool IsNaN(this float @this)
        {
            return Single.IsNaN(@this);
        }

        public static bool IsNegativeInfinity(this float @this)
        {
            return @this == Single.NegativeInfinity;
        }

        public static bool IsInfinity(this float @this)
        {
            return Single.IsInfinity(@this);
        }

        public static bool IsPositiveInfinity(this float @this)
        {
            return @this == Single.PositiveInfinity;
        }

        public static bool IsFinite(this float @this)
        {
            return !Single.IsNaN(@this) && !Single.IsInfinity(@this);
        }

        /// <summary>
        /// Only NaN becomes null. Infinities and all other values pass through unchanged.
        /// </summary>
        public static double? ChangeNaNToNull(this double @this)
        {
            return IsNaN(@this) ? (double?)null : @this;
        }

        /// <summary>
        /// A null input stays null, a NaN becomes null, and any other value is returned as is.
        /// </summary>
        public static double? ChangeNaNToNull(this double? @this)
        {
            return (@this != null && IsNaN((double)@this)) ? (double?)null : @this;
        }

        public static float? ChangeNaNToNull(this float @this)
        {
            return IsNaN(@this) ? (float?)null : @this;
        }

        public static float? ChangeNaNToNull(this float? @this)
        {
            return (@this != null && IsNaN((float)@this)) ? (float?)null : @this;
        }
    }
}
