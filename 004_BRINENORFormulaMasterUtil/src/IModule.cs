/*
 * Describes a named module whose contents hang from one root tree node.
 */
namespace BRINENOR.FormulaMasterUtil
{
    public interface IModule
    {
        string Name { get; }
        ITreeNode Root { get; }
    }
}
