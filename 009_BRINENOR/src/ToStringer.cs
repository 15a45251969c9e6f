using System;

namespace BRINENOR
{
    /// <summary>
    /// Struct ToStringer
    /// </summary>
    public struct ToStringer
    {
        private Func<string> _function;


        /// <summary>
        /// Gets the Function value of the ToStringer.
        /// </summary>
        public Func<string> Function
        {
            get
            {
                return _function;
            }
        }


        /// <summary>
        /// Makes the specified to string.
        /// </summary>
        public static ToStringer Make<T>(Func<T> toString)
        {
            // Both toString and the ToString on its result run at format time, not when Make is
            // called.
            return new ToStringer(() => toString().ToString());
        }

        /// <summary>
        /// Constructs a new instance.
        /// </summary>
        public ToStringer(Func<string> toString)
        {
            _function = toString;
        }

        /// <summary>
        /// Returns a String that represents the current ToStringer.
        /// </summary>
        public override string ToString()
        {
            return _function();
        }
    }
}
