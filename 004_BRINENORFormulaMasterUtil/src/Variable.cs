/*
 * Holds a double that can be fixed as constant at construction, after which setting Value throws.
 */
using System;

namespace BRINENOR.FormulaMasterUtil
{
    public class Variable
    {
        private double _value;
        private readonly bool _isConstant;

        /// <summary>
        /// The default value is NaN, so an unassigned variable turns any arithmetic result into
        /// NaN.
        /// </summary>
        public Variable(double value = Double.NaN, bool isConstant = false)
        {
            _value = value;
            _isConstant = isConstant;
        }

        public double Value
        {
            get { return _value; }
            set
            {
                // Because of this check, a constant keeps its constructor value for its whole
                // life.
                if (IsConstant) throw new InvalidOperationException("Cannot modify the value of a constant");
                _value = value;
            }
        }

        public bool IsConstant
        {
            get { return _isConstant; }
        }
    }
}
