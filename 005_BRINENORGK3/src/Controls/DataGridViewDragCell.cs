using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace BRINENOR.GK3.Controls
{
	/// <summary>
	/// Cell type enabling immediate mouse-driven drags. Similar to <see cref="DataGridViewComboBoxCell"/> and others, it must be hosted inside a <see cref="DataGridViewDragColumn"/>.
	/// </summary>
	public sealed class DataGridViewDragCell : DataGridViewImageCell
	{
		/// <summary>
		/// Created on first access from the bitmap resource stored alongside DataGridView, then
		/// reused for every later access.
		/// </summary>
		static Bitmap s_errorBmp;

		internal static Bitmap ErrorBitmap
		{
			get { return s_errorBmp ?? (s_errorBmp = new Bitmap(typeof(DataGridView), "ImageInError.bmp")); }
		}


		/// <summary>
		/// None until the left button goes down, Down until the pointer moves, then Dragging until
		/// the button is released.
		/// </summary>
		private enum MouseStates
		{
			None = 0,
			Down,
			Dragging
		}

		protected override void OnMouseEnter(int rowIndex)
		{
			DataGridView dgv = DataGridView;

			base.OnMouseEnter(rowIndex);
			// Saved so that OnMouseLeave can restore whatever cursor the grid had before entering
			// this cell.
			_prevCursor = dgv.Cursor;
			dgv.Cursor = Cursors.SizeAll;

		}
		Cursor _prevCursor;

		protected override void OnMouseLeave(int rowIndex)
		{
			DataGridView dgv = DataGridView;

			// Restores the cursor saved in OnMouseEnter. The saved value is dropped afterwards, so
			// each enter has to be paired with a leave.
			dgv.Cursor = _prevCursor;
			_prevCursor = null;
			base.OnMouseLeave(rowIndex);
		}

		protected override void OnMouseDown(DataGridViewCellMouseEventArgs e)
		{
			base.OnMouseDown(e);
			// Only a left press arms a drag. Other buttons leave the state unchanged.
			if (e.Button == MouseButtons.Left)
			{
				_mouseState = MouseStates.Down;
				// After the base handler runs, the button is cleared on the shared event args. Any
				// later handling of this same press then sees no button and does not act on it as
				// a left click.
				// Mono names the field "buttons".
				(typeof(MouseEventArgs).GetField("button", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)
					?? typeof(MouseEventArgs).GetField("buttons", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)).SetValue(e, MouseButtons.None);
			}
		}
		MouseStates _mouseState;

		protected override void OnMouseMove(DataGridViewCellMouseEventArgs e)
		{
			base.OnMouseMove(e);
			// Drags start only from a press on this cell. While Dragging or None, moves are
			// ignored, so a single press never starts a second drag.
			if (_mouseState != MouseStates.Down)
				return;

			var dgv = DataGridView;

			// If the grabbed row is not selected, it becomes the only selection. This way the drag
			// always includes the row under the pointer.
			if (OwningRow.Selected != true)
			{
				dgv.ClearSelection();
				OwningRow.Selected = true;
			}

			// Build a list where order is preserved
			var selectedRows = dgv.SelectedRows;
			var selectedRowList = new List<DataGridViewRow>(selectedRows.Count);
			// SelectedRows is not guaranteed to be in display order, so the rows are sorted by
			// Index. For example, selecting rows 5 then 2 gives the list [2, 5].
			foreach (DataGridViewRow row in selectedRows.Cast<DataGridViewRow>().OrderBy(x => x.Index))
				selectedRowList.Add(row);

			// DoDragDrop returns only when the drag ends, so the state below is set afterwards.
			dgv.DoDragDrop(new DataGridViewDragData(dgv, selectedRowList), DragDropEffects.All);

			_mouseState = MouseStates.Dragging;
		}

		protected override void OnMouseUp(DataGridViewCellMouseEventArgs e)
		{
			base.OnMouseUp(e);
			_mouseState = MouseStates.None;
		}

		protected override object GetValue(int rowIndex)
		{
			object value = base.GetValue(rowIndex);
			if (value != null)
				return value;

			// An empty cell value falls back to the image of the owning column. Outside a
			// DataGridViewDragColumn, the cell shows nothing.
			var col = OwningColumn as DataGridViewDragColumn;
			if (col == null)
				return null;

			return col.Image;
		}

		public override string ToString()
		{
			var text = new System.Text.StringBuilder(64);

			text.Append("DataGridViewDragCell { ColumnIndex=");
			text.Append(ColumnIndex.ToString(System.Globalization.CultureInfo.CurrentCulture));
			text.Append(", RowIndex=");
			text.Append(RowIndex.ToString(System.Globalization.CultureInfo.CurrentCulture));
			text.Append(" }");

			return text.ToString();
		}
	}
}
