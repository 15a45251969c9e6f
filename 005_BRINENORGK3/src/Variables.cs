/*
 * Publishes market prices and other values as a named tree that formulas read, and keeps it in
 * step with an InstrumentList. The primary instrument and each reference instrument get an
 * InstrumentVariables node, named "Primary" and "Reference1", "Reference2" and so on. Every shown
 * Variable starts as NaN. The constructor subscribes to four InstrumentList events, and Dispose
 * removes them again. Price and quantity changes are copied into the existing nodes, while a new
 * primary or a changed reference collection rebuilds those nodes and raises VariablesChanged.
 */
using System.Reflection;
using System.Linq;
using System.ComponentModel;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Security;
using System;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Event;
using BRINENOR.FormulaMasterUtil;

namespace BRINENOR.GK3
{
	/// <summary>
	/// Exposes market data for use in formulas
	/// </summary>
	[SuppressUnmanagedCodeSecurity]
	public sealed class Variables : IModule, IDisposable
	{
		public readonly InstrumentList InstrumentList;
		public event EventHandler VariablesChanged;

		#region Class variables

		public string Name { get { return "Variables"; } }

		public ITreeNode Root { get { return _backing; } }



		public InstrumentVariables Primary { get { return _primary; } }

		public IList<InstrumentVariables> References { get { return _references.AsReadOnly(); } }

		public Variable Volatility { get { return _volatility; } }

		public Variable YearsToExpiry { get { return _yearsToExpiry; } }

		public FillVariables Fill { get { return _fill; } }

		public Variable Rate { get { return _rate; } }

		public Variable CV1 { get { return _cv1; } }

		public Variable CV2 { get { return _cv2; } }

		#endregion

		#region Instance variables

		InstrumentVariables _primary;

		readonly TreeNode _backing = new TreeNode();

		readonly List<InstrumentVariables> _references = new List<InstrumentVariables>();

		readonly Variable _volatility = new Variable(double.NaN), _yearsToExpiry = new Variable(double.NaN);

		readonly FillVariables _fill = new FillVariables();

		readonly Variable _rate = new Variable(double.NaN), _cv1 = new Variable(double.NaN), _cv2 = new Variable(double.NaN);

		#endregion

		#region Constructors

		/// <summary>
		/// The primary and reference nodes are built before the handlers are attached, and
		/// ForceUpdate then refreshes every instrument node once more.
		/// </summary>
		public Variables(InstrumentList instrumentList)
		{
			InstrumentList = instrumentList;

			ResetPrimary();
			ResetReferences();

			InstrumentList.PrimaryChanged += instrumentList_PrimaryChanged;
			InstrumentList.References.CollectionChanged += _instrumentList_CollectionChanged;
			InstrumentList.InstrumentUpdated += _instrumentList_InstrumentUpdated;
			InstrumentList.InstrumentPriceModelChanged += instrumentList_InstrumentPriceModelChanged;

			// Reflection adds every public Variable property under its own name (Volatility,
			// YearsToExpiry, Rate, CV1, CV2). Fill is a FillVariables rather than a Variable, so
			// it needs its own Add.
			var allProperties = GetType().GetProperties(BindingFlags.Instance | BindingFlags.Public);
			foreach (var property in allProperties.Where(x => x.PropertyType == typeof(Variable)))
				_backing.Add(property.Name, (Variable)property.GetValue(this, null));
			_backing.Add("Fill", _fill);

			ForceUpdate();
		}

		#endregion

		#region Instance methods
		public void Dispose()
		{
			InstrumentList.PrimaryChanged -= instrumentList_PrimaryChanged;
			InstrumentList.References.CollectionChanged -= _instrumentList_CollectionChanged;
			InstrumentList.InstrumentUpdated -= _instrumentList_InstrumentUpdated;
			InstrumentList.InstrumentPriceModelChanged -= instrumentList_InstrumentPriceModelChanged;
		}

		/// <summary>
		/// Finds the node by the instrument's position. If the two reference counts differ, the
		/// collection is mid-change and its rebuild will refresh the values anyway.
		/// </summary>
		void instrumentList_InstrumentPriceModelChanged(object sender, InstrumentEventArgs e)
		{
			var instrument = e.Instrument;
			InstrumentVariables instVar;
			if (instrument == InstrumentList.Primary) instVar = _primary;
			else
			{
				var refIndex = InstrumentList.References.IndexOf(instrument);
				if (refIndex < 0) return;
				// Instrument List changed! It'll also get updated
				if (InstrumentList.References.Count != _references.Count) return;
				instVar = _references[refIndex];
			}
			UpdateVariables(instVar, instrument);
		}

		void instrumentList_PrimaryChanged(object sender, System.EventArgs e)
		{
			ResetPrimary();
			OnVariablesChanged();
		}

		void _instrumentList_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
		{
			ResetReferences();
			OnVariablesChanged();
		}

		/// <summary>
		/// An instrument that is neither the primary nor in References is ignored.
		/// </summary>
		void _instrumentList_InstrumentUpdated(object sender, InstrumentEventArgs e)
		{
			InstrumentVariables iVar;
			if (e.Instrument == InstrumentList.Primary) iVar = _primary;

			else
			{
				var refIndex = InstrumentList.References.IndexOf(e.Instrument);
				if (refIndex < 0) return;
				iVar = _references[refIndex];
			}

			if (iVar != null) UpdateVariables(iVar, e.Instrument);
		}

