/*
 * Converts a key/value pair into a Tuple holding the key first and the value second.
 */
using System;
using System.Collections.Generic;

namespace BRINENOR
{
    public static class KeyValuePairHelper
    {
        public static Tuple<TKey, TValue> ToTuple<TKey, TValue>(this KeyValuePair<TKey, TValue> @this)
        {
            return Tuple.Create(@this.Key, @this.Value);
        }
    }
}
