using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace BRINENOR.GK3.Controls
{
	/// <summary>
	/// Value used with <see cref="DataGridViewDragCell"/>, passed to DoDragDrop.
	/// </summary>
	public struct DataGridViewDragData
	{
		/// <summary>
		/// The <see cref="DataGridView"/> the data originates from.
		/// </summary>
		public readonly DataGridView DataGridView;

		/// <summary>
		/// The rows selected for dragging.
		/// </summary>
		public readonly IList<DataGridViewRow> Rows;

		/// <summary>
		/// Rows is stored as given. DataGridViewDragCell always passes a new list sorted by row
		/// index.
		/// </summary>
		public DataGridViewDragData(DataGridView dataGridView, IList<DataGridViewRow> rows)
		{
			this.DataGridView = dataGridView;
			this.Rows = rows;
		}
	}
}
