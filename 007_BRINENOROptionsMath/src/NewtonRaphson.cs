namespace BRINENOR.OptionsMath
{
    using System;

    /// <summary>
    /// Implementation of Newton Raphson Method
    /// </summary>
    internal static class NewtonRaphson
    {


        /// <summary>
        /// The root finding function.
        /// </summary>
        public static double Evaluate(Func<double,double> fx, Func<double,double> dfx, double x0, double tolerance, int iterations)
        {
            // The pre-increment cancels the pre-decrement in the loop test, so exactly
            // 'iterations' passes run, and none when it is 0.
            iterations++;


            double retVal = x0;
            while (--iterations != 0)
            {
                // Stops on an infinite iterate or when |f| is within tolerance; fx is evaluated
                // again inside the loop.
                if (/* Have we Converged */ double.IsInfinity(retVal) || Math.Abs(fx(retVal)) <= tolerance) return retVal;
                double valueAtX0 = fx(x0);
                double derivative = dfx(x0);
                // A zero derivative makes this infinite, which the next check returns as the
                // result.
                retVal = x0 - valueAtX0/derivative;
                x0 = retVal;
            }
            return retVal;
        }


    }



}
