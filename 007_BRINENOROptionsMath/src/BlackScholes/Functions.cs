/*
 * Exposes the Black-Scholes calculators as a named tree under the key "BS", with each greek either
 * a single calculator or a node with "Call" and "Put" children. The tree is built once in the
 * constructor and returned unchanged through Root.
 */
using BRINENOR.FormulaMasterUtil;

namespace BRINENOR.OptionsMath.BlackScholes
{
  /// <summary>
  /// Represents the defined functions.
  /// </summary>
  public class Functions : IModule
  {
    private ITreeNode _root;

    /// <summary>
    /// Defines functions and its root.
    /// </summary>
    public Functions()
    {
      // Each leaf is one long-lived instance. Instances derived from BlackScholesBase keep their
      // previous inputs and cached intermediates, so repeated calls through the same leaf
      // recompute only the terms whose inputs changed. Color, DualGamma, Gamma, Vanna, Vega and
      // Volga have no call/put split here.
      _root = new TreeNode { { "BS", new TreeNode {
                { "Charm", new TreeNode { {"Call",  new Charm(true)}, {"Put", new Charm(false)}} },
                { "Color", new Color()},
                { "Delta", new TreeNode { {"Call",  new Delta(true)}, {"Put", new Delta(false)}} },
                { "DualDelta", new TreeNode { {"Call",  new DualDelta(true)}, {"Put", new DualDelta(false)}} },
                { "DualGamma", new DualGamma()},
                { "Gamma",  new Gamma()},
                { "ImpPrice", new TreeNode { {"Call",  new ImpliedPrice(true)}, {"Put", new ImpliedPrice(false)}} },
                { "ImpVol", new TreeNode { {"Call",  new ImpliedVolatility(true)}, {"Put", new ImpliedVolatility(false)}} },
                { "Price", new TreeNode { {"Call",  new Price(true)}, {"Put", new Price(false)}} },
                { "Rho", new TreeNode { {"Call",  new Rho(true)}, {"Put", new Rho(false)}} },
                { "Theta", new TreeNode { {"Call",  new Theta(true)}, {"Put", new Theta(false)}} },
                { "Vanna", new Vanna()},
                { "Vega", new Vega()},
                { "Volga", new Volga()},
              } }};
    }

    /// <summary>
    /// Gets the name.
    /// </summary>
    /// <value>The name.</value>
    public string Name
    {
      get { return "Black Scholes"; }
    }

    /// <summary>
    /// Gets the root of module.
    /// </summary>
    /// <value>The root of module.</value>
    public ITreeNode Root
    {
      get { return _root; }
      // The setter is private, so only this class can replace the tree after construction.
      private set { _root = value; }
    }
  }
}
