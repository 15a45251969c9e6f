/*
 * Builds a fixed tree of named constants and math functions that the formula engine exposes as the
 * "Built-in" module. The constructor fills a TreeNode with top-level constants and tests, plus a
 * nested "Math" node, then publishes it through Root. Each function entry is made by wrapping a
 * static method in a Function that holds only its MethodInfo and a null Context. The helper
 * methods adapt .NET math so every result stays a double.
 */
using System;
using BRINENOR.FormulaMasterUtil;


namespace BRINENOR.FormulaMaster
{
    internal class BuiltInSymbols : IModule
    {
        /// <inheritdoc/>
        public string Name { get { return "Built-in"; } }

        /// <inheritdoc/>
        public ITreeNode Root { get; private set; }

        public BuiltInSymbols()
        {
            var result = new TreeNode();

            // False and True are plain numbers 0 and 1, so formulas treat booleans as doubles.
            result.Add("NaN", new Variable(double.NaN, true));
            result.Add("Inf", new Variable(double.PositiveInfinity, true));
            result.Add("False", new Variable(0, true));
            result.Add("True", new Variable(1, true));

            result.Add("IsInfinity", Unary(IsInfinity));
            result.Add("IsNaN", Unary(IsNaN));
            result.Add("IsNegativeInfinity", Unary(IsNegativeInfinity));
            result.Add("IsNum", Unary(IsNum));
            result.Add("IsPositiveInfinity", Unary(IsPositiveInfinity));
            result.Add("Random", Nullary(Random));

            // Ln maps to the one-argument natural log, while Log is the two-argument helper below.
            result.Add("Math", new TreeNode
            {
                { "E", new Variable(Math.E, true) },
                { "PI", new Variable(Math.PI, true) },
                // Unary
                { "Abs", Unary(Math.Abs) },
                { "Acos", Unary(Math.Acos) },
                { "Asin", Unary(Math.Asin) },
                { "Atan", Unary(Math.Atan) },
                { "Ceiling", Unary(Math.Ceiling) },
                { "Cos", Unary(Math.Cos) },
                { "Cosh", Unary(Math.Cosh) },
                { "Exp", Unary(Math.Exp) },
                { "Floor", Unary(Math.Floor) },
                { "Log10", Unary(Math.Log10) },
                { "Ln", Unary(Math.Log) },
                { "Sign", Unary(Sign) },
                { "Sin", Unary(Math.Sin) },
                { "Sinh", Unary(Math.Sinh) },
                { "Sqrt", Unary(Math.Sqrt) },
                { "Tan", Unary(Math.Tan) },
                { "Tanh", Unary(Math.Tanh) },
                { "Truncate", Unary(Math.Truncate) },
                // Binary
                { "Atan2", Binary(Math.Atan2) },
                { "IEEERemainder", Binary(Math.IEEERemainder) },
                { "Log", Binary(Log) },
                { "Max", Binary(Math.Max) },
                { "Min", Binary(Math.Min) },
                { "Pow", Binary(Math.Pow) },
                { "Round", Binary(Round) },
            });

            // Root has a private setter and is assigned only here, after the whole tree is filled.
            Root = result;
        }



        #region Helper methods

        private static double Sign(double value)
        {
            // Math.Sign throws ArithmeticException on NaN, so NaN is checked first and returned as
            // NaN instead.
            if (!double.IsNaN(value))
                switch (Math.Sign(value))
                {
                    case -1: return -1;
                    case  0: return 0;
                    case  1: return 1;
                }

            return double.NaN;
        }

        /// <summary>
        /// The digit count is truncated to int, so Round(3.14159, 2.7) rounds to 2 digits and gives
        /// 3.14; Math.Round throws for digit counts outside 0 to 15.
        /// </summary>
        private static double Round(double value, double digits = 0)
        {
            return Math.Round(value, (int)digits);
        }

        /// <summary>
        /// Takes the base as its second argument, so Log(8, 2) gives 3.
        /// </summary>
        private static double Log(double a, double newBase = Math.E)
        {
            return Math.Log(a, newBase);
        }

        private static double IsNum(double value)
        {
            // NaN becomes 0 and any other value, including zero and infinities, becomes 1,
            // so IsNum(5) is 1.
            return double.IsNaN(value) ? 0 : 1;
        }

        private static double IsNaN(double value)
        {
            return double.IsNaN(value) ? 1 : 0;
        }

        private static double IsInfinity(double value)
        {
            // Returns the infinity itself rather than 1, so IsInfinity(-Inf) is -Inf, which is
            // still nonzero, and any finite value or NaN gives 0.
            return double.IsInfinity(value) ? value : 0;
        }

        private static double IsPositiveInfinity(double value)
        {
            return double.IsPositiveInfinity(value) ? value : 0;
        }

        private static double IsNegativeInfinity(double value)
        {
            return double.IsNegativeInfinity(value) ? value : 0;
        }

        /// <summary>
        /// Lazy creates one Random on the first call to Random, and every instance of this class
        /// shares it.
        /// </summary>
        private static readonly Lazy<Random> _random = new Lazy<Random>();

        private static double Random()
        {
            return _random.Value.NextDouble();
        }

        /// <summary>
        /// Only the delegate's MethodInfo is kept with a null Context, so the method is invoked
        /// without a target, which works for these static methods; the delegate type picks the
        /// double overload, for example of Math.Abs.
        /// </summary>
        private static Function Nullary(Func<double> x)
        {
            return new Function { Context = null, Method = x.Method };
        }

        private static Function Unary(Func<double, double> x)
        {
            return new Function { Context = null, Method = x.Method };
        }

        private static Function Binary(Func<double, double, double> x)
        {
            return new Function { Context = null, Method = x.Method };
        }

        #endregion
    }
}
