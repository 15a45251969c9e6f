using System;
using System.Collections.Generic;

namespace BRINENOR.FormulaMasterUtil
{
    /// <summary>
    /// A tree node that holds named child nodes.
    /// </summary>
    public class TreeNode : Dictionary<string, ITreeNode>, ITreeNode
    {
        #region Members

        TreeNodeType type;
        object value;
        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="BRINENOR.FormulaMasterUtil.TreeNode"/> class.
        /// </summary>
        public TreeNode()
        {
            // A public parameterless node is always a Namespace with a null Value; only this path
            // leaves Value null.
            Type = TreeNodeType.Namespace;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="BRINENOR.FormulaMasterUtil.TreeNode"/> class.
        /// </summary>
        /// <param name="type">Type of the node.</param>
        /// <param name="value">Node value.</param>
        /// <exception cref="System.ArgumentNullException">Thrown if the value is null.</exception>
        /// <exception cref="System.ArgumentOutOfRangeException">Thrown if the type is not defined in the <see cref="BRINENOR.FormulaMasterUtil.TreeNodeType"/>.</exception>
        TreeNode(TreeNodeType type, object value)
        {
            // Enum.IsDefined rejects casted integers outside TreeNodeType, so every node holds a
            // named type.
            if (!Enum.IsDefined(typeof(TreeNodeType), type)) throw new ArgumentOutOfRangeException("type");
            // Only Function and Variable nodes come through here, and they always carry a non-null
            // value.
            if (value == null) throw new ArgumentNullException("value");
            Type = type;
            Value = value;
        }
        #endregion

        #region Public methods

        /// <summary>
        /// Adds the specified identifier.
        /// </summary>
        /// <param name="identifier">The identifier.</param>
        /// <param name="value">The value.</param>
        /// <exception cref="System.ArgumentNullException">Thrown if the identifier or value is null.</exception>
        /// <exception cref="System.ArgumentException">Thrown if the identifier already exists in the collection.</exception>
        public void Add(string identifier, IFunction value)
        {
            // The Function struct is boxed into the node value, so later changes to the caller's
            // copy do not reach the stored node.
            base.Add(identifier, new TreeNode(TreeNodeType.Function, value));
        }

        /// <summary>
        /// Adds the specified identifier.
        /// </summary>
        /// <param name="identifier">The identifier.</param>
        /// <param name="value">The value.</param>
        /// <exception cref="System.ArgumentNullException">Thrown if the identifier or value is null.</exception>
        /// <exception cref="System.ArgumentException">Thrown if the identifier already exists in the collection.</exception>
        public void Add(string identifier, Variable value)
        {
            // Dictionary.Add throws on a duplicate or null identifier, so a name can hold only one
            // node in this namespace.
            base.Add(identifier, new TreeNode(TreeNodeType.Variable, value));
        }
        #endregion

        #region Implementation of ITreeNode

        /// <summary>
        /// Gets the type of the node.
        /// </summary>
        /// <value>The type.</value>
        public TreeNodeType Type
        {
            get { return type; }
            // Type and Value are fixed by the constructors; a node's kind never changes after
            // creation.
            private set { type = value; }
        }

        /// <summary>
        /// Gets the node value.
        /// </summary>
        /// <value>The value.</value>
        public object Value
        {
            get { return value; }
            private set { this.value = value; }
        }

        #endregion
    }
}
