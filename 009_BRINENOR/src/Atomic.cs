using System;

namespace BRINENOR
{
    /// <summary>
    /// For struct value types, which are guaranteed to always be atomic on read and write
    /// http://stackoverflow.com/questions/1248267/c-sharp-atomic-counter
	/// </summary>
    [Serializable]
    public class Atomic<T> where T : struct
    {
        /// <summary>
        /// External code can lock on this object to group several operations with the holder's own
        /// reads and writes.
        /// </summary>
        public readonly Object _mutex = new Object(); // explicitly public so should be treated with caution
        private T _value;

        public Atomic(T value = default(T))
        {
            _value = value;
        }

        public T GetValue()
        {
            lock (_mutex) { return _value; }
        }

        public T SetValue(T value)
        {
            lock (_mutex)
            {
                T oldValue = _value;
                _value = value;
                return oldValue;
            }
        }
		
		// Swap/exchange implementation
        public T SetValue(Func<T, T> valueFn)
        {
            lock (_mutex)
            {
                T oldValue = _value;
                _value = valueFn(_value);
                return oldValue;
            }
        }
    }
}
