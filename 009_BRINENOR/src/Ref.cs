/*
 * Ref<T> wraps a class reference in a struct whose equality and hash code use object identity
 * instead of the wrapped type's own Equals. That holds even when comparing Refs with different
 * type arguments. DisposeAction turns any delegate into an IDisposable that invokes it on Dispose,
 * or from the finalizer if Dispose never ran.
 */
using System;
using System.Runtime.CompilerServices;

namespace BRINENOR
{
    public static class Ref
    {
        public static Ref<T> Of<T>(T value) where T : class
        {
            return new Ref<T>(value);
        }
    }

    public struct Ref<T> : IEquatable<Ref<T>> where T : class
    {
        public static Ref<T> Of(T value)
        {
            return new Ref<T>(value);
        }

        public T Value { get; set; }

        public Ref(T value)
            : this()
        {
            Value = value;
        }

        public override int GetHashCode()
        {
            // Uses the identity hash, which ignores any GetHashCode override on T, so it matches
            // the reference-equality checks below. A null Value hashes to 0.
            return RuntimeHelpers.GetHashCode(Value);
        }

        public override bool Equals(object obj)
        {
            if (obj == null) return false;
            // A boxed Ref<T> matches here. It is unboxed as a nullable, and .Value.Value reads the
            // wrapped reference.
            if (obj is Ref<T>?) return object.ReferenceEquals(this.Value, ((Ref<T>?)obj).Value.Value);
            Type type = obj.GetType();
            // A Ref with a different type argument is read through dynamic, so for example a
            // Ref<string> and a Ref<object> wrapping the same instance compare equal.
            if (!type.IsGenericType || type.GetGenericTypeDefinition() != typeof(Ref<>)) return false;
            dynamic other = obj;
            return object.ReferenceEquals((object)this.Value, other.Value);
        }

        /// <summary>
        /// The constraint U : T allows comparing against a Ref of a derived type without boxing,
        /// still by identity.
        /// </summary>
        public bool Equals<U>(Ref<U> other) where U : class, T
        {
            return object.ReferenceEquals((object)this.Value, (object)other.Value);
        }

        #region IEquatable<Ref<T>> Members

        bool IEquatable<Ref<T>>.Equals(Ref<T> other)
        {
            return object.ReferenceEquals((object)this.Value, (object)other.Value);
        }

        #endregion
    }

    public sealed class DisposeAction : IDisposable
    {
        private bool _disposed;

        public Delegate Delegate
        {
            get;
            set;
        }

        public object[] Arguments
        {
            get;
            set;
        }

        /// <summary>
        /// An Action takes no arguments, so Arguments stays null and DynamicInvoke calls it with
        /// none.
        /// </summary>
        public DisposeAction(Action action)
        {
            Delegate = action;
        }

        public DisposeAction(Delegate @delegate, params object[] arguments)
        {
            Delegate = @delegate;
            Arguments = arguments;
        }

        #region IDisposable Interface

        /// <summary>
        /// The flag is set before the call, so the finalizer skips this instance even if the
        /// delegate throws. Dispose itself does not check the flag, so each call invokes the
        /// delegate again.
        /// </summary>
        public void Dispose()
        {
            _disposed = true;
            if (Delegate != null) Delegate.DynamicInvoke(Arguments);
        }

        ~DisposeAction()
        {
            // If the object is collected without being disposed, the delegate runs on the
            // finalizer thread.
            if (!_disposed) Dispose();
        }

        #endregion

    }
}
