/*
 * Exposes a tree with one node, "Primary", whose variables are filled from an instrument's prices,
 * quantities and contract data each time UpdateVariables is called; between calls the variables
 * keep their last values.
 */
using BRINENOR.FormulaMasterUtil;
using BRINENOR.CALRAREN;

namespace BRINENOR.GK3
{
  public class InstrumentListFormVariables : IModule
  {
    private readonly InstrumentVariables _instrumentVariables;
    private readonly TreeNode _backing = new TreeNode();

    #region Constructors

    public InstrumentListFormVariables()
    {
      _instrumentVariables = new InstrumentVariables();
      _backing.Add("Primary", _instrumentVariables);
    }

    #endregion

    #region IModule Members

    /// <summary>
    /// Reports the type name of InstrumentVariables, not of this class.
    /// </summary>
    public string Name
    {
      get { return typeof(InstrumentVariables).Name; }
    }

    public ITreeNode Root
    {
      get { return _backing; }
    }

    #endregion

    /// <summary>
    /// A null instrument leaves the previous values in place, and a missing strike is stored as
    /// NaN, matching the variables' initial values.
    /// </summary>
    public void UpdateVariables(IInstrument instrument)
    {
      if (instrument == null || _instrumentVariables == null)
        return;

      _instrumentVariables.Ask.Value = instrument.MergedAsk.Custom;
      _instrumentVariables.Bid.Value = instrument.MergedBid.Custom;
      _instrumentVariables.Last.Value = instrument.Last.Custom;
      _instrumentVariables.Settle.Value = instrument.Settle.Custom;
      _instrumentVariables.Strike.Value = instrument.Strike ?? double.NaN;
      _instrumentVariables.PriceIncrement.Value = instrument.PriceIncrement;
      _instrumentVariables.YearsToExpiry.Value = instrument.YearsToExpiry;
      _instrumentVariables.AskQty.Value = instrument.MergedAskQuantity;
      _instrumentVariables.BidQty.Value = instrument.MergedBidQuantity;
    }
  }
}
