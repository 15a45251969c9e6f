/*
 * Keeps an observable list of instruments in which no instrument appears twice, and which refuses
 * inserts, moves, replacements and removals once disposed. NoDuplicates checks the initial
 * contents before the base constructor copies them. Each later insert or replace is checked
 * against the current items, and ObservableCollection raises the change notifications.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Runtime.Serialization;
using System.Security;

namespace BRINENOR.CALRAREN {
    [CollectionDataContract]
    [SuppressUnmanagedCodeSecurity]
    public sealed class ReferenceInstrumentList : ObservableCollection<IInstrument>, IDisposable {
        /// <summary>
        /// Adds each instrument to a set using its default equality, and Any stops at the first Add
        /// that returns false. Example: for a, b, a the third Add fails and an ArgumentException
        /// naming argName is thrown. On success the same source is returned so it can feed the base
        /// constructor, which enumerates it again.
        /// </summary>
        private static T NoDuplicates<T>(T source, string argName) where T : IEnumerable<IInstrument> {
            var s = new HashSet<IInstrument>();
            if (source.Any(t => !s.Add(t))) {
                throw new ArgumentException(string.Format("An instrument appeared more than once in {0}", argName), argName);
            }

            return source;
        }

        internal ReferenceInstrumentList() {
        }

        internal ReferenceInstrumentList(List<IInstrument> list)
            : base(NoDuplicates(list, "list")) {
        }
        
        internal ReferenceInstrumentList(IEnumerable<IInstrument> orig)
            : base(NoDuplicates(orig, "orig")) {
        }

        private bool _isDisposed;

        protected override void InsertItem(int index, IInstrument item) {
            if (_isDisposed) {
                throw new ObjectDisposedException(typeof(ReferenceInstrumentList).Name);
            }
            // Contains scans the list with default equality, so adding an instrument that is
            // already present at any index throws.
            if (Contains(item)) {
                throw new ArgumentException("Tried to add an instrument to a ReferenceInstrumentList which already contained it", "item");
            }

            base.InsertItem(index, item);
        }

        protected override void MoveItem(int oldIndex, int newIndex) {
            if (_isDisposed) {
                throw new ObjectDisposedException(typeof(ReferenceInstrumentList).Name);
            }

            base.MoveItem(oldIndex, newIndex);
        }

        protected override void SetItem(int index, IInstrument item) {
            if (_isDisposed) {
                throw new ObjectDisposedException(typeof(ReferenceInstrumentList).Name);
            }
            // Replacing a slot with the instrument it already holds is allowed. Example: in a, b,
            // setting index 0 to a passes because IndexOf gives 0, but setting index 0 to b throws
            // because IndexOf gives 1.
            int existing = IndexOf(item);
            if (existing >= 0 && existing != index) {
                throw new ArgumentException("Tried to add an instrument to a ReferenceInstrumentList which already contained it", "item");
            }

            base.SetItem(index, item);
        }

        protected override void RemoveItem(int index) {
            if (_isDisposed) {
                throw new ObjectDisposedException(typeof(ReferenceInstrumentList).Name);
            }

            base.RemoveItem(index);
        }

        /// <summary>
        /// Clearing the items raises a reset notification. Setting the flag afterwards makes every
        /// later insert, move, replacement or removal throw ObjectDisposedException.
        /// </summary>
        public void Dispose() {
            ClearItems();
            _isDisposed = true;
        }
    }
}
