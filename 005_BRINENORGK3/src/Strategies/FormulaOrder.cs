/*
 * Holds one order whose price and quantity come from text formulas. Setting a formula while the
 * order is enabled parses it through the supplied GKParser into a delegate. CalculatePrice and
 * CalculateQuantity then write this order's volatility into the parser's variables and run those
 * delegates. Formula text, account, flags and limits are data-contract members, while the parser,
 * the parsed delegates, the computed results and LiveOrder are not.
 */
namespace BRINENOR.GK3.Strategies
{
    using System;
    using System.Runtime.Serialization;
    using System.Security;
    using BRINENOR.CALRAREN;
    using BRINENOR.CALRAREN.Enumeration;
    [ DataContract, SuppressUnmanagedCodeSecurity ]
    public class FormulaOrder
    {
        [ DataMember ] private string _priceFormula;
        /// <summary>
        /// Stored data is matched by the contract name _qtyFormula, not by the field name.
        /// </summary>
        [ DataMember( Name = "_qtyFormula" ) ] private string _quantityFormula;
        public FormulaOrder(string priceFormula,
                            string quantityFormula,
                            Side side,
                            OrderType type,
                            Account account,
                            uint maxQuantity,
                            double volatility,
                            bool enabled,
                            GKParser gkParser,
                            bool doNotCross,
                            bool show)
        {
            // Enabled and GKParser must be assigned before the formulas, because the formula
            // setters read both to decide whether and how to parse.
            Enabled = enabled;
            GKParser = gkParser;
            PriceFormula = priceFormula;
            QuantityFormula = quantityFormula;
            MaxQuantity = maxQuantity;
            Volatility = volatility;
            Side = side;
            Type = type;
            DoNotCross = doNotCross;
            Show = show;
            Account = account;
            PendingAction = null;
        }
        /// <summary>
        /// Copies the settings but leaves PendingAction, UnroundedPrice, Quantity and LiveOrder at
        /// their defaults. GKParser is assigned first so the formula setters can parse with it.
        /// </summary>
        public FormulaOrder(FormulaOrder other)
        {
            GKParser = other.GKParser;
            Enabled = other.Enabled;
            PriceFormula = other.PriceFormula;
            QuantityFormula = other.QuantityFormula;
            DoNotCross = other.DoNotCross;
            Show = other.Show;
            MaxQuantity = other.MaxQuantity;
            Volatility = other.Volatility;
            Side = other.Side;
            Type = other.Type;
            Account = other.Account;
            UsesVolatility = other.UsesVolatility;
        }
        /// <summary>
        /// The same copy, except that both formulas are parsed again against the given parser, so
        /// the copy's delegates read that parser's variables.
        /// </summary>
        public FormulaOrder(FormulaOrder other,
                            GKParser     gkParser)
        {
            GKParser = gkParser;
            Enabled = other.Enabled;
            PriceFormula = other.PriceFormula;
            QuantityFormula = other.QuantityFormula;
            DoNotCross = other.DoNotCross;
            Show = other.Show;
            MaxQuantity = other.MaxQuantity;
            Volatility = other.Volatility;
            Side = other.Side;
            Type = other.Type;
            Account = other.Account;
            UsesVolatility = other.UsesVolatility;
        }
        [ DataMember ] public Account Account { get; private set; }
        [ DataMember ] public bool DoNotCross { get; private set; }
        [ DataMember ] public bool Show { get; private set; }
        public PriceDecimal UnroundedPrice { get; private set; }
        public uint Quantity { get; private set; }
        /// <summary>
        /// Stored data is matched by the contract name MaxQty.
        /// </summary>
        [ DataMember( Name = "MaxQty" ) ] public uint MaxQuantity { get; private set; }
        public Order LiveOrder { get; set; }
        [ DataMember ] public double Volatility { get; set; }
        [ DataMember ] public Side Side { get; private set; }
        [ DataMember ] public OrderType Type { get; private set; }
        [ DataMember ] public bool Enabled { get; private set; }
        [ DataMember ] public bool UsesVolatility { get; set; }
        public PendingAction PendingAction { get; set; }
        public GKParser GKParser { get; set; }
        public Func<double> PriceFunction { get; private set; }
        public string PriceFormula
        {
            get
            {
                return _priceFormula;
            }
            set
            {
                _priceFormula = value;
                // When the order is disabled, only the text is stored and any earlier delegate is
                // kept, so the text and PriceFunction can then disagree.
                if( Enabled )
                {
                    PriceFunction = GKParser.Parser.Parse( _priceFormula );
                }
            }
        }
        public Func<double> QuantityFunction { get; private set; }
        public string QuantityFormula
        {
            get
            {
                return _quantityFormula;
            }
            set
            {
                _quantityFormula = value;
                if( Enabled )
                {
                    QuantityFunction = GKParser.Parser.Parse( _quantityFormula );
                }
            }
        }
        public void CalculatePrice()
        {
            // The parsed formula reads volatility from the parser's variables, so this order's
            // value must be written just before each evaluation. Orders sharing one parser
            // overwrite each other's value.
            GKParser.Variables.Volatility.Value = Volatility;
            UnroundedPrice = PriceDecimal.Custom( PriceFunction() );
        }
        public void CalculateQuantity()
        {
            GKParser.Variables.Volatility.Value = Volatility;
            Quantity = QuantityValue();
        }
        public void InvalidateFormulas()
        {
            // Assigning each formula to itself reruns its setter, which parses it again with the
            // current GKParser and Enabled state, for example after GKParser is replaced.
            PriceFormula = PriceFormula;
            QuantityFormula = QuantityFormula;
        }
        public uint QuantityValue()
        {
            // Clamps the result to the range 0 to MaxQuantity before the cast drops the fraction.
            // With MaxQuantity 10, a result of -3.7 gives 0, 7.6 gives 7 and 12.9 gives 10.
            return (uint)Math.Min( Math.Max( 0.0, QuantityFunction() ), MaxQuantity );
        }
    }
}
