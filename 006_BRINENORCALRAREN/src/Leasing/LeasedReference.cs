/*
 * Represents one lessee's lease on a tenant, and removes itself from the tenant's lease store when
 * freed. The tenant and its store are held strongly, while the lessee is held through a weak
 * reference whose Target becomes null once the lessee is gone. Equality and hashing follow the
 * leased tenant, so all leases on one tenant compare equal.
 */
using System;
using System.Collections.Generic;

namespace BRINENOR.CALRAREN.Leasing {
    /// <summary>
    /// A lease on a reference, which is held by a lessee.
    /// A lease will inform a tenant when the reference no longer has any tenancies on it.
    /// If the lessee is garbage collected, then the reference is implicitly freed.
    /// </summary>
    public class LeasedReference : ILeasedReference {
        private IReferenceTenant _tenant;
        private WeakReference<IReferenceLessee> _lessee;
        private LeaseStore _leaseStore;

        /// <summary>
        /// This shared lease has no tenant or store, so freeing it only clears its fields.
        /// </summary>
        private static readonly LeasedReference _null = new LeasedReference();
        public static LeasedReference Null { get { return _null; } }

        internal LeasedReference(IReferenceTenant tenant = null, IReferenceLessee lessee = null)
        {
            _tenant = tenant;
            _lessee = new WeakReference<IReferenceLessee>(lessee);
            // The store is captured once, here.
            _leaseStore = (_tenant != null ? tenant.LeaseStore : null);
        }
        void IDisposable.Dispose() {
            Free();
        }
        public void Free() {
            if(LeaseStore != null ) {
                // Removal is skipped when the lessee is gone, and any exception from Remove is
                // swallowed. Free therefore does not throw from Remove and always ends by
                // clearing.
                if(Lessee != null) {
                    try {  
                        LeaseStore.Remove(this);
                    }
                    catch {
                    }
                }
            }
            // After Clear, Reference, Lessee and LeaseStore are all null, so a second Free does
            // nothing but clear again.
            Clear();
        }

        public override int GetHashCode()
        {
            return HashCodeHelper.GetHashCodeShallow(Reference);
        }

        public override bool Equals(object obj)
        {
            return Equals(obj as ILeasedReference);
        }

        public bool Equals(ILeasedReference other)
        {
            // Tenants are compared by identity, and the lessee is ignored.
            return other != null && object.ReferenceEquals(Reference, other.Reference);
        }

        internal void Clear() {
            _lessee = null;
            _tenant = null;
            _leaseStore = null;
        }

        public IReferenceTenant Reference {
            get {
                return _tenant;
            }
        }
        public IReferenceLessee Lessee {
            get {
                if (_lessee == null)
                    return null;
                else
                    return _lessee.Target;
            }
        }
        internal IReferenceTenant Tenant { get { return _tenant; } }
        internal LeaseStore LeaseStore { get { return _leaseStore; } }
    }
}
