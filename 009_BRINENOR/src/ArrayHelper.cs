/*
 * Copy extension allocates an array of the same length and copies every element into it, making a
 * shallow copy.
 */
using System;

namespace BRINENOR
{
    public static class ArrayHelper
    {
        public static T[] Copy<T>(this T[] @this)
        {
            Int32 length = @this.Length;
            T[] result = new T[length];
            Array.Copy(@this, 0, result, 0, length);
            return result;
        }
    }
}
