using System;
using System.Collections.Generic;

namespace BRINENOR
{
    /// <summary>
    /// A read-only view of a dictionary that shows its later changes.
    /// </summary>
    [Serializable]
    public class ReadOnlyDictionary<TKey, TValue> : System.Collections.ObjectModel.ReadOnlyDictionary<TKey, TValue>
    {
        public ReadOnlyDictionary(IDictionary<TKey, TValue> dictionary)
            : base(dictionary)
        {
        }
    }
}
