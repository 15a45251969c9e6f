/*
 * Event data carrying the two lists of items that a filter change let in and left out, fixed at
 * construction.
 */
using System;
using System.Collections;

namespace BRINENOR.GK3.Event
{
	internal class FilteredItemsChangedEventArgs : EventArgs
	{
		public ArrayList ItemsFilteredIn
		{
			get;
			private set;
		}

		public ArrayList ItemsFilteredOut
		{
			get;
			private set;
		}

		public FilteredItemsChangedEventArgs(ArrayList filteredIn, ArrayList filteredOut)
		{
			this.ItemsFilteredIn = filteredIn;
			this.ItemsFilteredOut = filteredOut;
		}
	}
}
