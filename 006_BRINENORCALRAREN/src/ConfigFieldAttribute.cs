/*
 * Marks a field or property as configurable, with a required order and an optional display name
 * and default value.
 */
namespace BRINENOR.CALRAREN
{
  using System;

  [AttributeUsage(AttributeTargets.Field | AttributeTargets.Property, Inherited = false)]
  public sealed class ConfigFieldAttribute : Attribute
  {
    public ConfigFieldAttribute(int order)
    {
      Order = order;
    }
    public string DisplayName { get; set; }
    public int Order { get; private set; }
    public object DefaultValue { get; set; }
  }
}
