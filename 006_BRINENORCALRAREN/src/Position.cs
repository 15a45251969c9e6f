using System.ComponentModel;
using System.Diagnostics;
using System.Threading;
using BRINENOR.CALRAREN.Enumeration;

namespace BRINENOR.CALRAREN
{
	/// <summary>
	/// Represents an instrument position.
	/// </summary>
	public class Position : INotifyPropertyChanged
	{
		public const string WorkingAskQuantityPropertyName = "WorkingAskQuantity";
		public const string WorkingBidQuantityPropertyName = "WorkingBidQuantity";
		public const string FilledAskQuantityPropertyName = "FilledAskQuantity";
		public const string FilledBidQuantityPropertyName = "FilledBidQuantity";
		public const string NetPositionPropertyName = "NetPosition";

		/// <summary>
		/// Each counter changes only through Interlocked.Add, but Clear writes them directly.
		/// </summary>
		private int _workingAskQuantity;
		private int _workingBidQuantity;
		private int _filledAskQuantity;
		private int _filledBidQuantity;
		private int _netPosition;

		/// <summary>
		/// Gets the sum of order quantities for unfilled ask orders. 
		/// </summary>
		public int WorkingAskQuantity
		{
			get { return _workingAskQuantity; }
		}

		/// <summary>
		/// Gets the sum of order quantities for unfilled bid orders. 
		/// </summary>
		public int WorkingBidQuantity
		{
			get { return _workingBidQuantity; }
		}

		/// <summary>
		/// Gets the sum of filled ask quantities for all orders. 
		/// </summary>
		public int FilledAskQuantity
		{
			get { return _filledAskQuantity; }
		}

		/// <summary>
		/// Gets the sum of filled bid quantities for all orders. 
		/// </summary>
		public int FilledBidQuantity
		{
			get { return _filledBidQuantity; }
		}

		/// <summary>
		/// Gets the net position. Calculated as (<see cref="FilledBidQuantity"/> - <see cref="FilledAskQuantity"/>).
		/// Positive net positions indicate a net long exposure; negative net positions indicate a net short exposure. 
		/// </summary>
		public int NetPosition
		{
			get { return _netPosition; }
		}

		/// <summary>
		/// Buy maps to the bid totals and Sell to the ask totals. A negative change lowers the
		/// total.
		/// </summary>
		internal void IncrementWorkingQuantity(Side side, int change)
		{
			Debug.Assert(side != Side.None);

			// A zero change returns early, so no PropertyChanged is raised.
			if (change == 0)
				return;
			switch (side)
			{
				case Side.Buy:
					Interlocked.Add(ref _workingBidQuantity, change);
					OnPropertyChanged(WorkingBidQuantityPropertyName);
					break;
				case Side.Sell:
					Interlocked.Add(ref _workingAskQuantity, change);
					OnPropertyChanged(WorkingAskQuantityPropertyName);
					break;
			}
			// No change in net position
		}

		internal void IncrementFilledQuantity(Side side, int change)
		{
			Debug.Assert(side != Side.None);

			if (change == 0)
				return;
			switch (side)
			{
				case Side.Buy:
					Interlocked.Add(ref _filledBidQuantity, change);
					OnPropertyChanged(FilledBidQuantityPropertyName);
					break;
				case Side.Sell:
					Interlocked.Add(ref _filledAskQuantity, change);
					OnPropertyChanged(FilledAskQuantityPropertyName);
					// Sell fills lower the net position. From 0, a buy fill of 5 gives 5, then a
					// sell fill of 3 gives 2.
					change = -change;
					break;
			}
			// Runs after the side total is updated, so listeners see the side notification before
			// NetPosition.
			Interlocked.Add(ref _netPosition, change);
			OnPropertyChanged(NetPositionPropertyName);
		}

		internal void Clear()
		{
			_workingAskQuantity = _workingBidQuantity = _filledAskQuantity = _filledBidQuantity = _netPosition = 0;
			// All five notifications are raised even if the values were already zero.
			OnPropertyChanged(WorkingAskQuantityPropertyName);
			OnPropertyChanged(WorkingBidQuantityPropertyName);
			OnPropertyChanged(FilledAskQuantityPropertyName);
			OnPropertyChanged(FilledBidQuantityPropertyName);
			OnPropertyChanged(NetPositionPropertyName);
		}

		public event PropertyChangedEventHandler PropertyChanged;

		/// <summary>
		/// Notifies listeners that a property value has changed.
		/// </summary>
		/// <param name="propertyName">Name of the property that changed.</param>
		protected void OnPropertyChanged(string propertyName)
		{
			// Copying the handler first means an unsubscribe between the check and the call cannot
			// leave a null delegate to invoke.
			PropertyChangedEventHandler eventHandler = PropertyChanged;
			if (eventHandler != null)
				eventHandler(this, new PropertyChangedEventArgs(propertyName));
		}
	}
}
