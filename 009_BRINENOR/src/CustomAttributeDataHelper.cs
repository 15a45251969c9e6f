using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace BRINENOR
{
    public static class CustomAttributeDataHelper
    {
        /// <summary>
        /// Builds the attribute that the data describe, also for data read from a reflection-only
        /// assembly: the constructor is matched by parameter type names, enum arguments are made
        /// from their raw values, and Type arguments stay as the data give them.
        /// </summary>
        public static T MakeAttribute<T>(this CustomAttributeData @this) where T : Attribute
        {
            string[] parameterTypeNames = @this.Constructor.GetParameters().Select(p => p.ParameterType.FullName).ToArray();
            ConstructorInfo constructor = typeof(T)
                .GetConstructors(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic)
                .First(c => c.GetParameters().Select(p => p.ParameterType.FullName).SequenceEqual(parameterTypeNames));
            ParameterInfo[] parameters = constructor.GetParameters();
            object[] arguments = @this.ConstructorArguments.Select((a, i) => ToValue(a, parameters[i].ParameterType)).ToArray();
            var attribute = (T)constructor.Invoke(arguments);

            foreach (CustomAttributeNamedArgument named in @this.NamedArguments)
            {
                if (named.IsField)
                {
                    FieldInfo field = typeof(T).GetField(named.MemberName);
                    field.SetValue(attribute, ToValue(named.TypedValue, field.FieldType));
                }
                else
                {
                    PropertyInfo property = typeof(T).GetProperty(named.MemberName);
                    property.SetValue(attribute, ToValue(named.TypedValue, property.PropertyType), null);
                }
            }

            return attribute;
        }

        private static object ToValue(CustomAttributeTypedArgument argument, Type type)
        {
            var elements = argument.Value as IList<CustomAttributeTypedArgument>;
            if (elements != null)
            {
                Type elementType = type.IsArray ? type.GetElementType() : typeof(object);
                Array array = Array.CreateInstance(elementType, elements.Count);
                for (int i = 0; i < elements.Count; i++)
                    array.SetValue(ToValue(elements[i], elementType), i);
                return array;
            }

            if (argument.Value != null && type.IsEnum)
                return Enum.ToObject(type, argument.Value);

            return argument.Value;
        }
    }
}
