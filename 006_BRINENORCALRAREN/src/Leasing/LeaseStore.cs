using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Leasing;

namespace BRINENOR.CALRAREN.Leasing
{
    /// <summary>
    /// Main lease store. Take reference from a tenant and add to this store.
    /// </summary>
    public class LeaseStore
    {
        /// <summary>
        /// Keyed by lessee, so each lessee holds at most one lease in this store. The key's
        /// equality and hash code must not change while it is stored.
        /// </summary>
        private readonly IReferenceTenant _tenant;
        private readonly ConcurrentDictionary<IReferenceLessee, LeasedReference> _leasedReferences;
        private readonly object _mutex;

        public LeaseStore(IReferenceTenant tenant)
        {
            if (tenant == null)
            {
                throw new ArgumentNullException("tenant");
            }

            _tenant = tenant;
            _leasedReferences = new ConcurrentDictionary<IReferenceLessee, LeasedReference>();
            _mutex = new object();
        }

        /// <summary>
        /// Mutual exclusion lock
        /// </summary>
        /// <returns>True if lock obtained</returns>
        internal bool TryEnter()
        {
            // Does not block. Call Exit only after a true result and on the same thread, because
            // Monitor.Exit throws SynchronizationLockException on a thread that does not own the
            // lock.
            return Monitor.TryEnter(_mutex);
        }

        /// <summary>
        /// Releases mutual exclusion lock
        /// </summary>
        internal void Exit()
        {
            Monitor.Exit(_mutex);
        }

        /// <summary>
        /// Add a lease
        /// </summary>
        /// <param name="lessee">Lease</param>
        /// <returns>Returns the lease and its corresponding reference.</returns>
        public LeasedReference<T> Add<T>(IReferenceLessee lessee) where T : class, IReferenceTenant
        {
            // Checked before anything is added, so a wrong T leaves no lease behind.
            if (!(_tenant is T))
                throw new System.InvalidOperationException();

            var leaseRef = this.Add(lessee);

            return new LeasedReference<T>(leaseRef);
        }

        /// <summary>
        /// Add a lease
        /// </summary>
        /// <param name="lessee">Lease</param>
        /// <returns>Returns the lease and its corresponding reference.</returns>
        public LeasedReference Add(IReferenceLessee lessee)
        {
            // A repeated Add for the same lessee returns the existing lease. Under a race the
            // factory may run more than once, but only one result is stored and every caller gets
            // that one.
            return _leasedReferences.GetOrAdd(lessee, _ =>
            {
                var leaseRef = new LeasedReference(_tenant, lessee);

                return leaseRef;
            });
        }

        /// <summary>
        /// Remove a lease
        /// </summary>
        /// <param name="leasedRef">Leased reference</param>
        /// <returns>Return true if removed, false if not</returns>
        public bool Remove(LeasedReference leasedRef)
        {
            var lessee = leasedRef.Lessee;

            // A reference with no lessee counts as removed and leaves the store untouched.
            return lessee == null || ConcurrentDictionaryHelper.TryRemove(_leasedReferences, lessee);
        }

        public IList<IReferenceLessee> GetLessees()
        {
            // Copies the keys, so the caller can iterate while leases are added or removed.
            return _leasedReferences.Keys.ToList();
        }

        /// <summary>
        /// Get leased reference from lessee
        /// </summary>
        /// <param name="lessee">Lessee</param>
        /// <returns>Leased reference if found, null if not</returns>
        public LeasedReference GetReference(IReferenceLessee lessee)
        {
            LeasedReference leasedRef;

            if (_leasedReferences.TryGetValue(lessee, out leasedRef))
            {
                return leasedRef;
            }

            return null;
        }

        /// <summary>
        /// Build a lease freer of the specified reference.
        /// </summary>
        /// <returns>LeaseFreer</returns>
        public LeaseFreer BuildFreer()
        {
            return new LeaseFreer(_tenant);
        }
    }
}
