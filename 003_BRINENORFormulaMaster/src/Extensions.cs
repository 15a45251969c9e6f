/*
 * Routes each GOLD parser reduction to the matching method of an IReductionVisitor, chosen by the
 * reduction's production index. Child results are read back from the Tag of each child reduction,
 * so a child's result must be on its Tag before its parent is handled. Argument lists are built up
 * as ArgList values one reduction at a time, and each comma is passed to PrependComma with the
 * argument that follows it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using GOLD;
using System.Linq.Expressions;

namespace BRINENOR.FormulaMaster
{
    static class Extensions
    {
        public static AnnotationNode GetAnnotationNode(this Reduction @this, int i)
        {
            return @this.GetTag<AnnotationNode>(i);
        }

        /// <summary>
        /// Takes the visitor's result for one reduction; T is the visitor's result type and must be
        /// a reference type. Unlisted productions throw NotSupportedException.
        /// </summary>
        public static object ProcessReduction<T>(this IReductionVisitor<T> @this, GOLD.Reduction r) where T: class
        {
            if (@this == null) throw new ArgumentNullException("this");
            if (r == null) throw new ArgumentNullException("r");
            // The production's table index is cast straight to ProductionIndex, so the enum must
            // list the productions in the grammar table's order.
            var index = (ProductionIndex)r.Parent.TableIndex();
            switch (index) {
                case ProductionIndex.Localassignments_Local_Coloneq_Semi:
                    return @this.ProcessLocalAssignment(r);
                case ProductionIndex.Conditionalexp_Question_Colon:
                    return @this.ProcessTernary(r);

                case ProductionIndex.Orexp_Pipe:
                case ProductionIndex.Andexp_Amp:
                case ProductionIndex.Xorexp_Caret:
                    return @this.ProcessBinaryLogical(r);

                case ProductionIndex.Equalityexp_Eq:
                case ProductionIndex.Equalityexp_Exclameq:

                case ProductionIndex.Compareexp_Lt:
                case ProductionIndex.Compareexp_Gt:
                case ProductionIndex.Compareexp_Lteq:
                case ProductionIndex.Compareexp_Gteq:
                    return @this.ProcessBinaryComparison(r);

                case ProductionIndex.Addexp_Plus:
                case ProductionIndex.Addexp_Minus:
                case ProductionIndex.Multexp_Times:
                case ProductionIndex.Multexp_Div:
                case ProductionIndex.Multexp_Percent:
                case ProductionIndex.Powexp_Timestimes:
                    return @this.ProcessBinaryArithmetic(r);

                case ProductionIndex.Unaryexp_Exclam:
                case ProductionIndex.Unaryexp_Plus:
                case ProductionIndex.Unaryexp_Minus:
                case ProductionIndex.Primaryexp_Lparan_Rparan:
                    return @this.ProcessUnary(r);

                case ProductionIndex.Functionexp_Lparan_Rparan:
                case ProductionIndex.Argsopt_Comma:
                case ProductionIndex.Posarglistopt2:
                case ProductionIndex.Posarglist_Comma:
                case ProductionIndex.Namedarglist_Comma:
                case ProductionIndex.Namedarg_Identifier_Colon:
                    return ProcessFunctional(@this, r);

                case ProductionIndex.Primary:
                    return @this.ProcessVariable(r);

                case ProductionIndex.Primary_Local:
                    return @this.ProcessLocal(r);

                case ProductionIndex.Literal_Posdecliteral:
                case ProductionIndex.Literal_Posrealliteral:
                case ProductionIndex.Literal_0:
                    return @this.ProcessLiteral(r);

                case ProductionIndex.Qualifiedidentifier_Identifier_Dot:
                case ProductionIndex.Qualifiedidentifier_Identifier:
                    return null;

                // Seeds a list with one named pair or one positional argument; later comma
                // productions extend it.
                case ProductionIndex.Namedarglist:
                    return new ArgList<T>(null, new[] { r.GetTag<KeyValuePair<string,T>>(0) });
                
                case ProductionIndex.Posarglist:
                    return new ArgList<T>(new[] { r.GetTag<T>(0) }, null);
                
                // Productions with a single child that carries the value pass that child's result
                // up unchanged, so an expression such as 2 keeps the literal's result through
                // every level from Literal up to Expression.
                case ProductionIndex.Localassignments:
                case ProductionIndex.Expression:
                case ProductionIndex.Conditionalexp:
                case ProductionIndex.Orexp:
                case ProductionIndex.Andexp:
                case ProductionIndex.Xorexp:
                case ProductionIndex.Equalityexp:
                case ProductionIndex.Compareexp:
                case ProductionIndex.Addexp:
                case ProductionIndex.Multexp:
                case ProductionIndex.Powexp:
                case ProductionIndex.Unaryexp:
                case ProductionIndex.Functionexp:
                case ProductionIndex.Primaryexp:
                case ProductionIndex.Primary2:
                case ProductionIndex.Argsopt:
                case ProductionIndex.Argsopt2:
                case ProductionIndex.Posarglistopt:
                case ProductionIndex.Posarg:
                    return r.GetTag(0);
            }
            throw new NotSupportedException();
        }

        /// <summary>
        /// Handles the function-call production and the argument-list productions, returning the
        /// visitor's result or an ArgList built from child tags.
        /// </summary>
        private static object ProcessFunctional<T>(this IReductionVisitor<T> @this, Reduction r) where T : class
        {
            if (@this == null) throw new ArgumentNullException("this");
            if (r == null) throw new ArgumentNullException("r");
            var index = (ProductionIndex)r.Parent.TableIndex();
            switch (index) {
                case ProductionIndex.Functionexp_Lparan_Rparan:
                    return @this.ProcessFunction(r);
                case ProductionIndex.Posarglistopt2:
                    return new ArgList<T>(null, null);
                // Joins positional arguments at child 0 with named arguments at child 2; the comma
                // at child 1 goes to the first named argument's value.
                case ProductionIndex.Argsopt_Comma: {
                    var posArgs = r.GetTag<ArgList<T>>(0).PositionalArguments;
                    var namedArgs = r.GetTag<ArgList<T>>(2).NamedArguments;
                    @this.PrependComma(r[1], namedArgs.First().Value);
                    return new ArgList<T>(posArgs, namedArgs);
                }
                // Appends to the left-hand list, so f(a, b, c) builds [a], then [a, b], then [a,
                // b, c], with each comma attached to the argument after it.
                case ProductionIndex.Posarglist_Comma: {
                    var posArgs = r.GetTag<ArgList<T>>(0).PositionalArguments;
                    var newArg = r.GetTag<T>(2);
                    @this.PrependComma(r[1], newArg);
                    return new ArgList<T>(posArgs.Concat(new[] { newArg }), null);
                }
                case ProductionIndex.Namedarglist_Comma: {
                    var namedArgs = r.GetTag<ArgList<T>>(0).NamedArguments;
                    var newNamedArg = r.GetTag<KeyValuePair<string, T>>(2);
                    @this.PrependComma(r[1], newNamedArg.Value);
                    // Compares keys by exact string match; f(x: 1, x: 2) throws with the message
                    // ending in x.
                    if (namedArgs.Any(x => x.Key == newNamedArg.Key)) throw new Exception("Named argument specified more than once: " + newNamedArg.Key);
                    return new ArgList<T>(null, namedArgs.Concat(new[] { newNamedArg }));
                }
                case ProductionIndex.Namedarg_Identifier_Colon:
                    // Child 0 here is the identifier token, so its Data is read as the name string
                    // rather than as a reduction.
                    return MakePair.Do((string)r[0].Data, @this.ProcessNamedArgument(r));
            }
            throw new NotSupportedException();
        }

        public static Expression GetExpression(this Reduction @this, int i)
        {
            return @this.GetTag<Expression>(i);
        }

        /// <summary>
        /// Child i must be a reduction, not a terminal token, or the cast throws
        /// InvalidCastException.
        /// </summary>
        public static object GetTag(this Reduction @this, int i)
        {
            return ((Reduction)@this[i].Data).Tag;
        }

        /// <summary>
        /// A wrong type throws InvalidCastException; a null tag read as a value type such as
        /// KeyValuePair throws NullReferenceException on unboxing.
        /// </summary>
        public static T GetTag<T>(this Reduction @this, int i)
        {
            return (T)@this.GetTag(i);
        }
    }
}
