/*
 * A category node in a formula-variable tree that holds an instrument's price, quantity and
 * contract variables, each starting at NaN. Its ITreeNode members delegate to a private TreeNode
 * that the constructor fills once by reflection over this class's own properties.
 */
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using BRINENOR.FormulaMasterUtil;

namespace BRINENOR.GK3
{
  public sealed class InstrumentVariables : ITreeNode 
  {
    #region Fields

    private readonly TreeNode _backing = new TreeNode();

    private readonly Variable _bid = new Variable(double.NaN, false);
    private readonly Variable _ask = new Variable(double.NaN, false);

    private readonly Variable _last = new Variable(double.NaN, false);
    private readonly Variable _settle = new Variable(double.NaN, false);

    private readonly Variable _strike = new Variable(double.NaN, false);

    private readonly Variable _priceIncrement = new Variable(double.NaN, false);
    private readonly Variable _yearsToExpiry = new Variable(double.NaN, false);

    private readonly Variable _bidQty = new Variable(double.NaN, false);
    private readonly Variable _askQty = new Variable(double.NaN, false);

    #endregion

    /// <summary>
    /// Registers every public instance property of type Variable under its property name, so a new
    /// Variable property appears in the tree with no further code. Field initializers have already
    /// run before this body, so each getter returns a live object.
    /// </summary>
    public InstrumentVariables()
    {
      PropertyInfo[] properties = GetType().GetProperties(BindingFlags.Instance | BindingFlags.Public);
      foreach (PropertyInfo propInfo in properties.Where(x => x.PropertyType == typeof(Variable)))
        _backing.Add(propInfo.Name, (Variable) propInfo.GetValue(this, null));
    }


    public Variable Bid { get { return _bid; } }
    public Variable Ask { get { return _ask; } }

    public Variable Last { get { return _last; } }
    public Variable Settle { get { return _settle; } }

    public Variable Strike { get { return _strike; } }

    public Variable PriceIncrement { get { return _priceIncrement; } }
    public Variable YearsToExpiry { get { return _yearsToExpiry; } }

    public Variable BidQty { get { return _bidQty; } }
    public Variable AskQty { get { return _askQty; } }

    #region ITreeNode

    /// <summary>
    /// Value is always null: as a category the node carries its data only in its children.
    /// </summary>
    public TreeNodeType Type { get { return TreeNodeType.Category; } }

    public object Value { get { return null; } }

    public int Count { get { return _backing.Count; } }

    public ITreeNode this[string identifier]
    {
      get { return _backing[identifier]; }
    }

    public IEnumerator<KeyValuePair<string, ITreeNode>> GetEnumerator()
    {
      return _backing.GetEnumerator();
    }

    IEnumerator IEnumerable.GetEnumerator()
    {
      return GetEnumerator();
    }

    public bool TryGetValue(string identifier, out ITreeNode value)
    {
      return _backing.TryGetValue(identifier, out value);
    }

    #endregion
  }
}
