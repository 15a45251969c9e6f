/*
 * Marker attribute with no members, allowed at most once on each property.
 */
using System;

namespace BRINENOR
{
    [AttributeUsage(AttributeTargets.Property, AllowMultiple = false)]
    public sealed class NotifyPropertyAttribute : Attribute
    {
    }
}
