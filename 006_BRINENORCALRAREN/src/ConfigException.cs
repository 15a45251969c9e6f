/*
 * Groups one or more per-field configuration failures into a single serializable exception, each
 * failure pairing a ConfigField with the exception it raised.
 */
namespace BRINENOR.CALRAREN
{
  using System;
  using System.Collections.Generic;
  using System.Collections.ObjectModel;
  using System.Runtime.Serialization;

  [Serializable]
  public class ConfigException : Exception
  {
    public ConfigException(IList<KeyValuePair<ConfigField, Exception>> exceptions)
    {
      if (exceptions == null)
      {
        throw new ArgumentNullException();
      }
      if (exceptions.Count == 0)
      {
        throw new ArgumentException("No InnerExceptions provided");
      }
      // Null and empty lists are rejected first; the ReadOnlyCollection wraps the given list
      // rather than copying it, so later changes to that list show through.
      InnerExceptions = new ReadOnlyCollection<KeyValuePair<ConfigField, Exception>>(exceptions);
    }

    public ReadOnlyCollection<KeyValuePair<ConfigField, Exception>> InnerExceptions { get; private set; }

    protected ConfigException(SerializationInfo info, StreamingContext context)
      : base(info, context)
    {
      // Reads back the entry that GetObjectData stores under the same "InnerExceptions" key;
      // renaming either side breaks the round trip.
      InnerExceptions = (ReadOnlyCollection<KeyValuePair<ConfigField, Exception>>)info.GetValue("InnerExceptions", typeof(ReadOnlyCollection<KeyValuePair<ConfigField, Exception>>));
    }

    public override void GetObjectData(SerializationInfo info, StreamingContext context)
    {
      base.GetObjectData(info, context);
      info.AddValue("InnerExceptions", InnerExceptions);
    }
  }
}
