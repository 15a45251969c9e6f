using System;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using B76 = BRINENOR.OptionsMath.Black76;
using Xunit;

namespace GK3.Tests
{
    /// <summary>
    /// The greeks of an option instrument, worked out from its quotes and its underlying's.
    /// </summary>
    [Collection("Core")]
    public class CoreGreekTests
    {
        public CoreGreekTests()
        {
            CoreTestAdapter.StartCore();
        }

        [Fact]
        public void OptionGreeksComeFromItsMidPriceAndItsUnderlying()
        {
            using (var adapter = new CoreTestAdapter())
            {
                var future = adapter.Open("FUT", 0.01);
                var option = adapter.Open("C100", 0.0001);
                var optionWriter = option.AdapterInstrument.Writer;
                optionWriter.Type = InstrumentType.Option;
                optionWriter.CallPut = CallPut.Call;
                optionWriter.Strike = 100;
                optionWriter.Expiry = DateTime.Today.AddDays(180);
                ((CoreTestAdapter.TestInstrument)future.AdapterInstrument).Quote(101.99, 102.01);
                var greeks = (IInstrumentGreek)option;
                greeks.Underlying = future;
                Assert.True(double.IsNaN(greeks.Delta));

                double t = option.YearsToExpiry, volatility = 0.25;
                var premium = new B76.Price(true).Evaluate(102, 100, 0, t, volatility);
                ((CoreTestAdapter.TestInstrument)option.AdapterInstrument).Quote(premium, premium);
                greeks.UpdateGreeks(GreekModel.Black76);
                Assert.Equal(volatility, greeks.ImpliedVolatility, 3);
                Assert.Equal(new B76.Delta(true).Evaluate(102, 100, 0, t, volatility), greeks.Delta, 3);
                Assert.Equal(new B76.Gamma().Evaluate(102, 100, 0, t, volatility), greeks.Gamma, 3);
                Assert.Equal(new B76.Delta(true).Evaluate(102, 100, 0, t, 0.4), greeks.GetDelta(GreekModel.Black76, 0.4), 6);
                Assert.Equal(volatility, greeks.ImpliedVolatility, 3);

                // detaching the underlying takes it away from the option
                Assert.True(future.BeginDetach(out var unfreeable));
                Assert.Null(greeks.Underlying);
                greeks.UpdateGreeks();
                Assert.True(double.IsNaN(greeks.Delta));
            }
        }
    }
}
