/*
 * Frees every lease held on a tenant's reference in one step, but only when all of them can be
 * freed. The constructor enters the lease store of the tenant and, recursively, of each lessee
 * that is itself a tenant. It then sorts the tenant's own lessees into those with a lease root,
 * which block freeing, and plain leases to free. Free releases the collected leases and then
 * leaves the stores, while Dispose leaves them without freeing anything. The locks taken in the
 * constructor stay held until Free or Dispose runs, or until the end of the constructor if freeing
 * is impossible.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Threading;

namespace BRINENOR.CALRAREN.Leasing
{
    public sealed class LeaseFreer : IDisposable
    {
        private readonly HashSet<LeaseStore> _lockedTenantStores;
        private readonly List<ILeaseRoot> _unfreeable;
        private readonly List<LeasedReference> _leasedReferences;
        private bool _disposed;
        private bool _lockFailed;

        internal LeaseFreer(IReferenceTenant tenant)
        {
            _lockedTenantStores = new HashSet<LeaseStore>();
            _leasedReferences = new List<LeasedReference>();
            _unfreeable = new List<ILeaseRoot>();

            try
            {
                // If any store cannot be entered nothing is collected, so the freer reports
                // itself unfreeable.
                _lockFailed = !LockAll(tenant);
                if (!_lockFailed)
                {
                    var store = tenant.LeaseStore;

                    // Only the top tenant's own lessees are collected; nested stores are locked
                    // but not scanned here.
                    foreach (var lessee in store.GetLessees())
                    {
                        if (lessee == null)
                            continue;

                        var lease = store.GetReference(lessee);
                        var leaseRoot = lessee.GetLeaseRoot(lease);

                        // A lease root keeps this lease out of _leasedReferences and makes
                        // IsFreeable false.
                        if (leaseRoot != null)
                            _unfreeable.Add(leaseRoot);
                        else
                            _leasedReferences.Add(lease);
                    }
                }
            }
            finally
            {
                // When some lease is unfreeable or a store could not be entered the locks are
                // released at once, because Free will throw and never release them.
                if (!IsFreeable)
                {
                    ExitLocks();
                }
            }
        }

        public void Dispose()
        {
            if (_disposed)
                return;
            _disposed = true;

            ExitLocks();

        }

        /// <summary>
        /// Runs on the finalizer thread, which never owns the locks, so Monitor.Exit throws there;
        /// that is caught, as an exception on the finalizer thread would end the process.
        /// </summary>
        ~LeaseFreer()
        {
            try
            {
                ExitLocks();
            }
            catch (SynchronizationLockException)
            {
            }
        }

        private void ExitLocks()
        {
            // Clearing afterwards means a later call, such as Dispose after Free, has no stores
            // left to exit.
            foreach (var lockedTenantStore in _lockedTenantStores)
            {
                lockedTenantStore.Exit();
            }
            _lockedTenantStores.Clear();
        }

        internal bool LockAll(IReferenceTenant tenant)
        {
            var store = tenant.LeaseStore;
            // A store already in the set is not entered a second time.
            if (!_lockedTenantStores.Contains(store)
                && !store.TryEnter())
                return false;
            _lockedTenantStores.Add(store);

            foreach (var lessee in store.GetLessees())
            {
                var subTenant = lessee as IReferenceTenant;
                if (subTenant != null
                    && !LockAll(subTenant))
                    return false;
            }

            return true;
        }

        public void Free()
        {
            // The freeable check comes before the disposed check, so an unfreeable freer throws
            // InvalidOperationException even after Dispose.
            if (!IsFreeable)
                throw new InvalidOperationException("Cannot free lease");
            if (_disposed)
                throw new ObjectDisposedException(GetType().Name);

            foreach (var reference in _leasedReferences)
            {
                var lessee = reference.Lessee;
                // A lease whose lessee is no longer alive is skipped.
                if (lessee != null)
                    lessee.Free(reference);
            }

            // Free leaves _disposed false, so a later Dispose finds no locks left to exit.
            ExitLocks();
        }

        public ReadOnlyCollection<ILeaseRoot> Unfreeable
        {
            get { return _unfreeable.AsReadOnly(); }
        }

        /// <summary>
        /// This is false if any store could not be entered, even when no lease root was found.
        /// </summary>
        public bool IsFreeable { get { return _unfreeable.Count == 0 && !_lockFailed; } }
    }
}
