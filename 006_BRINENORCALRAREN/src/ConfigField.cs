/*
 * Describes one configurable field or property, found by reflection, as a serializable record of
 * its member name, display text, type description and starting value. The constructor accepts only
 * fields and writable properties, derives the value type, and then fills the record. For enum
 * types the description also lists each enum member with its display text and raw value.
 */
namespace BRINENOR.CALRAREN
{
  using System;
  using System.Linq;
  using System.Reflection;

  [Serializable]
  public class ConfigField
  {
    public ConfigField(MemberInfo member, ConfigFieldAttribute configFieldAttribute)
    {
      Type valType;
      switch (member.MemberType)
      {
        case MemberTypes.Field:
          valType = GetType((FieldInfo) member);
          break;
        case MemberTypes.Property:
          valType = GetType((PropertyInfo) member);
          break;
        default:
          throw new ArgumentException("member must be a property or field", "member");
      }

      Type = GetTypeInfo(valType);
      Name = member.Name;
      Text = GetText(member);
      Value = GetDefaultValue(valType, configFieldAttribute);
    }

    public string Name { get; set; }
    public string Text { get; set; }
    public FieldType Type { get; set; }
    public object Value { get; set; }

    private static object GetDefaultValue(Type valType, ConfigFieldAttribute configFieldAttribute)
    {
      // A value type with no DefaultValue gets a zero: enums get the boxed Int32 0, and Boolean,
      // Char and the integral types get 0 converted to that type, such as false or (byte)0. Any
      // other value type, such as Double or Decimal, throws. Reference types, and every member
      // that has a DefaultValue, take DefaultValue unchanged.
      if (valType.IsValueType && configFieldAttribute.DefaultValue == null)
      {
        if (valType.IsEnum)
        {
          return 0;
        }

        switch (System.Type.GetTypeCode(valType))
        {
          case TypeCode.Boolean:
          case TypeCode.Char:
          case TypeCode.SByte:
          case TypeCode.Byte:
          case TypeCode.Int16:
          case TypeCode.UInt16:
          case TypeCode.Int32:
          case TypeCode.UInt32:
          case TypeCode.Int64:
          case TypeCode.UInt64:
            return Convert.ChangeType(0, valType);
          default:
            throw new Exception(); // Should not occur.
        }
      }
      else
      {
        return configFieldAttribute.DefaultValue;
      }
    }

    private static Type GetType(PropertyInfo property)
    {
      if (!property.CanWrite)
      {
        throw new ArgumentException("Property must have a setter", "property");
      }

      return property.PropertyType;
    }

    private static Type GetType(FieldInfo field)
    {
      return field.FieldType;
    }

    private static FieldType GetTypeInfo(Type type)
    {
      // Only TypeName is filled; AssemblyName is left null.
      var ret = new FieldType
      {
        TypeName = type.AssemblyQualifiedName,
      };
      if (type.IsEnum)
      {
        // Public static literal fields are the enum members. Members with EnumFieldAttribute sort
        // by its Order, members without it sort last through int.MaxValue, and ties sort by field
        // name; e.g. B (Order 1), C and A (no attribute) yield B, A, C. Value is the raw
        // underlying constant.
        var query = from field in type.GetFields(BindingFlags.Static | BindingFlags.Public)
                    where field.IsLiteral
                    let attrData = field.GetCustomAttributesData().Where(attr => TypeHelper.ReflectionEquals(attr.Constructor.DeclaringType, typeof(EnumFieldAttribute))).FirstOrDefault()
                    select new
                    {
                      field,
                      attrData,
                    } into a
                    let enumField = a.attrData == null ? null : a.attrData.MakeAttribute<EnumFieldAttribute>()
                    orderby enumField == null ? int.MaxValue : enumField.Order, a.field.Name
                    select new FieldType.EnumSymbol
                    {
                      Text = enumField == null ? a.field.Name : (enumField.DisplayName ?? a.field.Name),
                      Value = a.field.GetRawConstantValue(),
                    };
        ret.EnumSymbols = query.ToArray();
      }
      return ret;
    }

    private static string GetText(MemberInfo member)
    {
      var typeofConfigFieldAttribute = typeof (ConfigFieldAttribute).AsReflectionOnly();
      // Works from attribute data rather than attribute instances; with no ConfigFieldAttribute,
      // or a null DisplayName, the member name becomes the text.
      var attr = member.GetCustomAttributesData().Where(x => x.Constructor.DeclaringType == typeofConfigFieldAttribute).FirstOrDefault();
      if (attr == null)
      {
        return member.Name;
      }
      else
      {
        var button = attr.MakeAttribute<ConfigFieldAttribute>();
        return button.DisplayName ?? member.Name;
      }
    }

    [Serializable]
    public class FieldType
    {
      public string TypeName { get; set; }
      public string AssemblyName { get; set; }
      public EnumSymbol[] EnumSymbols { get; set; }

      [Serializable]
      public class EnumSymbol
      {
        /// <summary>
        /// These constants hold the names of the two properties below and must stay equal to them.
        /// </summary>
        public const string TextPropertyName = "Text";
        public const string ValuePropertyName = "Value";

        public string Text { get; set; }
        public object Value { get; set; }
      }
    }
  }
}
