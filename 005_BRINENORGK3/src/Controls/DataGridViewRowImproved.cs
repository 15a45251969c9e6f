/*
 * Copies rows for the grid faster than the framework's own row Clone. The static constructor
 * compiles one direct call to the internal CloneInternal, and the static fields reach the internal
 * state, error text and header cell members. Clone falls back to base.Clone when any of these is
 * null. Otherwise it makes an uninitialized row, passes both rows to CloneInternal, then copies
 * error text, header cell and cells, in that order.
 */
using System;
using System.Linq.Expressions;
using System.Reflection;
using System.Runtime.Serialization;
using System.Text;
using System.Windows.Forms;

namespace BRINENOR.GK3.Controls
{
	/// <summary>
	/// Improves cloning performance for DataGridViewRow.
	/// </summary>
	internal class DataGridViewRowImproved : DataGridViewRow
	{
		#region Reflection helpers

		/// <summary>
		/// Clone tests this field and the three below for null, and uses base.Clone if any of them
		/// is null.
		/// </summary>
		private static readonly TypeHelper.ExposedInstanceField<DataGridViewElement, DataGridViewElementStates> s_state =
			FrameworkInternals.TryExpose(() => TypeHelper.ExposeInstanceField<DataGridViewElement, DataGridViewElementStates>("state"));

		private static readonly TypeHelper.ExposedInstanceProperty<DataGridViewRow, bool> s_hasErrorText =
			FrameworkInternals.TryExpose(() => TypeHelper.ExposeInstanceProperty<DataGridViewRow, bool>("HasErrorText"));
		private static readonly TypeHelper.ExposedInstanceProperty<DataGridViewRow, string> s_errorTextInternal =
			FrameworkInternals.TryExpose(() => TypeHelper.ExposeInstanceProperty<DataGridViewRow, string>("ErrorTextInternal"));

		private static readonly TypeHelper.ExposedInstanceProperty<DataGridViewRow, bool> s_hasHeaderCell =
			FrameworkInternals.TryExpose(() => TypeHelper.ExposeInstanceProperty<DataGridViewRow, bool>("HasHeaderCell"));

		private delegate void CloneInternalDelegate(DataGridViewBand source, DataGridViewBand newInstance);
		private static readonly CloneInternalDelegate s_callCloneInternal;

		static DataGridViewRowImproved()
		{
			// Compile callCloneInternal(source, newInstance) to avoid reflection at runtime.
			// The result is comparable in speed to a direct call.
			{
				// If the method is absent, the delegate stays null and every Clone goes through
				// base.Clone.
				var method = typeof(DataGridViewBand).GetMethod("CloneInternal", BindingFlags.NonPublic | BindingFlags.Instance);
				if (method == null)
					return;

				var p1 = Expression.Parameter(typeof(DataGridViewBand));
				var p2 = Expression.Parameter(typeof(DataGridViewBand));
				var body = Expression.Call(p1, method, p2);
				// Builds (p1, p2) => p1.CloneInternal(p2), compiled once for all instances.
				s_callCloneInternal = Expression.Lambda<CloneInternalDelegate>(body, p1, p2).Compile();
			}
		}
		#endregion

		/// <summary>
		/// Clones each template cell, in order, into an array and adds them with a single AddRange;
		/// a template with no cells adds nothing. E.g. three cells give three clones at indexes 0
		/// to 2.
		/// </summary>
		private void CloneCells(DataGridViewRow rowTemplate)
		{
			int cellCount = rowTemplate.Cells.Count;
			if (cellCount <= 0)
				return;

			var cells = new DataGridViewCell[cellCount];
			for (int i = 0; i < cellCount; i++)
			{
				var newCell = (DataGridViewCell)rowTemplate.Cells[i].Clone();
				cells[i] = newCell;
			}

			Cells.AddRange(cells);
		}

		public override object Clone()
		{
			// Clone is pretty slow, mainly due to the MemberwiseClone and Cell/HeaderCell cloning.
			// NB requires checks after updating .net framework versions

			// Without the framework's internal members (Mono), the framework clones the row itself.
			if (s_callCloneInternal == null || s_state == null || s_hasErrorText == null || s_errorTextInternal == null || s_hasHeaderCell == null)
				return base.Clone();

			// No constructor runs on this object, so the state field is set by hand before
			// CloneInternal gets the row.
			var newRow = (DataGridViewRowImproved)FormatterServices.GetUninitializedObject(typeof(DataGridViewRowImproved));

			s_state[newRow] = DataGridViewElementStates.Visible;

			s_callCloneInternal(this, newRow);

			// Error text and the header cell are copied only when the source row has them.
			if (s_hasErrorText[this])
				newRow.ErrorText = s_errorTextInternal[this];

			if (s_hasHeaderCell[this])
				newRow.HeaderCell = (DataGridViewRowHeaderCell)HeaderCell.Clone();

			newRow.CloneCells(this);

			return newRow;
		}

		public override String ToString()
		{
			var text = new StringBuilder(44);

			text.Append(typeof(DataGridViewRowImproved).Name);
			text.Append(" { Index=");
			text.Append(this.Index.ToString(System.Globalization.CultureInfo.CurrentCulture));
			text.Append(" }");

			return text.ToString();
		}
	}
}
