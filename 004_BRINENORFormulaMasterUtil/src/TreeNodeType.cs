namespace BRINENOR.FormulaMasterUtil
{
    public enum TreeNodeType
    {
        /// <summary>
        /// Numbering starts at 1, so a default zero value matches no node type.
        /// </summary>
        Namespace = 1,
        Function,
        Variable,
        // Other names that callers give an inner node.
        Branch = Namespace,
        Category = Namespace,
        Map = Namespace
    }
}
