/*
 * Defines a tree node that lists its children as identifier–node pairs and finds them by
 * identifier.
 */
using System.Collections.Generic;

namespace BRINENOR.FormulaMasterUtil
{
    public interface ITreeNode : IEnumerable<KeyValuePair<string, ITreeNode>>
    {
        ITreeNode this[string identifier] { get; }

        bool TryGetValue(string identifier, out ITreeNode value);

        /// <summary>
        /// TreeNodeType has three distinct values, because Branch, Category and Map all equal
        /// Namespace.
        /// </summary>
        TreeNodeType Type { get; }

        object Value { get; }

        int Count { get; }
    }
}
