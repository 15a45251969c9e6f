/*
 * Event data naming the property being sorted on, with a settable Comparer that a handler can
 * supply.
 */
using System;
using System.Collections;
using System.ComponentModel;

namespace BRINENOR.GK3.Event
{
	internal class ComparerEventArgs : EventArgs
	{
		public IComparer Comparer
		{
			get;
			set;
		}

		public PropertyDescriptor Property
		{
			get;
			private set;
		}

		public ComparerEventArgs(PropertyDescriptor property)
		{
			this.Property = property;
		}
	}
}