		/// <summary>
		/// An existing InstrumentVariables is reused when the primary changes, so anything holding
		/// that node keeps seeing updates. Assigning through the indexer avoids a duplicate
		/// "Primary" key.
		/// </summary>
		void ResetPrimary()
		{
			var primary = InstrumentList.Primary;
			if (primary != null)
			{
				if (_primary == null) _primary = new InstrumentVariables();

				_backing["Primary"] = _primary;
				UpdateVariables(_primary, primary);
			}
			else
			{
				_primary = null;
				_backing.Remove("Primary");
			}
		}

		/// <summary>
		/// Removes the keys for the old count before clearing, then renumbers from one. With three
		/// references the keys are Reference1 to Reference3.
		/// </summary>
		void ResetReferences()
		{
			for (var i = _references.Count - 1; i >= 0; i--) _backing.Remove("Reference" + (i + 1));
			_references.Clear();

			var iList = InstrumentList.References;
			for (var i = 0; i <= iList.Count - 1; i++)
			{
				var instrument = iList[i];
				var instVar = new InstrumentVariables();
				_references.Add(instVar);
				_backing.Add("Reference" + (i + 1), instVar);
				UpdateVariables(instVar, instrument);
			}
		}

		/// <summary>
		/// Updates only the field named by the changed property. A null descriptor means a full
		/// refresh, and names outside the six cases, such as Strike, change nothing.
		/// </summary>
		private void UpdateVariables(InstrumentVariables instrumentVariables, IInstrument instrument, PropertyDescriptor propDesc)
		{
			if (propDesc == null)
			{
				UpdateVariables(instrumentVariables, instrument);
				return;
			}

			// ReSharper disable once JoinNullCheckWithUsage
			if (instrumentVariables == null || instrument == null) return;

			switch (propDesc.Name)
			{
				case "MergedAsk":
					instrumentVariables.Ask.Value = instrument.MergedAsk.Custom;
					return;
				case "MergedBid":
					instrumentVariables.Bid.Value = instrument.MergedBid.Custom;
					return;
				case "Last":
					instrumentVariables.Last.Value = instrument.Last.Custom;
					return;
				case "Settle":
					instrumentVariables.Settle.Value = instrument.Settle.Custom;
					return;
				case "MergedBidQuantity":
					instrumentVariables.BidQty.Value = instrument.MergedBidQuantity;
					return;
				case "MergedAskQuantity":
					instrumentVariables.AskQty.Value = instrument.MergedAskQuantity;
					return;
			}
		}

		private void UpdateVariables(InstrumentVariables instrumentVariables, IInstrument instrument)
		{
			if (instrument == null || instrumentVariables == null) return;

			instrumentVariables.Ask.Value = instrument.MergedAsk.Custom;
			instrumentVariables.Bid.Value = instrument.MergedBid.Custom;
			instrumentVariables.Last.Value = instrument.Last.Custom;
			instrumentVariables.Settle.Value = instrument.Settle.Custom;
			// A missing strike becomes NaN, the same "no value" marker the variables start with.
			instrumentVariables.Strike.Value = instrument.Strike ?? double.NaN;
			instrumentVariables.PriceIncrement.Value = instrument.PriceIncrement;
			instrumentVariables.YearsToExpiry.Value = instrument.YearsToExpiry;
			instrumentVariables.AskQty.Value = instrument.MergedAskQuantity;
			instrumentVariables.BidQty.Value = instrument.MergedBidQuantity;
		}

		#endregion

		public void ForceUpdate()
		{
			if (InstrumentList.Primary != null) UpdateVariables(_primary, InstrumentList.Primary);
			// Zip pairs each node with the instrument at the same position and stops at the
			// shorter list.
			foreach (var variable in _references.Zip(InstrumentList.References, MakePair.Do)) UpdateVariables(variable.Key, variable.Value);
		}

		void OnVariablesChanged()
		{
			if (VariablesChanged != null)
				VariablesChanged(this, EventArgs.Empty);
		}

		#region Embedded types

		/// <summary>
		/// Details order entry parameters
		/// </summary>
		public sealed class FillVariables : ITreeNode
		{
			readonly TreeNode _backing = new TreeNode();
			readonly Variable _price = new Variable(double.NaN), _qty = new Variable(double.NaN);

			/// <summary>
			/// Price and Qty start as NaN and are the only entries in this map.
			/// </summary>
			public FillVariables()
			{
				_backing.Add("Price", _price);
				_backing.Add("Qty", _qty);
			}

			public Variable Price
			{
				get { return _price; }
			}

			public Variable Qty
			{
				get { return _qty; }
			}





			public TreeNodeType Type
			{
				get { return TreeNodeType.Map; }
			}

			/// <summary>
			/// As a map node it has no value of its own; its content is reached through the indexer
			/// and enumeration.
			/// </summary>
			public object Value
			{
				get { return null; }
			}

			public int Count
			{
				get { return _backing.Count; }
			}

			public ITreeNode this[string identifier]
			{
				get { return _backing[identifier]; }
			}

			public IEnumerator<KeyValuePair<string, ITreeNode>> GetEnumerator()
			{
				return _backing.GetEnumerator();
			}

			System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
			{
				return GetEnumerator();
			}

			public bool TryGetValue(string identifier, out ITreeNode value)
			{
				return _backing.TryGetValue(identifier, out value);
			}
		}

		#endregion
	}
}
