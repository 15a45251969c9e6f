using System;
using System.Windows.Forms;

namespace BRINENOR.GK3.Controls
{
	/// <summary>
	/// Column of <see cref="DataGridViewDragCell"/>s: each row shows the column's Image and can be
	/// dragged by it to reorder the grid.
	/// </summary>
	public class DataGridViewDragColumn : DataGridViewImageColumn
	{
		public DataGridViewDragColumn()
		{
			CellTemplate = new DataGridViewDragCell();
			ValuesAreIcons = false;
			Resizable = DataGridViewTriState.False;
			Width = 20;
		}

		public override DataGridViewCell CellTemplate
		{
			get { return base.CellTemplate; }
			set
			{
				if (value != null && !(value is DataGridViewDragCell))
					throw new InvalidCastException("A DataGridViewDragColumn holds only DataGridViewDragCells.");
				base.CellTemplate = value;
			}
		}
	}
}
