/*
 * Converts saved position fills to and from JALVANEX.UserSession.Fill records, and also serializes
 * them as data contracts. Going out, the instrument identifier's facets become two newline-joined
 * strings, one of identifiers and one of names, and the time becomes round-trip text. Coming back,
 * those strings are split and paired into facets again and the text is parsed.
 */
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using System;
using System.Linq;
using System.Runtime.Serialization;

namespace BRINENOR.GK3.Forms
{
    /// <summary>
    /// Only the DataMember properties are serialized, and the data contract serializer can assign
    /// them even though their setters are private.
    /// </summary>
    [DataContract]
    public class SavedPositionFill
    {
        public static JALVANEX.UserSession.Fill ConvertToUserSessionFill(SavedPositionFill fill)
        {
            var instrumentIds = InstrumentIdentifierToString(fill.InstrumentIdentifier);
            var instrumentNames = InstrumentNameToString(fill.InstrumentIdentifier);

            // The "o" format writes the DateTimeKind marker that the inbound parse relies on, and
            // Side collapses to one flag: Buy gives true and any other side gives false.
            return new JALVANEX.UserSession.Fill
            {
                nativeOrderID = fill.NativeOrderID,
                fillKey = fill.FillKey,
                time = fill.Time.ToString("o"), // ISO 8601
                instrumentIDs = instrumentIds,
                instrumentNames = instrumentNames,
                accountName = fill.Account.Text,
                accountIdentifier = fill.Account.Identifier,
                isBuy = fill.Side == Side.Buy,
                quantity = fill.Quantity,
                priceDecimal = fill.PriceDecimal,
                priceString = fill.PriceString,
                adapterSource = fill.AdapterSource
            };
        }

        public static SavedPositionFill ConvertFromUserSessionFill(JALVANEX.UserSession.Fill fill)
        {
            // A false flag always comes back as Sell, so a side other than Buy or Sell does not
            // survive a round trip.
            var side = fill.isBuy ? Side.Buy : Side.Sell;
            // The record carries only one adapter source, so it becomes the first argument of the
            // rebuilt InstrumentIdentifier as well as the fill's own AdapterSource.
            var identifier = InstrumentIdentifierFromStrings(fill.instrumentIDs, fill.instrumentNames, fill.adapterSource);
            var account = new Account(fill.accountIdentifier, fill.accountName);
            // RoundtripKind restores the Kind that "o" wrote, so a UTC time stays UTC instead of
            // being shifted to local time.
            var time = DateTime.Parse(fill.time, null, System.Globalization.DateTimeStyles.RoundtripKind); // ISO 8601

            return new SavedPositionFill(fill.nativeOrderID, fill.fillKey, time, identifier, account, side, fill.quantity, fill.priceDecimal, fill.priceString, fill.adapterSource);
        }

        public static string InstrumentIdentifierToString(InstrumentIdentifier identifier)
        {
            // Facets are joined in enumeration order, the same order InstrumentNameToString uses,
            // so the inbound zip pairs each identifier with its own name.
            return string.Join("\n", identifier.Select(x => x.Identifier));
        }

        public static string InstrumentNameToString(InstrumentIdentifier identifier)
        {
            return string.Join("\n", identifier.Select(x => x.Text));
        }

        public static InstrumentIdentifier InstrumentIdentifierFromStrings(string identifiers, string names, string adapterSource)
        {
            var sourceAdapter = adapterSource;
            var ids = identifiers.Split('\n');
            var ns = names.Split('\n');
            // Zip pairs the i-th id with the i-th name and stops at the shorter list, so three ids
            // with two names give two facets. A newline inside any value would split it and
            // misalign the pairs.
            return new InstrumentIdentifier(sourceAdapter, Enumerable.Zip(ids, ns, (id, name) => new InstrumentIdentifier.Facet(id, name)).ToList());
        }

        public SavedPositionFill(string nativeOrderID, string fillKey, DateTime time, InstrumentIdentifier instrumentIdentifier, Account account, Side side, uint quantity, double priceDecimal, string priceString, string adapterSource)
        {
            this.NativeOrderID = nativeOrderID;
            this.FillKey = fillKey;
            this.Time = time;
            this.InstrumentIdentifier = instrumentIdentifier;
            this.Account = account;
            this.Side = side;
            this.Quantity = quantity;
            this.PriceDecimal = priceDecimal;
            this.PriceString = priceString;
            this.AdapterSource = adapterSource;
        }

        [DataMember]
        public string NativeOrderID { get; private set; }
        [DataMember]
        public string FillKey { get; private set; }
        [DataMember]
        public DateTime Time { get; private set; }
        [DataMember]
        public InstrumentIdentifier InstrumentIdentifier { get; private set; }
        [DataMember]
        public Account Account { get; private set; }
        [DataMember]
        public Side Side { get; private set; }
        [DataMember]
        public uint Quantity { get; private set; }
        [DataMember]
        public double PriceDecimal { get; private set; }
        [DataMember]
        public string PriceString { get; private set; }
        [DataMember]
        public string AdapterSource { get; private set; }

    }
}
