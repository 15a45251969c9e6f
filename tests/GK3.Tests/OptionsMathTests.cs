using BRINENOR.FormulaMasterUtil;
using B76 = BRINENOR.OptionsMath.Black76;
using BS = BRINENOR.OptionsMath.BlackScholes;
using Xunit;

namespace GK3.Tests
{
    /// <summary>
    /// Expected values come from the closed-form formulas, worked out apart from this code
    /// (F or S = 100, K = 95, r = 5%, t = 0.5, vol = 25%, yield = 2%).
    /// </summary>
    public class OptionsMathTests
    {
        private const double F = 100, K = 95, R = 0.05, T = 0.5, V = 0.25, Q = 0.02;

        [Theory]
        [InlineData(true, 9.415018, 0.631501, -5.931917, 26.867558)]
        [InlineData(false, 4.538468, -0.343809, -6.175745, -19.459663)]
        public void Black76PriceGreeksAndImpliedVolatility(bool isCall, double price, double delta, double theta, double rho)
        {
            Assert.Equal(price, new B76.Price(isCall).Evaluate(F, K, R, T, V), 4);
            Assert.Equal(delta, new B76.Delta(isCall).Evaluate(F, K, R, T, V), 4);
            Assert.Equal(0.020489, new B76.Gamma().Evaluate(F, K, R, T, V), 4);
            Assert.Equal(25.610672, new B76.Vega().Evaluate(F, K, R, T, V), 4);
            Assert.Equal(theta, new B76.Theta(isCall).Evaluate(F, K, R, T, V), 4);
            Assert.Equal(rho, new B76.Rho(isCall).Evaluate(F, K, R, T, V), 4);
            Assert.Equal(V, new B76.ImpliedVolatility(isCall).Evaluate(F, K, R, T, price), 4);
        }

        [Theory]
        [InlineData(true, 10.392430, 0.671710, -7.766874, 28.389300, 0.054912, -0.597669)]
        [InlineData(false, 4.041888, -0.318340, -5.114252, -17.937920, 0.035111, 0.377640)]
        public void BlackScholesPriceGreeksAndImpliedVolatility(bool isCall, double price, double delta, double theta, double rho, double charm, double dualDelta)
        {
            Assert.Equal(price, new BS.Price(isCall).Evaluate(F, K, R, T, V, Q), 4);
            Assert.Equal(delta, new BS.Delta(isCall).Evaluate(F, K, R, T, V, Q), 4);
            Assert.Equal(0.020068, new BS.Gamma().Evaluate(F, K, R, T, V, Q), 4);
            Assert.Equal(25.085459, new BS.Vega().Evaluate(F, K, R, T, V, Q), 4);
            Assert.Equal(theta, new BS.Theta(isCall).Evaluate(F, K, R, T, V, Q), 4);
            Assert.Equal(rho, new BS.Rho(isCall).Evaluate(F, K, R, T, V, Q), 4);
            Assert.Equal(-0.406732, new BS.Vanna().Evaluate(F, K, R, T, V, Q), 4);
            Assert.Equal(13.327516, new BS.Volga().Evaluate(F, K, R, T, V, Q), 4);
            Assert.Equal(charm, new BS.Charm(isCall).Evaluate(F, K, R, T, V, Q), 4);
            Assert.Equal(-0.019382, new BS.Color().Evaluate(F, K, R, T, V, Q), 4);
            Assert.Equal(dualDelta, new BS.DualDelta(isCall).Evaluate(F, K, R, T, V, Q), 4);
            Assert.Equal(0.022236, new BS.DualGamma().Evaluate(F, K, R, T, V, Q), 4);
            Assert.Equal(V, new BS.ImpliedVolatility(isCall).Evaluate(F, K, R, T, price, Q), 4);
        }

        [Fact]
        public void CachedFunctionFollowsChangedInputs()
        {
            var price = new BS.Price(true);
            Assert.Equal(10.392430, price.Evaluate(F, K, R, T, V, Q), 4);
            Assert.Equal(new BS.Price(true).Evaluate(F, 90, R, T, 0.3, Q), price.Evaluate(F, 90, R, T, 0.3, Q));
        }

        [Fact]
        public void ImpliedVolatilityOfAnUnreachablePriceIsZero()
        {
            Assert.Equal(0, new BS.ImpliedVolatility(true).Evaluate(F, K, R, T, 1, Q));
        }

        [Fact]
        public void ModuleTreeResolvesAFunctionByItsPath()
        {
            IModule module = new B76.Functions();
            ITreeNode node = module.Root["B76"]["Price"]["Call"];
            Assert.Equal(TreeNodeType.Function, node.Type);
            var function = (IFunction)node.Value;
            Assert.Equal(9.415018, (double)function.Method.Invoke(function.Context, new object[] { F, K, R, T, V }), 4);
            Assert.Equal(TreeNodeType.Namespace, module.Root["B76"].Type);
            Assert.False(module.Root["B76"].TryGetValue("Charm", out node));
        }

        [Fact]
        public void ConstantVariableRefusesAssignment()
        {
            var constant = new Variable(1, isConstant: true);
            Assert.Throws<System.InvalidOperationException>(() => constant.Value = 2);
        }
    }
}
