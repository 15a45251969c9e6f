/*
 * Describes one order a strategy can place on an event. Its price and quantity are formula
 * strings, each parsed through GKParser.Parser into a Func<double> whenever the formula property
 * is set. The data contract stores the formula strings and order settings, but not the parsed
 * delegates, GKParser, LiveOrder or PendingAction. After deserialization the functions are
 * therefore absent until GKParser is assigned and InvalidateFormulas reparses the formulas. The
 * copy constructors duplicate the stored settings and reparse the formulas, either through the
 * source's parser or through a supplied one.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.Serialization;
using System.Security;
using BRINENOR.GK3.Enumeration;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;

namespace BRINENOR.GK3.Strategies {
    [DataContract]
    [SuppressUnmanagedCodeSecurity]
    [SuppressMessage("Microsoft.Usage", "CA2227:CollectionPropertiesShouldBeReadOnly")]
    public class FormulaEventOrder {
        /// <summary>
        /// The backing fields carry the DataMember attribute instead of the formula properties, so
        /// deserialization restores the strings without running the parsing setters.
        /// </summary>
        [DataMember]
        private string _priceFormula;
        /// <summary>
        /// The serialized names are fixed by Name, so renaming the field or property leaves stored
        /// data readable, but changing the Name value does not.
        /// </summary>
        [DataMember(Name = "_qtyFormula")]
        private string _quantityFormula;

        [DataMember]
        public StrategyEventType EventType { get; private set; }

        [DataMember]
        public StrategyEventAction EventAction { get; private set; }

        [DataMember]
        public IInstrument Instrument { get; set; }

        [DataMember(Name = "MaxQty")]
        public UInt32 MaxQuantity { get; private set; }

        [DataMember]
        public TimeInForce TimeInForce { get; private set; }

        [DataMember]
        public bool SameSide { get; private set; }

        [DataMember]
        public bool Enabled { get; private set; }

        /// <summary>
        /// Not a data member and not copied by the copy constructors, so a copy or a deserialized
        /// instance starts with null.
        /// </summary>
        public Order LiveOrder { get; set; }

        [DataMember]
        public OrderType OrderType { get; private set; }
        
        [DataMember]
        public Account Account { get; private set; }

        public PendingAction PendingAction { get; set; }
        public GKParser GKParser { get; set; }
        public Func<double> PriceFunction { get; private set; }
        public string PriceFormula {
            get { return _priceFormula; }
            set {
                _priceFormula = value;
                // A null formula is stored without parsing, and any previously parsed delegate
                // stays in place.
                if (value != null) {
                    PriceFunction = GKParser.Parser.Parse(_priceFormula);
                }
            }
        }

        public Func<double> QuantityFunction { get; private set; }
        public string QuantityFormula {
            get { return _quantityFormula; }
            set {
                _quantityFormula = value;
                if (value != null) {
                    QuantityFunction = GKParser.Parser.Parse(_quantityFormula);
                }
            }
        }

        /// <summary>
        /// EventType, EventAction and MaxQuantity keep their default values here; their private
        /// setters are only used by the copy constructors and deserialization. GKParser is assigned
        /// before the formulas, whose setters parse through GKParser.Parser.
        /// </summary>
        public FormulaEventOrder(string priceFormula, string quantityFormula, bool sameSide, OrderType orderType, Account account, IInstrument instrument, TimeInForce timeInForce, bool enabled, GKParser gkParser) {
            Enabled = enabled;
            GKParser = gkParser;
            PriceFormula = priceFormula;
            QuantityFormula = quantityFormula;
            SameSide = sameSide;
            OrderType = orderType;
            Account = account;
            Instrument = instrument;
            TimeInForce = timeInForce;
        }

        /// <summary>
        /// Instrument, Account and the parser are shared by reference. Assigning the formulas
        /// reparses them, so the copy gets its own delegates.
        /// </summary>
        public FormulaEventOrder(FormulaEventOrder other) {
            GKParser = other.GKParser;
            PriceFormula = other.PriceFormula;
            QuantityFormula = other.QuantityFormula;
            EventType = other.EventType;
            EventAction = other.EventAction;
            Instrument = other.Instrument;
            MaxQuantity = other.MaxQuantity;
            TimeInForce = other.TimeInForce;
            SameSide = other.SameSide;
            OrderType = other.OrderType;
            Account = other.Account;
            Enabled = other.Enabled;
        }

        /// <summary>
        /// Assigns the supplied parser first, so the copied formulas are parsed through it rather
        /// than through the source's parser.
        /// </summary>
        public FormulaEventOrder(FormulaEventOrder other, GKParser gkParser) {
            GKParser = gkParser;
            PriceFormula = other.PriceFormula;
            QuantityFormula = other.QuantityFormula;
            EventType = other.EventType;
            EventAction = other.EventAction;
            Instrument = other.Instrument;
            MaxQuantity = other.MaxQuantity;
            TimeInForce = other.TimeInForce;
            SameSide = other.SameSide;
            OrderType = other.OrderType;
            Account = other.Account;
            Enabled = other.Enabled;
        }

        /// <summary>
        /// Assigning each formula to itself reruns its setter, which reparses it with the current
        /// GKParser. This is needed after the parser changes or after deserialization.
        /// </summary>
        public void InvalidateFormulas() {
            PriceFormula = PriceFormula;
            QuantityFormula = QuantityFormula;
        }
    }
}
