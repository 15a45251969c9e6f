/*
 * Wraps a sequence with one enumerator created in the constructor, so items can be taken one at a
 * time with Pop or TryPop. GetEnumerator hands out that same enumerator, so a foreach resumes at
 * the current position and advances it for later Pop calls.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace BRINENOR
{
    public sealed class Popper<T>
      : IEnumerable<T>
      , IDisposable
    {
        private IEnumerable<T> _enumerable;
        private IEnumerator<T> _enumerator;

        public IEnumerable<T> Enumerable
        {
            get
            {
                return _enumerable;
            }
        }

        public Popper(IEnumerable<T> enumerable)
        {
            _enumerable = enumerable;
            _enumerator = _enumerable.GetEnumerator();
        }

        public T Pop()
        {
            _enumerator.MoveNext();
            return _enumerator.Current;
        }

        public bool TryPop(out T value)
        {
            // At the end of the sequence, value is default(T) and false is returned.
            if (!_enumerator.MoveNext())
            {
                value = default(T);
                return false;
            }

            value = _enumerator.Current;
            return true;
        }

        public void Dispose()
        {
            _enumerator.Dispose();
        }

        public IEnumerator<T> GetEnumerator()
        {
            return _enumerator;
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return _enumerator;
        }
    }
}
