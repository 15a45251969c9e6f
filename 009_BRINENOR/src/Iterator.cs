/*
 * Wraps an existing non-generic enumerator as a one-shot enumerable. The first GetEnumerator hands
 * out that enumerator and clears the field, and every later call throws InvalidOperationException.
 */
using System;
using System.Collections;

namespace BRINENOR
{
    public class Iterator : IEnumerable
    {
        private IEnumerator _enumerator;

        public Iterator(IEnumerator enumerator)
        {
            if (enumerator == null) throw new ArgumentNullException("enumerator");
            _enumerator = enumerator;
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            if (_enumerator == null) throw new InvalidOperationException("Cannot enumerate an iterator more than once");
            var enumerator = _enumerator;
            _enumerator = null;
            return enumerator;
        }
    }
}
