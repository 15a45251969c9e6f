/*
 * Turns parsed formula reductions into LINQ expression trees in which every value is a double.
 * Truth is carried in doubles: any value that is neither zero nor NaN counts as true, and
 * comparisons yield 1.0 or 0.0. Names of variables and functions are resolved through the owning
 * Parser's ResolveSymbol. Locals are collected in _knownLocals as they are met, so Finish must run
 * after every reduction has been processed. Finish then wraps the whole tree in one block that
 * declares each local and sets it to NaN.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Linq.Expressions;
using System.Reflection;
using BRINENOR.FormulaMasterUtil;

// ReSharper disable ArrangeMethodOrOperatorBody

namespace BRINENOR.FormulaMaster
{
    internal class ParseReductionVisitor : IReductionVisitor<Expression>
    {
        /// <summary>
        /// One ParameterExpression per local name, shared by every reduction this instance visits,
        /// so repeated uses of a name bind to the same variable.
        /// </summary>
        private readonly Dictionary<string, ParameterExpression> _knownLocals = new Dictionary<string, ParameterExpression>();
        private readonly Parser _owner;

        public ParseReductionVisitor(Parser owner)
        {
            _owner = owner;
        }

        /// <summary>
        /// Short-circuits: when a is true it is returned as is and fnB is never called, so
        /// LogicalOr(3, f) gives 3.
        /// </summary>
        public static double LogicalOr(double a, Func<double> fnB)
        {
            return IsTrue(a) ? a : fnB();
        }

        /// <summary>
        /// Calls fnB only when a is true; otherwise it returns a itself, so LogicalAnd(0, f) gives
        /// 0 without calling f.
        /// </summary>
        public static double LogicalAnd(double a, Func<double> fnB)
        {
            return IsTrue(a) ? fnB() : a;
        }

        /// <summary>
        /// Both operands are already evaluated. Xor(2, 0) gives 2, Xor(2, 5) gives 0, and Xor(0, 5)
        /// gives 5; when a is false, b is returned even if it is NaN.
        /// </summary>
        public static double LogicalXor(double a, double b)
        {
            return IsTrue(a) ? IsTrue(b) ? 0.0 : a : b;
        }

        public Expression ProcessTernary(GOLD.Reduction r)
        {
            // Child 0 is the condition and children 2 and 4 are the branches; Condition needs a
            // bool test and same-typed branches, hence the conversion of the double condition.
            return Expression.Condition(
                ExprDoubleToBool(r.GetExpression(0)),
                r.GetExpression(2),
                r.GetExpression(4));
        }

        public Expression ProcessBinaryLogical(GOLD.Reduction r)
        {
            // The operator token is child 1, and its symbol table index chooses the operator.
            var symbol = (SymbolIndex)r[1].Parent.TableIndex();
            var left = r.GetExpression(0);
            var right = r.GetExpression(2);

            // Xor cannot short-circuit, so both sides are passed straight to LogicalXor.
            if (symbol == SymbolIndex.Caret)
            {
                Func<double, double, double> fn = LogicalXor;
                return Expression.Call(fn.Method, left, right);
            }

            // tmp holds the left value so it is evaluated only once and can be returned unchanged;
            // the result is an operand value, not 1.0: 0 | 7 gives 7, 4 & 7 gives 7, and 0 & x
            // gives 0 without evaluating x.
            var tmp = Expression.Variable(typeof(double));
            if (symbol == SymbolIndex.Pipe)
                return Expression.Block(
                    new[] {tmp},
                    Expression.Condition(ExprDoubleToBool(Expression.Assign(tmp, left)), tmp, right));

            if (symbol == SymbolIndex.Amp)
                return Expression.Block(
                    new[] {tmp},
                    Expression.Condition(ExprDoubleToBool(Expression.Assign(tmp, left)), right, tmp));

            throw new NotSupportedException();
        }

        public Expression ProcessBinaryComparison(GOLD.Reduction r)
        {
            ExpressionType opType;
            // Comparisons follow IEEE double rules, so any comparison involving NaN gives 0.0
            // except not-equal, which gives 1.0.
            switch ((SymbolIndex)r[1].Parent.TableIndex())
            {
                case SymbolIndex.Eq:
                    opType = ExpressionType.Equal;
                    break;
                case SymbolIndex.Exclameq:
                    opType = ExpressionType.NotEqual;
                    break;
                case SymbolIndex.Lt:
                    opType = ExpressionType.LessThan;
                    break;
                case SymbolIndex.Lteq:
                    opType = ExpressionType.LessThanOrEqual;
                    break;
                case SymbolIndex.Gt:
                    opType = ExpressionType.GreaterThan;
                    break;
                case SymbolIndex.Gteq:
                    opType = ExpressionType.GreaterThanOrEqual;
                    break;
                default:
                    throw new NotSupportedException();
            }
            return ExprBoolToDouble(Expression.MakeBinary(opType, r.GetExpression(0), r.GetExpression(2)));
        }

        public Expression ProcessBinaryArithmetic(GOLD.Reduction r)
        {
            ExpressionType opType;
            switch ((SymbolIndex) r[1].Parent.TableIndex())
            {
                case SymbolIndex.Plus:
                    opType = ExpressionType.Add;
                    break;
                case SymbolIndex.Minus:
                    opType = ExpressionType.Subtract;
                    break;
                case SymbolIndex.Times:
                    opType = ExpressionType.Multiply;
                    break;
                case SymbolIndex.Div:
                    // Double division does not throw: 1/0 gives positive infinity and 0/0 gives
                    // NaN.
                    opType = ExpressionType.Divide;
                    break;
                // Double remainder takes the sign of the dividend, so -7 % 3 gives -1.
                case SymbolIndex.Percent:
                    opType = ExpressionType.Modulo;
                    break;
                // The power operator becomes a Math.Pow call, so 2 ** 3 gives 8.
                case SymbolIndex.Timestimes:
                    var mi = (Func<double, double, double>)Math.Pow;
                    return Expression.Call(mi.Method, r.GetExpression(0), r.GetExpression(2));

                default:
                    throw new NotSupportedException();
            }

            return Expression.MakeBinary(opType, r.GetExpression(0), r.GetExpression(2));
        }

        public Expression ProcessUnary(GOLD.Reduction r)
        {
            // The case is chosen by production index rather than by token, because parentheses
            // also arrive here; the operand is always child 1.
            var pi = (ProductionIndex) r.Parent.TableIndex();
            var arg = r.GetExpression(1);

            switch (pi)
            {
                case ProductionIndex.Unaryexp_Exclam:
                    // Yields exactly the inverse of IsTrue: 1.0 for 0 or NaN, and 0.0 for anything
                    // else, such as 5.
                    Func<double,double> mi = x => (x == 0.0) || double.IsNaN(x) ? 1.0 : 0.0;
                    return Expression.Invoke(Expression.Constant(mi), arg);
                case ProductionIndex.Unaryexp_Minus:
                    return Expression.Negate(arg);
                case ProductionIndex.Unaryexp_Plus:
                // A parenthesised expression adds no node; the inner tree is returned unchanged.
                case ProductionIndex.Primaryexp_Lparan_Rparan:
                    return arg;
                default:
                    throw new NotSupportedException();
            }
        }

        public Expression ProcessLiteral(GOLD.Reduction r)
        {
            // The invariant culture makes '.' the decimal separator whatever the machine locale;
            // text that does not parse throws FormatException.
            return Expression.Constant(double.Parse((string) r[0].Data, CultureInfo.InvariantCulture));
        }

        public Expression ProcessVariable(GOLD.Reduction r)
        {
            // The dotted name is split into segments and resolved by the owner; an unknown name or
            // a symbol that is not a Variable throws.
            var args = ProcessQualifiedIdentifier((GOLD.Reduction) r[0].Data);
            var symbol = _owner.ResolveSymbol(args);
            if (symbol == null)
                throw new Exception("Could not find symbol named '" + string.Join(".", args) + "'");

            // Constant variables are folded in as their current value, while other variables are
            // read through the Value getter each time the compiled expression runs, so later
            // changes are seen.
            var variable = symbol.Value as Variable;
            if (variable == null)
                throw new Exception("Symbol named '" + string.Join(".", args) + "' is not a variable");

            // ReSharper disable once PossibleNullReferenceException
            return variable.IsConstant ? Expression.Constant(variable.Value) : Expression.Property(Expression.Constant(variable), typeof(Variable).GetProperty("Value").GetGetMethod());
        }

        /// <summary>
        /// Walks a right-nested identifier chain in which child 0 is a segment and, for the dotted
        /// production, child 2 holds the rest; a.b.c yields ["a", "b", "c"].
        /// </summary>
        private string[] ProcessQualifiedIdentifier(GOLD.Reduction r)
        {
            var ident = r;
            List<string> args = new List<string>();
            while (true)
            {
                args.Add((string) ident[0].Data);
                if (ident.Parent.TableIndex() != (int) ProductionIndex.Qualifiedidentifier_Identifier_Dot)
                    break;
                ident = (GOLD.Reduction) ident[2].Data;
            }

            return args.ToArray();
        }

        public Expression ProcessFunction(GOLD.Reduction r)
        {
            var args = ProcessQualifiedIdentifier((GOLD.Reduction) r[0].Data);
            var symbol = _owner.ResolveSymbol(args);
            if (symbol == null)
                throw new Exception("Could not find symbol named '" + string.Join(".", args) + "'");

            // The resolved symbol must be an IFunction whose Method returns double and takes only
            // non-out double parameters.
            var function = symbol.Value as IFunction;
            if (function == null)
                throw new Exception("Symbol named '" + string.Join(".", args) + "' is not a function");

            // ReSharper disable once PossibleNullReferenceException
            var functionContext = function.Context;
            // A non-null Context becomes the instance target of the call; a null one makes the
            // call static.
            var functionMethod = function.Method;

            if (functionMethod == null)
                throw new Exception("Implementation of property IFunction.Method returned null");

            if (functionMethod.ReturnType != typeof(double))
                throw new Exception("Invalid return type: Return type must be \"double\" for \"" + function.GetType() +
                                    ".Evaluate\"");

            // Analyse parameters of function
            ParameterInfo[] requiredParameters = functionMethod.GetParameters();
            if (requiredParameters.Any(p => p.ParameterType != typeof (double) || p.IsOut))
                throw new Exception(
                    "Invalid parameter definition: Parameter definition must match pattern ([double[, [...,] double]])");


            // The argument list stored as child 2's tag is split into positional and named
            // arguments; positional arguments fill parameters in declaration order.
            var argList = r.GetTag<ArgList<Expression>>(2);
            var actualPositionalParameters = argList.PositionalArguments.ToList();
            var actualNamedParameters = argList.NamedArguments;

            // For a method f(a, b), the call f(1, 2, 3) fails here.
            if (requiredParameters.Length < actualPositionalParameters.Count)
            {
                throw new Exception("Too many arguments provided for function '" + string.Join(".", args) + "'");
            }

            // The unnamed parameters are the ones in the parameter list that are filled by positional arguments
            var unnamedParameters = requiredParameters.Take(actualPositionalParameters.Count);

            // Named parameters are the remaining ones that are not filled by positional arguments
            var namedParameters = requiredParameters.Skip(actualPositionalParameters.Count);

            // Make sure all required named parameters are present in the function call
            var requiredNamedParameters = namedParameters.Where(p => !p.IsOptional && actualNamedParameters.All(x => x.Key != p.Name));
            // A non-optional parameter left after the positional ones must be named: for f(a, b, c
            // = 1), the call f(1) reports b as missing.
            if (requiredNamedParameters.Any())
            {
                // ReSharper disable once PossibleMultipleEnumeration
                var names = string.Join(", ", requiredNamedParameters.Select(p => p.Name));
                throw new Exception("Missing required argument(s) in function call: " + names);
            }

            // Make sure no named parameters have been specified as a positional parameter also
            var alreadyFilledNamedParameters = actualNamedParameters.Where(a => unnamedParameters.Any(p => a.Key == p.Name));
            // For f(a, b), the call f(1, a: 2) fails here because a was already filled
            // positionally.
            if (alreadyFilledNamedParameters.Any())
            {
                // ReSharper disable once PossibleMultipleEnumeration
                var names = string.Join(", ", alreadyFilledNamedParameters.Select(a => a.Key));
                throw new Exception("Named argument(s) already specified as positional arguments in function call: " + names);
            }

            // Make sure no named parameters are specified that are neither positional nor named in the function call
            var invalidParameters = actualNamedParameters.Where(a => namedParameters.All(p => a.Key != p.Name));
            // Any named argument matching none of the remaining parameters is rejected.
            if (invalidParameters.Any())
            {
                // ReSharper disable once PossibleMultipleEnumeration
                var names = string.Join(", ", invalidParameters.Select(a => a.Key));
                throw new Exception("Invalid argument name(s) in function call: " + names);
            }

            // Fill all the unnamed parameters with the positional parameters
            List<Expression> parameters = actualPositionalParameters.ToList();

            // Try and fill all the named parameters with the named parameters from the function call
            foreach (ParameterInfo parameter in requiredParameters.Skip(actualPositionalParameters.Count))
            {
                // Each remaining parameter, in declaration order, takes its named value or
                // otherwise its DefaultValue; the earlier check ensures a parameter without a
                // value is optional, and Single requires exactly one match.
                IEnumerable<Expression> lookup = actualNamedParameters.Where(arg => arg.Key == parameter.Name).Select(arg => arg.Value);

                if (!lookup.Any())
                    lookup = new[] { Expression.Constant(parameter.DefaultValue) };

                parameters.Add(lookup.Single());
            }

            // With a null instance, Expression.Call builds a static method call.
            var result = Expression.Call(
                functionContext != null ? Expression.Constant(functionContext) : null, functionMethod, parameters);

            return result;
        }

        /// <summary>
        /// Only the value expression, child 2, is returned; the argument name is not part of the
        /// result.
        /// </summary>
        public Expression ProcessNamedArgument(GOLD.Reduction r)
        {
            return r.GetExpression(2);
        }

        /// <summary>
        /// Zero and NaN are false; every other value, infinities included, is true.
        /// </summary>
        private static bool IsTrue(double d)
        {
            return !d.Equals(0.0) && !double.IsNaN(d);
        }

        /// <summary>
        /// Expression.Condition needs a bool test, so double values pass through IsTrue; any other
        /// input type throws ArgumentException.
        /// </summary>
        private Expression ExprDoubleToBool(Expression expression)
        {
            if (expression.Type != typeof (double))
                throw new ArgumentException(
                    string.Format("expression must produce a {0}", typeof (double).FullName), "expression");
            Func<double,bool> istrue = IsTrue;
            return Expression.Call(istrue.Method, expression);
        }

        /// <summary>
        /// Maps true to 1.0 and false to 0.0 so comparison results fit the all-double arithmetic.
        /// </summary>
        private Expression ExprBoolToDouble(Expression expression)
        {
            if (expression.Type != typeof (bool))
                throw new ArgumentException(
                    string.Format("expression must produce a {0}", typeof (bool).FullName), "expression");
            return Expression.Condition(expression, Expression.Constant(1.0), Expression.Constant(0.0));
        }

        /// <summary>
        /// Commas carry no meaning in the expression tree, so nothing is done.
        /// </summary>
        public void PrependComma(GOLD.Token token, Expression item)
        {
        }

        public Expression Finish(Expression intermediateValue)
        {
            // With no locals, the tree is returned unwrapped.
            if (_knownLocals.Count == 0)
                return intermediateValue;

            var nanExpr = Expression.Constant(double.NaN);
            var localVars = _knownLocals.Values;
            // Each local is assigned NaN before the formula runs, so reading a local that has not
            // been assigned gives NaN; the block's value is that of its last expression, the
            // formula.
            var locals = localVars.Select(localVar => (Expression) Expression.Assign(localVar, nanExpr)).ConcatSingle(intermediateValue);
            return Expression.Block(localVars, locals);
        }

        public Expression ProcessLocal(GOLD.Reduction r)
        {
            var name = (string)r[0].Data;
            // The first occurrence of a name creates its variable, and later occurrences return
            // that same variable.
            return _knownLocals.GetOrAdd(name, _ => Expression.Variable(typeof(double)));
        }

        public Expression ProcessLocalAssignment(GOLD.Reduction r)
        {
            var name = (string) r[0].Data;
            // The indexer throws KeyNotFoundException unless ProcessLocal already registered this
            // name.
            var local = _knownLocals[name];

            // Child 2 is assigned to the local and child 4 is then evaluated as the block's value;
            // with child 2 equal to 2 and a body of x*3, the result is 6. The variable is declared
            // by Finish, so the value stays after the body.
            return Expression.Block(Expression.Assign(local, r.GetExpression(2)), r.GetExpression(4));
        }
    }
}
