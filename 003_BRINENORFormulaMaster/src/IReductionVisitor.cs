/*
 * Declares one callback per kind of grammar reduction, each building a T from a GOLD Reduction,
 * plus Finish to post-process a completed value and PrependComma to receive a comma token
 * alongside an item.
 */
using GOLD;

namespace BRINENOR.FormulaMaster
{
    internal interface IReductionVisitor<T> where T: class
    {
        T ProcessTernary(Reduction r);
        T ProcessBinaryLogical(Reduction r);
        T ProcessBinaryComparison(Reduction r);
		T ProcessBinaryArithmetic(Reduction r);
        T ProcessUnary(Reduction r);
        T ProcessLiteral(Reduction r);
        T ProcessVariable(Reduction r);
        T ProcessFunction(Reduction r);
        T ProcessNamedArgument(Reduction r);
        T Finish(T intermediateValue);
        void PrependComma(Token token, T item);
        T ProcessLocal(Reduction r);
        T ProcessLocalAssignment(Reduction r);
    }
}
