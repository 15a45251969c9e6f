namespace BRINENOR.OptionsMath
{
    using System;

    internal static class Gaussian
    {
        private const double InvSqrtTwoPi = 0.3989422804014330873580354795236820173; // = 1/squrt(2*pi)

        /// <summary>
        /// Calculates the Probability density function of the standard normal
        /// </summary>
        public static double Phi(double x)
        {
            // Standard normal density; for example Phi(0) is about 0.39894.
            return Math.Exp(x*x*-0.5)*InvSqrtTwoPi;
        }

        /// <summary>
        /// Calculates the CND Standard Normal distribution function value
        /// otherwise known as N(x)
        /// </summary>
        public static double NormalDistribution(double zValue)
        {
            // only do the calcs for -7<z<7 outside this range shortcut

            if (zValue > 7)
                return 1.0 - NormalDistribution(-zValue);

            // The density at zValue, which is shared by both the tail branch and the polynomial
            // branch below.
            double someValue = InvSqrtTwoPi * Math.Exp(zValue * zValue / -2);
            // Far in the lower tail, a ratio of density to sqrt(1+z^2) approximates N(z) in place
            // of the polynomial.
            if (zValue < -7)
                return someValue / Math.Sqrt(1.0 + zValue * zValue);
            double retVal = (1.0 / (1.0 + 0.2316419 * Math.Abs(zValue)));
            
            // The polynomial gives the upper-tail value for |z|; the final line flips it for
            // negative inputs.
            retVal = 1.0 - (someValue * retVal * (0.31938153 + (-0.356563782 + (1.781477937 + (-1.821255978 + 1.330274429 * retVal) * retVal) * retVal) * retVal));
            return zValue > 0 ? retVal : 1.0 - retVal;
        }


    }
}
