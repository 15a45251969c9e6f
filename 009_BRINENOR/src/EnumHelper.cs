/*
 * Enum helpers that read a value from an attribute on an enum member by reflection, parse a name
 * into a nullable enum, and test whether a value is declared.
 */
using System;

namespace BRINENOR
{
    public static class EnumHelper
    {
        public static Expected GetAttributeValue<T, Expected>(this Enum @this, Func<T, Expected> expression, Expected defaultValue = default(Expected))
        where T: Attribute
        {
            if(@this == null)
            {
                throw new NullReferenceException();
            }

            // The member is found by the name ToString gives. A value with no single named member
            // formats as a number or a comma list, so GetMember returns nothing and the [0] access
            // throws. Two or more matching attributes throw, and none returns defaultValue.
            var attributes = @this.GetType().GetMember(@this.ToString())[0].GetCustomAttributes(typeof(T), false);

            if(attributes.Length > 1)
            {
                throw new InvalidOperationException();
            }

            if(attributes.Length == 1)
            {
                return expression((T)attributes[0]);
            }
            
            return defaultValue;
        }

        public static T? TryParse<T>(string name) where T: struct
        {
            T value;

            // Gives null instead of false when parsing fails, so the caller needs no out variable.
            return Enum.TryParse(name, out value) ? value : (T?)null;
        }

        public static bool IsDefined(this Enum @this)
        {
            return @this.GetType().IsEnumDefined(@this);
        }
    }
}
