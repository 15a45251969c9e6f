using BRINENOR.FormulaMasterUtil;

namespace BRINENOR.OptionsMath.Black76
{
  /// <summary>
  /// Represents the defined functions.
  /// </summary>
  public class Functions : IModule
  {
    /// <summary>
    /// Each leaf is a single shared instance that holds its own cache, so concurrent calls to one
    /// function share that state.
    /// </summary>
    private ITreeNode _root;

    /// <summary>
    /// Defines functions and its root.
    /// </summary>
    public Functions()
    {
      // Function names resolve as path segments such as B76 / Delta / Call. Gamma and Vega have no
      // call/put split because both sides share one value.
      _root = new TreeNode { { "B76", new TreeNode { 
                { "Delta", new TreeNode { {"Call",  new Delta(true)}, {"Put", new Delta(false)}} },
                { "Gamma",  new Gamma()},
                { "ImpPrice", new TreeNode { {"Call",  new ImpliedPrice(true)}, {"Put", new ImpliedPrice(false)}} },
                { "ImpVol", new TreeNode { {"Call",  new ImpliedVolatility(true)}, {"Put", new ImpliedVolatility(false)}} },
                { "Price", new TreeNode { {"Call",  new Price(true)}, {"Put", new Price(false)}} },
                { "Rho", new TreeNode { {"Call",  new Rho(true)}, {"Put", new Rho(false)}} },
                { "Theta", new TreeNode { {"Call",  new Theta(true)}, {"Put", new Theta(false)}} },
                { "Vega", new Vega()},
              } } };
    }

    #region Properties

    /// <summary>
    /// Gets the name of module.
    /// </summary>
    /// <value>The name.</value>
    public string Name
    {
      get { return "Black 76"; }
    }

    /// <summary>
    /// Gets the root of this module.
    /// </summary>
    /// <value>The root node.</value>
    public ITreeNode Root
    {
      get { return _root; }
      private set { _root = value; }
    }

    #endregion Properties
  }
}
