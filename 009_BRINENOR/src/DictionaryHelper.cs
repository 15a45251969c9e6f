using System;
using System.Collections.Generic;

namespace BRINENOR
{
    /// <summary>
    /// The ConcurrentDictionary calls for any dictionary (not thread-safe). On a ConcurrentDictionary
    /// the instance methods are bound instead.
    /// </summary>
    public static class DictionaryHelper
    {
        public static TValue GetOrAdd<TKey, TValue>(this IDictionary<TKey, TValue> @this, TKey key, Func<TKey, TValue> valueFactory)
        {
            TValue value;
            if (!@this.TryGetValue(key, out value))
            {
                value = valueFactory(key);
                @this.Add(key, value);
            }
            return value;
        }

        public static TValue GetOrAdd<TKey, TValue>(this IDictionary<TKey, TValue> @this, TKey key, TValue value)
        {
            return @this.GetOrAdd(key, _ => value);
        }

        public static TValue AddOrUpdate<TKey, TValue>(this IDictionary<TKey, TValue> @this, TKey key,
            Func<TKey, TValue> addValueFactory, Func<TKey, TValue, TValue> updateValueFactory)
        {
            TValue value;
            value = @this.TryGetValue(key, out value) ? updateValueFactory(key, value) : addValueFactory(key);
            @this[key] = value;
            return value;
        }

        /// <summary>
        /// Wraps the dictionary rather than copying it.
        /// </summary>
        public static ReadOnlyDictionary<TKey, TValue> AsReadOnly<TKey, TValue>(this IDictionary<TKey, TValue> @this)
        {
            return new ReadOnlyDictionary<TKey, TValue>(@this);
        }
    }
}
