/*
 * Exposes a reflected method together with an associated context object.
 */
using System.Reflection;

namespace BRINENOR.FormulaMasterUtil
{
    public interface IFunction
    {
        object Context { get; }
        MethodInfo Method { get; }
    }
}
