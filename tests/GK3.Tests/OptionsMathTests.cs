using BRINENOR.OptionsMath.Black76;
using Xunit;

namespace GK3.Tests
{
    public class OptionsMathTests
    {
        [Fact]
        public void Black76CallPrice()
        {
            Assert.Equal(7.8865, new Price(true).Evaluate(100, 100, 0.01, 1, 0.2), 3);
        }
    }
}
