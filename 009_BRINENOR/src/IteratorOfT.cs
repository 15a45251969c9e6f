/*
 * Generic one-shot enumerable that lets an existing IEnumerator<T> be used in foreach or LINQ
 * exactly once.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace BRINENOR
{
    /// <summary>
    /// Provides a basic iterator for LINQ
    /// </summary>
    public class Iterator<T> : IEnumerable<T>
    {
        private IEnumerator<T> _enumerator;

        public Iterator(IEnumerator<T> enumerator)
        {
            if(enumerator == null)
            {
                throw new ArgumentNullException("enumerator");
            }

            _enumerator = enumerator;
        }

        /// <summary>
        /// The enumerator is returned as it stands, without a reset, so enumeration continues from
        /// its current position. Clearing the field makes a second call throw.
        /// </summary>
        public IEnumerator<T> GetEnumerator()
        {
            if(_enumerator == null)
            {
                throw new InvalidOperationException("Cannot enumerate an iterator more than once");
            }

            var e = _enumerator;

            _enumerator = null;

            return e;
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
