using System.Collections.Concurrent;

namespace BRINENOR
{
    public static class ConcurrentDictionaryHelper
    {
        /// <summary>
        /// Removes the key and drops its value; true when the key was there.
        /// </summary>
        public static bool TryRemove<TKey, TValue>(this ConcurrentDictionary<TKey, TValue> @this, TKey key)
        {
            TValue value;
            return @this.TryRemove(key, out value);
        }
    }
}
