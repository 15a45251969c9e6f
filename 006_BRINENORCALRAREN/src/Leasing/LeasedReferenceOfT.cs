/*
 * Gives a typed view of an untyped lease by wrapping an ILeasedReference and casting its tenant to
 * T. Freeing, equality, hashing and the lessee all go to the wrapped lease. The implicit
 * conversion lets a plain LeasedReference be assigned where the typed form is expected.
 */
using System;

namespace BRINENOR.CALRAREN.Leasing
{
    public class LeasedReference<T> : ILeasedReference<T>, IEquatable<ILeasedReference<T>>, ILeasedReference, IEquatable<ILeasedReference>, IDisposable where T : class, IReferenceTenant
    {
        private static readonly LeasedReference<T> _null = new LeasedReference<T>();
        public static LeasedReference<T> Null
        {
            get { return _null; }
        }

        private readonly ILeasedReference _leasedReference;

        internal LeasedReference()
        {
            // The parameterless form wraps the shared untyped null lease, so Reference returns
            // null rather than throwing.
            _leasedReference = LeasedReference.Null;
        }

        internal LeasedReference(ILeasedReference leasedReference)
        {
            // Unlike the implicit operator, which maps null to null, this constructor refuses a
            // null lease.
            if (leasedReference == null)
                throw new ArgumentNullException("leasedReference");

            _leasedReference = leasedReference;
        }

        /// <summary>
        /// Lets the lease that LeaseStore.Add hands out be kept as a typed lease.
        /// </summary>
        public static implicit operator LeasedReference<T>(LeasedReference leasedReference)
        {
            return leasedReference == null ? null : new LeasedReference<T>(leasedReference);
        }

        void IDisposable.Dispose()
        {
            Free();
        }

        public void Free()
        {
            // Disposing the wrapped lease frees it; for a LeasedReference, Dispose runs its Free
            // method.
            if (_leasedReference != null)
                _leasedReference.Dispose();
        }

        public override int GetHashCode()
        {
            return _leasedReference.GetHashCode();
        }

        public override bool Equals(object obj)
        {
            return Equals(obj as ILeasedReference);
        }

        public bool Equals(ILeasedReference other)
        {
            // Tenant identity is compared, so a typed lease and an untyped lease on the same
            // tenant are equal.
            return other != null && ReferenceEquals(_leasedReference.Reference, other.Reference);
        }

        public bool Equals(ILeasedReference<T> other)
        {
            return other != null && ReferenceEquals(Reference, other.Reference);
        }

        public T Reference
        {
            // The cast throws InvalidCastException if the wrapped tenant is not a T, while a null
            // tenant passes through as null.
            get { return (T)_leasedReference.Reference; }
        }

        IReferenceTenant ILeasedReference.Reference
        {
            get { return _leasedReference.Reference; }
        }

        public IReferenceLessee Lessee
        {
            get { return _leasedReference.Lessee; }
        }
    }
}
