/*
 * Holds order book depth as four price-to-quantity tables, direct and implied for each of ask and
 * bid, plus merged ask and bid tables built on demand. Ask tables sort by ascending Price.Decimal
 * and bid tables by descending Price.Decimal, so the first entry of each table is its best price.
 * The merged tables add implied quantities onto direct ones and are cached on first read.
 */
namespace BRINENOR.CALRAREN
{
  using System;
  using System.Collections.Generic;

  /// <summary>
  /// Represents the order book depth. Prices are always in decimal format. Therefore, collections in this class use <see cref="PriceDecimal"/> or its conversion as keys.
  /// </summary>
  [Serializable]
  public class DepthLists
  {
    /// <summary>
    /// Orders asks from low to high; prices with equal Decimal values count as the same key.
    /// </summary>
    [Serializable]
    class AskComparer : IComparer<Price>
    {
      #region IComparer<PriceDecimal> Members

      public int Compare(Price x, Price y)
      {
        return x.Decimal.CompareTo(y.Decimal);
      }

      #endregion
    }

    [Serializable]
    class BidComparer : IComparer<Price>
    {
      #region IComparer<PriceDecimal> Members

      /// <summary>
      /// The operands are swapped, so bids run from high to low.
      /// </summary>
      public int Compare(Price x, Price y)
      {
        return y.Decimal.CompareTo(x.Decimal);
      }

      #endregion
    }

    public DepthLists()
    {
      _directAsk = new SortedDictionary<Price, uint>(new AskComparer());
      _directBid = new SortedDictionary<Price, uint>(new BidComparer());
      _impliedAsk = new SortedDictionary<Price, uint>(new AskComparer());
      _impliedBid = new SortedDictionary<Price, uint>(new BidComparer());
    }

    /// <summary>
    /// All four inputs are checked for null before any table is filled; Add throws if an input
    /// repeats a price, judged by Decimal.
    /// </summary>
    public DepthLists(IEnumerable<KeyValuePair<Price, uint>> directAsk, IEnumerable<KeyValuePair<Price, uint>> directBid, IEnumerable<KeyValuePair<Price, uint>> impliedAsk, IEnumerable<KeyValuePair<Price, uint>> impliedBid)
      : this()
    {
      if (directAsk == null)
      {
        throw new ArgumentNullException("directAsk");
      }
      if (directBid == null)
      {
        throw new ArgumentNullException("directBid");
      }
      if (impliedAsk == null)
      {
        throw new ArgumentNullException("impliedAsk");
      }
      if (impliedBid == null)
      {
        throw new ArgumentNullException("impliedBid");
      }

      foreach (var item in directAsk)
      {
        _directAsk.Add(item.Key, item.Value);
      }
      foreach (var item in directBid)
      {
        _directBid.Add(item.Key, item.Value);
      }
      foreach (var item in impliedAsk)
      {
        _impliedAsk.Add(item.Key, item.Value);
      }
      foreach (var item in impliedBid)
      {
        _impliedBid.Add(item.Key, item.Value);
      }
    }

    #region Fields

    private readonly SortedDictionary<Price, uint> _directAsk;
    private readonly SortedDictionary<Price, uint> _directBid;

    /// <summary>
    /// Null until the matching Merged getter is first read and never reset afterwards, so later
    /// changes made to the direct or implied tables through their getters are not reflected once a
    /// merged table exists.
    /// </summary>
    private SortedDictionary<Price, uint> _mergedAsk;
    private SortedDictionary<Price, uint> _mergedBid;

    private readonly SortedDictionary<Price, uint> _impliedAsk;
    private readonly SortedDictionary<Price, uint> _impliedBid;

    #endregion

    private static SortedDictionary<Price, uint> Merge(SortedDictionary<Price, uint> direct, SortedDictionary<Price, uint> implied, IComparer<Price> comparer)
    {
      // Copies the direct entries under the given comparer, then folds the implied entries in. For
      // example, direct ask {100: 5} and implied ask {100: 3, 101: 2} give {100: 8, 101: 2}.
      var ret = new SortedDictionary<Price, uint>(direct, comparer);
      // caveat: don't use IEnumerable.Concat()! Quantities at equal prices are summed.
      foreach (var foo in implied)
      {
        if (ret.ContainsKey(foo.Key))
        {
          ret[foo.Key] += foo.Value;
        }
        else
        {
          ret.Add(foo.Key, foo.Value);
        }
      }
      return ret;
    }

    #region Attributes

    /// <summary>
    /// Returns the live table rather than a copy, so callers can change it.
    /// </summary>
    public SortedDictionary<Price, uint> DirectAsk
    {
      get { return _directAsk; }
    }

    public SortedDictionary<Price, uint> DirectBid
    {
      get { return _directBid; }
    }

    public SortedDictionary<Price, uint> MergedAsk
    {
      get
      {
        if (_mergedAsk == null)
        {
          _mergedAsk = Merge(_directAsk, _impliedAsk, new AskComparer());
        }
        return _mergedAsk;
      }
    }

    public SortedDictionary<Price, uint> MergedBid
    {
      get
      {
        if (_mergedBid == null)
        {
          _mergedBid = Merge(_directBid, _impliedBid, new BidComparer());
        }
        return _mergedBid;
      }
    }

    public SortedDictionary<Price, uint> ImpliedAsk
    {
      get { return _impliedAsk; }
    }

    public SortedDictionary<Price, uint> ImpliedBid
    {
      get { return _impliedBid; }
    }

    #endregion
  }
}
