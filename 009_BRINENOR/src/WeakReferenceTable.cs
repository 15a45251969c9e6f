using System;
using System.Runtime.CompilerServices;

namespace BRINENOR
{
    /// <summary>
    /// Class WeakReferenceTable
    /// </summary>
    public class WeakReferenceTable<T> where T : class
    {
        /// <summary>
        /// ConditionalWeakTable holds each key weakly, and an entry goes away when its key is
        /// collected. The value is also weak, so the table keeps nothing alive.
        /// </summary>
        private readonly ConditionalWeakTable<T, WeakReference<T>> _table;

        /// <summary>
        /// Constructs a new instance.
        /// </summary>
        public WeakReferenceTable()
        {
            _table = new ConditionalWeakTable<T, WeakReference<T>>();
        }

        /// <summary>
        /// Gets a value.
        /// </summary>
        public WeakReference<T> this[T obj]
        {
            get
            {
                // For one live object this always returns the same WeakReference instance, created
                // on first access.
                return _table.GetValue(obj, obj1 => new WeakReference<T>(obj1));
            }
        }
    }
}
