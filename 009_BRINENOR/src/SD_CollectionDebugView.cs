/*
 * Wraps a collection, rejecting null, and exposes a fresh array copy of its elements through
 * Items. RootHidden makes a debugger list those elements directly, without an Items node.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BRINENOR
{
    internal sealed class SD_CollectionDebugView<T>
    {
        private ICollection<T> _collection;

        public SD_CollectionDebugView(ICollection<T> collection)
        {
            if (collection == null) throw new ArgumentNullException("collection");

            _collection = collection;
        }

        [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.RootHidden)]
        public T[] Items
        {
            get { return _collection.ToArray(); }
        }
    }
}
