using System;

namespace BRINENOR
{
    public static class EquatableHelper
    {
        /// <summary>
        /// The body of Equals(object) for an IEquatable type: equal when the other is of the same type
        /// and Equals(T) says so; two nulls are equal.
        /// </summary>
        public static bool AreEqual<T>(this T value, object other) where T : IEquatable<T>
        {
            if (value == null) return other == null;
            return other is T && value.Equals((T)other);
        }
    }
}
