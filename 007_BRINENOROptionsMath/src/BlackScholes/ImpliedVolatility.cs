/*
 * Finds the volatility at which a Price instance reproduces a target price, first bracketing it
 * and then bisecting, which relies on price rising with volatility. Context and Method hand out
 * this instance and Evaluate's MethodInfo.
 */
namespace BRINENOR.OptionsMath.BlackScholes
{
    using System;
    using System.Reflection;
    using BRINENOR.FormulaMasterUtil;

    public class ImpliedVolatility : IFunction
    {
        private readonly Price _price;
        public ImpliedVolatility(bool isCall)
        {
            _price = new Price(isCall);
        }

        public double Evaluate(double Future, double Strike, double Rate, double Time, double Price, double Yield)
        {
            double Min = 0.0001;             //Low Vol
            double OP;
            OP = _price.Evaluate(Future, Strike, Rate, Time, Min, Yield);
            // Even the floor volatility overprices the option, so no volatility fits and 0 is
            // returned.
            if (OP > Price) return 0;    //Price Is too low

            double Max = 0.15;   

            // Doubles the upper bound, testing 0.3, 0.6, 1.2 and so on, until its price reaches
            // the target; above 1e10 it gives up with double.MinValue.
            do
            {
                Max *= 2;
                OP = _price.Evaluate(Future, Strike, Rate, Time, Max, Yield);
                if (Max > 10000000000) return double.MinValue;   //Price Is too high
            } while (OP < Price);



            //Bisect
            for (int i = 0; i < 100; i++)
            {
                double Test = (Min + Max) / 2;
                OP = _price.Evaluate(Future, Strike, Rate, Time, Test, Yield);
                double CurrentError = OP - Price;
                // Returns the midpoint once within 0.00001 of the target; after 100 misses
                // double.MinValue is returned.
                if (Math.Abs(CurrentError) < 0.00001) return Test;
                else if (CurrentError < 0) Min = Test;
                else Max = Test;
            }
            return double.MinValue;
        }

        #region IFunction Members

        public object Context
        {
            get { return this; }
        }

        public MethodInfo Method
        {
            get { return new Func<double, double, double, double, double, double, double>(Evaluate).Method; }
        }

        #endregion
    }
}
