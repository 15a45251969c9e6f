using System;

namespace BRINENOR.GK3.Controls.Filtering
{
    /// <summary>
    /// A set of discreet values that a column value should either be or not be
    /// </summary>
    [Serializable]
    struct DiscreetValueFilterCriterion : IFilterCriterion, IEquatable<DiscreetValueFilterCriterion>
    {

        /// <summary>
        /// Value to either include in the list or not
        /// </summary>
        public readonly object Value;

        /// <summary>
        /// Whether we should include or exclude values
        /// </summary>
        public readonly bool Include;

        /// <summary>
        /// Default constructor
        /// </summary>
        /// <param name="value">The value to include</param>
        /// <param name="include">Whether we should include or exclude values</param>
        public DiscreetValueFilterCriterion(object value, bool include = true)
        {
            Value = value;
            Include = include;
        }

        /// <summary>
        /// Test whether the object value matches the specified filter criterion
        /// </summary>
        public bool Accepts(object value)
        {
            // Object.Equals treats two nulls as equal and compares boxed types exactly, so a boxed
            // int 1 does not match a long 1.
            var areEqual = Object.Equals(Value, value);
            // With Include false every mismatch is accepted; a null Value then accepts all
            // non-null cells.
            return Include ? areEqual : !areEqual;
        }


        public static bool operator ==(DiscreetValueFilterCriterion a, DiscreetValueFilterCriterion b)
        {
            // Must stay in step with Equals(other) so operators and Equals agree.
            return a.Include == b.Include && Object.Equals(a.Value, b.Value);
        }

        public static bool operator !=(DiscreetValueFilterCriterion a, DiscreetValueFilterCriterion b)
        {
            return !(a == b);
        }

        public override int GetHashCode()
        {
            // A null Value hashes as 0, matching the null-tolerant equality checks.
            return HashCodeHelper.CombineHashCodes(Include.GetHashCode(), (Value != null ? Value.GetHashCode() : 0));
        }

        public override bool Equals(object obj)
        {
            return EquatableHelper.AreEqual(this, obj);
        }

        public bool Equals(DiscreetValueFilterCriterion other)
        {
            return object.Equals(Value, other.Value) && Include == other.Include;
        }
    }
}
