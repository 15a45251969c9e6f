/*
 * Filter criterion backed by a predicate delegate; a null predicate accepts every value, and
 * equality and hashing follow the delegate.
 */
using System;

namespace BRINENOR.GK3.Controls.Filtering
{
    internal class FormulaFilterCriterion : IFilterCriterion
    {
        private Func<object, bool> _function;

        public FormulaFilterCriterion(Func<object, bool> function)
        {
            _function = function;
        }

        public bool Accepts(object value)
        {
            if (_function == null)
            {
                return true;
            }

            return _function(value);
        }

        /// <summary>
        /// Both operators go through object.Equals, which handles null operands before calling
        /// Equals.
        /// </summary>
        public static bool operator ==(FormulaFilterCriterion a, FormulaFilterCriterion b)
        {
            return object.Equals(a, b);
        }

        public static bool operator !=(FormulaFilterCriterion a, FormulaFilterCriterion b)
        {
            return !object.Equals(a, b);
        }

        /// <summary>
        /// A null predicate hashes to 0, matching Equals, where two null predicates compare equal.
        /// </summary>
        public override int GetHashCode()
        {
            if (_function == null)
            {
                return 0;
            }

            return _function.GetHashCode();
        }

        public override bool Equals(object obj)
        {
            FormulaFilterCriterion fFC = obj as FormulaFilterCriterion;
            if (ReferenceEquals(fFC, null))
            {
                return false;
            }

            // Delegate equality means the same method and target, so two separately written
            // lambdas compare unequal even with identical bodies.
            return _function == fFC._function;
        }
    }
}
