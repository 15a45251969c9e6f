using System;
using System.Globalization;
using System.Windows.Forms;

namespace BRINENOR.GK3.Controls
{
	/// <summary>
	/// A grid column whose cells are edited with a NumericUpDown, up to Maximum.
	/// </summary>
	public class DataGridViewNumericUpDownColumn : DataGridViewColumn
	{
		public DataGridViewNumericUpDownColumn() : base(new DataGridViewNumericUpDownCell())
		{
		}

		public override DataGridViewCell CellTemplate
		{
			get { return base.CellTemplate; }
			set
			{
				if (value != null && !(value is DataGridViewNumericUpDownCell))
					throw new InvalidCastException("A DataGridViewNumericUpDownColumn holds only DataGridViewNumericUpDownCells.");
				base.CellTemplate = value;
			}
		}

		public decimal Maximum
		{
			get { return ((DataGridViewNumericUpDownCell)CellTemplate).Maximum; }
			set
			{
				((DataGridViewNumericUpDownCell)CellTemplate).Maximum = value;
				if (DataGridView == null) return;
				foreach (DataGridViewRow row in DataGridView.Rows)
				{
					var cell = row.Cells[Index] as DataGridViewNumericUpDownCell;
					if (cell != null) cell.Maximum = value;
				}
			}
		}
	}

	/// <summary>
	/// A text cell that is edited with a NumericUpDown; the decimals shown while editing follow the
	/// cell's N or F format (two when it has none).
	/// </summary>
	public class DataGridViewNumericUpDownCell : DataGridViewTextBoxCell
	{
		public decimal Maximum { get; set; } = 100m;

		public override Type EditType
		{
			get { return typeof(DataGridViewNumericUpDownEditingControl); }
		}

		public override object Clone()
		{
			var cell = (DataGridViewNumericUpDownCell)base.Clone();
			cell.Maximum = Maximum;
			return cell;
		}

		public override void InitializeEditingControl(int rowIndex, object initialFormattedValue, DataGridViewCellStyle dataGridViewCellStyle)
		{
			base.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle);
			var control = (DataGridViewNumericUpDownEditingControl)DataGridView.EditingControl;
			string format = dataGridViewCellStyle.Format ?? "";
			int decimals;
			control.DecimalPlaces = format.Length > 1 && (format[0] == 'N' || format[0] == 'F') && int.TryParse(format.Substring(1), out decimals) ? decimals : 2;
			control.Minimum = 0;
			control.Maximum = Maximum;
			object value = GetValue(rowIndex);
			control.Value = value == null || value == DBNull.Value ? 0 : Math.Min(Maximum, Math.Max(0, Convert.ToDecimal(value)));
		}
	}

	/// <summary>
	/// The NumericUpDown that edits a <see cref="DataGridViewNumericUpDownCell"/>. LastEditedValue
	/// is the value that the latest edit, in any grid, left.
	/// </summary>
	public class DataGridViewNumericUpDownEditingControl : NumericUpDown, IDataGridViewEditingControl
	{
		private bool _valueChanged;

		public static decimal LastEditedValue { get; private set; }

		public DataGridView EditingControlDataGridView { get; set; }
		public int EditingControlRowIndex { get; set; }

		public bool EditingControlValueChanged
		{
			get { return _valueChanged; }
			set { _valueChanged = value; }
		}

		public object EditingControlFormattedValue
		{
			get { return Value.ToString(CultureInfo.CurrentCulture); }
			set { Value = decimal.Parse((string)value, NumberStyles.Number, CultureInfo.CurrentCulture); }
		}

		public Cursor EditingPanelCursor
		{
			get { return Cursor; }
		}

		public bool RepositionEditingControlOnValueChange
		{
			get { return false; }
		}

		public object GetEditingControlFormattedValue(DataGridViewDataErrorContexts context)
		{
			return EditingControlFormattedValue;
		}

		public void ApplyCellStyleToEditingControl(DataGridViewCellStyle dataGridViewCellStyle)
		{
			Font = dataGridViewCellStyle.Font;
			ForeColor = dataGridViewCellStyle.ForeColor;
			BackColor = dataGridViewCellStyle.BackColor;
		}

		/// <summary>The arrow keys and digits stay with the control; other keys go to the grid.</summary>
		public bool EditingControlWantsInputKey(Keys keyData, bool dataGridViewWantsInputKey)
		{
			switch (keyData & Keys.KeyCode)
			{
				case Keys.Up:
				case Keys.Down:
				case Keys.Left:
				case Keys.Right:
				case Keys.Home:
				case Keys.End:
				case Keys.Delete:
				case Keys.Back:
					return true;
				default:
					return !dataGridViewWantsInputKey;
			}
		}

		public void PrepareEditingControlForEdit(bool selectAll)
		{
			if (selectAll) Select(0, Text.Length);
		}

		protected override void OnValueChanged(EventArgs eventargs)
		{
			base.OnValueChanged(eventargs);
			LastEditedValue = Value;
			_valueChanged = true;
			if (EditingControlDataGridView != null) EditingControlDataGridView.NotifyCurrentCellDirty(true);
		}
	}
}
