/*
 * Captures a serializable snapshot of an adapter from an AdapterInfo: its name, its offline
 * configuration as name/value pairs, its instruments, a map from each greek-bearing instrument to
 * its underlying, whether a runtime exists, and its default account. Items compare and hash by
 * Name alone, so two snapshots of the same adapter are equal even when their other fields differ.
 */
namespace BRINENOR.CALRAREN
{
  using System.Collections.Generic;
  using System.Linq;
  using System.Runtime.Serialization;

  [DataContract]
  public class AdapterWorkspaceItem
  {
    private AdapterWorkspaceItem()
    {
    }

    public AdapterWorkspaceItem(AdapterInfo ai)
    {
      Name = ai.Name;
      Configuration = ai.OfflineConfigFields
        .Select(x => MakePair.Do(x.Name, x.Value))
        .ToArray();
      // An adapter named "WELVANIX" is stored with no configuration, even though its fields were just
      // read.
      if (Name == "WELVANIX")
      {
        Configuration = null;
      }
      Instruments = ai.GetInstruments().ToArray<IInstrument>();
      // Must run after Instruments is set, since the map is built from that array.
      UnderlyingMap = GetUnderlyingMap(Instruments);
      Launched = ai.Runtime != null;
      DefaultAccount = ai.DefaultAccount;
    }

    [DataMember]
    public readonly string Name;
    [DataMember]
    public ICollection<KeyValuePair<string, object>> Configuration;
    [DataMember]
    public IInstrument[] Instruments;
    [DataMember]
    public Dictionary<IInstrument, IInstrument> UnderlyingMap;
    [DataMember]
    public bool Launched;

    [DataMember]
    public Account DefaultAccount;

    private Dictionary<IInstrument, IInstrument> GetUnderlyingMap(IInstrument[] instruments)
    {
      var ret = new Dictionary<IInstrument, IInstrument>();
      // Only instruments that are IInstrumentGreek get an entry; Add throws if the same instrument
      // appears twice in the array.
      foreach (var foo in instruments)
      {
        var greeks = foo as IInstrumentGreek;
        if (greeks != null)
        {
          ret.Add(foo, greeks.Underlying);
        }
      }
      return ret;
    }

    public override int GetHashCode()
    {
      return Name.GetHashCode();
    }

    public override bool Equals(object obj)
    {
      var item = obj as AdapterWorkspaceItem;
      if (item == null)
      {
        return false;
      }

      return Name == item.Name;
    }
  }
}
