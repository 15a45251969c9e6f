/*
 * Tags a field, once and without inheritance, with a required sort order and an optional display
 * name set by property.
 */
using System;
using System.Security;

namespace BRINENOR.CALRAREN
{
    [SuppressUnmanagedCodeSecurity]
    [AttributeUsage(AttributeTargets.Field, Inherited = false, AllowMultiple = false)]
    public sealed class EnumFieldAttribute : Attribute
    {
        public EnumFieldAttribute(int order)
        {
            Order = order;
        }

        public int Order { get; private set; }

        public string DisplayName { get; set; }
    }
}
