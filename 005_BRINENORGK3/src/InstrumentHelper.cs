/*
 * An extension method tries to detach an instrument. If leases still hold it, the method shows a
 * warning box that lists each lease root by name. It returns whether the detach succeeded.
 */
namespace BRINENOR.GK3

{

	using System;

	using System.Collections.Generic;

	using System.Collections.ObjectModel;

	using System.Linq;

	using System.Text;

	using System.Windows.Forms;

	using BRINENOR.GK3.Forms;





	using BRINENOR.CALRAREN.Leasing;



	public static class InstrumentHelper

	{

		public static Boolean BeginDetach(this BRINENOR.CALRAREN.IInstrument instrument, IWin32Window owner,

											String additionalErrorMessage = null)

		{

			ReadOnlyCollection<ILeaseRoot>	roots;



			// On success the roots are never read and no message is built.
			if (instrument.BeginDetach(out roots))

				return true;



			var rootNames = new List<String>(roots.Count);

			rootNames.AddRange(from x in roots select x.RootName);





			var sb = new StringBuilder(1024);

			// This prefix is optional: null or empty adds nothing, otherwise "Save failed" yields
			// "Save failed: Could not unsubscribe ...".
			if (!String.IsNullOrEmpty(additionalErrorMessage))

			{

				sb.Append(additionalErrorMessage);

				sb.Append(": ");

			}

			sb.Append("Could not unsubscribe ");

			sb.AppendLine(instrument.ShortDescription);

			sb.AppendLine("because it is being used by the following:");

			sb.AppendLine();

			foreach (ILeaseRoot r in roots)

			{

				sb.Append('\t');

				sb.AppendLine(r.RootName);

			}



			MessageBox.Show(owner, sb.ToString(), "Cannot Unsubscribe Instrument",

							MessageBoxButtons.OK, MessageBoxIcon.Warning);

			return false;

		}

	}

}
