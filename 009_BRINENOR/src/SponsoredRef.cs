using System;
using System.Runtime.Serialization;
using System.Security.Permissions;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Lifetime;

namespace BRINENOR
{
    /// <summary>
    /// Provides a disposable and serializable proxy on <tparamref name="T"/> with lease management
    /// </summary>
    [Serializable]
    public sealed class SponsoredRef<T> : IDisposable, ISerializable where T:class
    {
        readonly   T            _object;
        /// <summary>
        /// Stays mutable because Dispose clears it.
        /// </summary>
        RefSponsor _sponsor;    // notes: 'readonly' should be used, but: 1-readonly fields can't be set in deserialize-constructor  2-won't be cloned on serialization  3-dispose cleaning would be performed after exception found
        bool       _disposed;
    
        public bool IsDisposed { get { return _disposed; } }
        public T Object {
            get {
                if (_disposed)
                    throw new ObjectDisposedException("this");
                return _object;
            }
        }
    
        /// <summary>
        /// This parameterless constructor leaves the object null and unsponsored.
        /// </summary>
        public SponsoredRef() { }
        public SponsoredRef(T @object) {
            _object = @object;

            // CAUTION: torn atomicity of _sponsor assignment w.r.t. _object's encapsulated marshalling proxy lease
            if ((_object as MarshalByRefObject) != null  &&  RemotingServices.IsTransparentProxy(_object)) {
                // InitializeLifetimeService on a proxy returns the remote lease, and a null lease
                // means the object lives indefinitely.
                var lease = (ILease) ((MarshalByRefObject)(object) _object).InitializeLifetimeService();
                if (lease != null)
                    _sponsor = new RefSponsor(lease);   // _sponsor.Register(<lease>)
            }
        }
        /// <summary>
        /// Deserializing rebuilds through the main constructor, so a fresh sponsor is registered in
        /// the receiving AppDomain.
        /// </summary>
        private SponsoredRef(SerializationInfo info, StreamingContext context)
            : this((T) info.GetValue("Object", typeof(T))) {
        }

        /// <summary>
        /// The finalizer runs Dispose on the finalizer thread, so _sponsor may already have been
        /// finalized.
        /// </summary>
        ~SponsoredRef() {
            // destructor invoked by the finalization thread
            // http://msdn.microsoft.com/en-us/library/66x322wx.aspx
            Dispose();
        }
        /// <summary>
        /// Calling it more than once is harmless, since _sponsor becomes null after the first call;
        /// GC.SuppressFinalize is never called.
        /// </summary>
        public void Dispose() {
            if (_sponsor != null)
                _sponsor.Dispose();
            _disposed = true;   // set last for strong guarantee when an exception get thrown
            _sponsor  = null;
        }
    
        # region System.Object members
    
        [SecurityPermission(SecurityAction.Demand, SerializationFormatter = true)]
        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            if (_disposed)
                throw new ObjectDisposedException("this");
            info.AddValue("Object", _object);
        }
        public override bool Equals(object obj)
        {
            if (_disposed)
                throw new ObjectDisposedException("this");

            var @this = obj as SponsoredRef<T>;
            if (@this == null)
                return false;
            else if (@this._disposed)
                throw new ObjectDisposedException("obj");
            // Equality means the two wrappers hold the same referenced object, and both sides must
            // be undisposed.
            return object.ReferenceEquals(_object, @this._object);
        }
        public override int GetHashCode()
        {
            if (_disposed)
                throw new ObjectDisposedException("this");
            if (_object == null)
                return 0;
            // The hash code uses the object's own GetHashCode while Equals uses identity, so they
            // agree only if T's hashing is consistent with reference equality.
            return ((T) _object).GetHashCode();
        }
    
        #endregion
    }
}
