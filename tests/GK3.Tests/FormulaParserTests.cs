using System.Linq;
using BRINENOR.FormulaMaster;
using BRINENOR.FormulaMasterUtil;
using Xunit;

namespace GK3.Tests
{
    public class FormulaParserTests
    {
        private class VariableModule : IModule
        {
            public readonly Variable Bid = new Variable();
            public string Name { get { return "Test"; } }
            public ITreeNode Root { get; private set; }
            public VariableModule() { Root = new TreeNode { { "Primary", new TreeNode { { "Bid", Bid } } } }; }
        }

        private static double Evaluate(string formula, Parser parser = null)
        {
            parser = parser ?? new Parser();
            var function = parser.Parse(formula);
            Assert.True(function != null, formula + ": " + (parser.Error == null ? "" : parser.Error.Message));
            return function();
        }

        [Fact]
        public void ArithmeticFollowsPrecedenceAndPowerIsRightAssociative()
        {
            Assert.Equal(-1, Evaluate("1 + 2 * 3 - 2 ** 3 ** 2 / 64"));
            Assert.Equal(4, Evaluate("-2 ** 2"));
            Assert.Equal(2.875, Evaluate("(7 % 4 - 0.25) * 0.5 + 1.5"));
        }

        [Fact]
        public void ComparisonsGiveOneOrZeroAndLogicKeepsOperandValues()
        {
            Assert.Equal(1, Evaluate("1 < 2 & 3 >= 3 & 2 != 1 & 1 = 1"));
            Assert.Equal(3, Evaluate("0 | 3"));
            Assert.Equal(5, Evaluate("3 & 5"));
            Assert.Equal(0, Evaluate("4 ^ 4"));
            Assert.Equal(0, Evaluate("!5"));
            Assert.Equal(1, Evaluate("!NaN"));
        }

        [Fact]
        public void TernaryPicksABranch()
        {
            Assert.Equal(20, Evaluate("1 > 2 ? 10 : IsNaN(NaN) ? 20 : 30"));
            Assert.Equal(10, Evaluate("IsNum(0) ? 10 : 20"));
        }

        [Fact]
        public void LocalsAreAssignedInOrder()
        {
            Assert.Equal(12, Evaluate("$m := 3; $n := $m + 1; $m * $n"));
        }

        [Fact]
        public void FunctionsTakeNamedArgumentsAndVariablesAreReadAtEachEvaluation()
        {
            var module = new VariableModule();
            var parser = new Parser();
            parser.AddModule(new BRINENOR.OptionsMath.Black76.Functions());
            parser.AddModule(module);
            Assert.Equal(7.8863, Evaluate("B76.Price.Call(100, 100, 0.01, Volatility: 0.2, Time: 1)", parser), 3);
            Assert.Equal(2.6, Evaluate("Math.Round(2.567, digits: 1)", parser));
            Assert.Equal(3, Evaluate("Math.Round(2.567)", parser));

            var formula = parser.Parse("Primary.Bid * 2");
            module.Bid.Value = 4;
            Assert.Equal(8, formula());

            Assert.Null(parser.Parse("B76.Price.Call(100, 100, 0.01, Time: 1)"));
            Assert.Equal(Parser.ErrorType.Semantic, parser.Error.Type);
            Assert.Contains("Volatility", parser.Error.Message);
        }

        [Fact]
        public void AnnotationCoversEveryToken()
        {
            var annotations = new Parser().Annotate("Math.Max(Foo, 2)").ToList();
            Assert.Equal(
                new[] { TokenType.FunctionName, TokenType.Period, TokenType.FunctionName, TokenType.Parenthesis, TokenType.Unknown, TokenType.Comma, TokenType.Literal, TokenType.Parenthesis },
                annotations.Select(a => a.TokenType).ToArray());
            Assert.Equal(new[] { 0, 4, 5, 8, 9, 12, 14, 15 }, annotations.Select(a => a.Start.Column));
            Assert.True(annotations[4].IsUnknownIdentifier);

            var named = new Parser().Annotate("Math.Round(1, digits: 2, size: 3)").Where(a => a.TokenType == TokenType.ArgumentName).ToList();
            Assert.Equal(new[] { false, true }, named.Select(a => a.IsUnknownIdentifier));
        }

        [Fact]
        public void ErrorsReportTypeAndPlace()
        {
            var parser = new Parser();
            Assert.Null(parser.Parse("Math.Max(1,\n 2) +"));
            Assert.Equal(Parser.ErrorType.Syntax, parser.Error.Type);
            Assert.Equal(1, parser.Error.Line);
            Assert.Equal(5, parser.Error.Column);
            Assert.StartsWith("Read: ; Expecting: ", parser.Error.Message);
            Assert.Contains("Identifier", parser.Error.Message);

            Assert.Null(parser.Parse("1 # 2"));
            Assert.Equal(Parser.ErrorType.Lexical, parser.Error.Type);
            Assert.Equal(2, parser.Error.Column);

            Assert.Null(parser.Parse("Foo + 1"));
            Assert.Equal(Parser.ErrorType.Semantic, parser.Error.Type);
        }
    }
}
