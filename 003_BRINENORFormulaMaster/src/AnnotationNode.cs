using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace BRINENOR.FormulaMaster
{
    /// <summary>
    /// Either a leaf holding one Value or a branch holding child Nodes; a leaf's Nodes hold only what
    /// is put before its Value, such as the comma ahead of an argument. Enumerating it flattens the
    /// whole tree in child order.
    /// </summary>
    public class AnnotationNode : IEnumerable<Annotation>
    {
        public List<AnnotationNode> Nodes { get; private set; }
        public Annotation Value { get; private set; }

        public AnnotationNode(Annotation value)
        {
            if (value == null) throw new ArgumentNullException("value");
            this.Value = value;
            this.Nodes = new List<AnnotationNode>();
        }

        public static implicit operator AnnotationNode(Annotation value)
        {
            return new AnnotationNode(value);
        }

        /// <summary>
        /// With no arguments this makes an empty branch that yields nothing. Only an explicit null
        /// array is rejected.
        /// </summary>
        public AnnotationNode(params AnnotationNode[] nodes)
        {
            if (nodes == null) throw new ArgumentNullException("nodes");
            this.Nodes = nodes.ToList();
        }

        public IEnumerator<Annotation> GetEnumerator()
        {
            // A leaf yields the nodes put before it, then its single annotation. A branch recurses
            // lazily and skips null children, so callers can pass optional nodes as null.
            if (this.Value != null) {
                return this.Nodes.SelectMany(x => x).Concat(Enumerable.Repeat(this.Value, 1)).GetEnumerator()
                    ;
            }
            else
            return (from x in this.Nodes
                    where x != null
                    from y in x
                    select y)
                    .GetEnumerator()
                    ;
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return this.GetEnumerator();
        }
    }
}
