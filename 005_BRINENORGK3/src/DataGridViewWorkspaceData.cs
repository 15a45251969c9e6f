/*
 * Takes a snapshot of a DataGridView's column layout and sort so it can be applied to a grid
 * again. The constructor records, for each column, its index, display position, visibility, width
 * and whether it is the last frozen column, along with the sorted column and direction. LoadTo
 * applies them in display order, renumbering positions to skip columns that no longer exist,
 * freezes up to the recorded column, and sorts again when the data source supports sorting. The
 * type is marked serializable so a snapshot can be stored.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Security;
using System.Windows.Forms;

namespace BRINENOR.GK3
{
	[Serializable, SuppressUnmanagedCodeSecurity]
	public class DataGridViewWorkspaceData
	{
		/// <summary>
		/// Column state keyed by Index in the grid's Columns collection; DisplayIndex is writable
		/// so LoadTo can renumber its copies.
		/// </summary>
		[Serializable]
		private struct ColumnInfo
		{
			public readonly int Index;

			public int DisplayIndex;

			public readonly bool Visible;

			public readonly bool LastFrozenColumn;

			public readonly int Width;

			[SuppressUnmanagedCodeSecurity]
			private static DataGridViewColumn NextFrozenColumn(DataGridView dgv, DataGridViewColumn column)
			{
				return dgv.Columns.GetNextColumn(column, DataGridViewElementStates.Frozen, DataGridViewElementStates.None);
			}

			public ColumnInfo(DataGridView dgv, DataGridViewColumn column)
			{
				this.Index = column.Index;
				this.DisplayIndex = column.DisplayIndex;
				this.Visible = column.Visible;
				DataGridViewColumn nextFrozenColumn = DataGridViewWorkspaceData.ColumnInfo.NextFrozenColumn(dgv, column);
				// A column is the last frozen one when it is frozen and no frozen column follows
				// it in display order.
				this.LastFrozenColumn = (column.Frozen && nextFrozenColumn == null);
				this.Width = column.Width;
			}
		}

		private readonly List<DataGridViewWorkspaceData.ColumnInfo> _columnInfos;

		private readonly DataGridViewWorkspaceData.ColumnInfo _sortedColumnInfo;

		private readonly ListSortDirection _sortDirection;

		public DataGridViewWorkspaceData(DataGridView dgv)
		{
			if (dgv == null)
			{
				throw new ArgumentNullException("dgv");
			}
			DataGridViewColumn sortedColumn = dgv.SortedColumn;
			if (sortedColumn != null)
			{
				// With no sorted column, _sortedColumnInfo stays default with Width 0, which no
				// real column has, and LoadTo then skips the sort.
				this._sortedColumnInfo = new DataGridViewWorkspaceData.ColumnInfo(dgv, dgv.SortedColumn);
				SortOrder sortOrder = dgv.SortOrder;
				// SortOrder.None leaves the direction at its default, Ascending.
				if (sortOrder != SortOrder.Ascending)
				{
					if (sortOrder == SortOrder.Descending)
					{
						this._sortDirection = ListSortDirection.Descending;
					}
				}
				else
				{
					this._sortDirection = ListSortDirection.Ascending;
				}
			}
			this._columnInfos = new List<DataGridViewWorkspaceData.ColumnInfo>();
			DataGridViewColumnCollection columns = dgv.Columns;
			foreach (DataGridViewColumn dataGridViewColumn in columns)
			{
				// The sorted column reuses the info already captured for it.
				DataGridViewWorkspaceData.ColumnInfo item = (dataGridViewColumn != dgv.SortedColumn) ? new DataGridViewWorkspaceData.ColumnInfo(dgv, dataGridViewColumn) : this._sortedColumnInfo;
				this._columnInfos.Add(item);
			}
		}

		public void LoadTo(DataGridView dgv)
		{
			List<DataGridViewWorkspaceData.ColumnInfo> list = this._columnInfos.OrderBy(delegate(DataGridViewWorkspaceData.ColumnInfo x)
			{
				return x.DisplayIndex;
			}).ToList<DataGridViewWorkspaceData.ColumnInfo>();
			DataGridViewColumnCollection columns = dgv.Columns;
			int count = columns.Count;
			int nextDisplayIndex = 0;
			// Positions are renumbered densely over columns that still exist; e.g. saved positions
			// 0, 1 and 2, where the column at 1 is gone, become 0 and 1.
			for (int i = 0; i < list.Count; i++)
			{
				DataGridViewWorkspaceData.ColumnInfo value = list[i];
				int index = value.Index;
				if (index < count && index >= 0)
				{
					int displayIndex = nextDisplayIndex++;
					if (value.DisplayIndex != displayIndex)
					{
						value.DisplayIndex = displayIndex;
						list[i] = value;
					}
				}
			}
			// Applied in ascending display order so the grid's final column order matches the
			// list.
			foreach (DataGridViewWorkspaceData.ColumnInfo columnInfo in list)
			{
				int columnIndex = columnInfo.Index;
				if (columnIndex < count && columnIndex >= 0)
				{
					DataGridViewColumn dataGridViewColumn = columns[columnIndex];
					dataGridViewColumn.DisplayIndex = columnInfo.DisplayIndex;
					dataGridViewColumn.Visible = columnInfo.Visible;
					dataGridViewColumn.Width = columnInfo.Width;
				}
			}
			DataGridViewWorkspaceData.ColumnInfo lastFrozen = list.LastOrDefault(delegate(DataGridViewWorkspaceData.ColumnInfo x)
			{
				return x.LastFrozenColumn;
			});
			// LastOrDefault yields a default entry when no column was frozen, and its flag is
			// false. Freezing a column freezes every column to its left, and a stale index falls
			// back to the grid's last column.
			if (lastFrozen.LastFrozenColumn)
			{
				int frozenIndex = lastFrozen.Index;
				DataGridViewColumn frozenColumn = (frozenIndex < columns.Count) ? columns[frozenIndex] : columns.GetLastColumn(DataGridViewElementStates.None, DataGridViewElementStates.None);
				if (frozenColumn != null)
				{
					frozenColumn.Frozen = true;
				}
			}
			IBindingList bindingList = dgv.DataSource as IBindingList;
			if (bindingList != null && bindingList.SupportsSorting)
			{
				int sortedIndex = this._sortedColumnInfo.Index;
				// Width above zero marks a captured sort; a failed sort is written to the console
				// and otherwise ignored.
				if (this._sortedColumnInfo.Width > 0 && sortedIndex >= 0 && sortedIndex < columns.Count)
				{
					try
					{
						dgv.Sort(columns[sortedIndex], this._sortDirection);
					}
					catch
					{
						Console.WriteLine("Failed to sort window");
					}
				}
			}
		}
	}
}
