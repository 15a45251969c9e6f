// Stand-in for the list-view library that the program's explorer and workspace-recovery screens use
// (namespace BrightIdeasSoftware). It is a plain ListView in details mode whose rows are model
// objects: each column shows the model's member named by its AspectName. Only the members that the
// program calls are here. Written from the program's calls; no code of the library is in it.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

namespace BrightIdeasSoftware
{
	/// <summary>Decides which model objects a list shows.</summary>
	public interface IModelFilter
	{
		bool Filter(object modelObject);
	}

	/// <summary>Keeps the rows in which the text of some column contains the given text, ignoring case.</summary>
	public class TextMatchFilter : IModelFilter
	{
		private readonly ObjectListView _listView;
		private readonly string _text;

		public TextMatchFilter(ObjectListView listView, string text)
		{
			_listView = listView;
			_text = text ?? "";
		}

		public static TextMatchFilter Contains(ObjectListView listView, string text)
		{
			return new TextMatchFilter(listView, text);
		}

		public bool Filter(object modelObject)
		{
			if (_text.Length == 0) return true;
			return _listView.AllColumns.Cast<OLVColumn>().Any(column =>
				column.GetStringValue(modelObject).IndexOf(_text, StringComparison.OrdinalIgnoreCase) >= 0);
		}
	}

	/// <summary>A column that shows one member (AspectName) of each row's model object.</summary>
	public class OLVColumn : ColumnHeader
	{
		public string AspectName { get; set; }
		public bool FillsFreeSpace { get; set; }
		public bool Groupable { get; set; } = true;

		public object GetValue(object modelObject)
		{
			if (modelObject == null || string.IsNullOrEmpty(AspectName)) return null;
			Type type = modelObject.GetType();
			PropertyInfo property = type.GetProperty(AspectName, BindingFlags.Public | BindingFlags.Instance);
			if (property != null) return property.GetValue(modelObject, null);
			FieldInfo field = type.GetField(AspectName, BindingFlags.Public | BindingFlags.Instance);
			return field != null ? field.GetValue(modelObject) : null;
		}

		public string GetStringValue(object modelObject)
		{
			return Convert.ToString(GetValue(modelObject)) ?? "";
		}
	}

	/// <summary>
	/// The columns of a list: the shown ones, which are the list view's own columns, or the full set
	/// of the list's columns, shown or not.
	/// </summary>
	public class OLVColumnCollection : ListView.ColumnHeaderCollection, IEnumerable<OLVColumn>
	{
		private readonly ListView.ColumnHeaderCollection _shown;
		private readonly List<OLVColumn> _all;

		internal OLVColumnCollection(ListView owner, ListView.ColumnHeaderCollection shown) : base(owner)
		{
			_shown = shown;
			if (shown == null) _all = new List<OLVColumn>();
		}

		public override int Add(ColumnHeader value)
		{
			if (_all == null) return _shown.Add(value);
			_all.Add((OLVColumn)value);
			return _all.Count - 1;
		}

		public void AddRange(OLVColumn[] values)
		{
			foreach (OLVColumn column in values) Add(column);
		}

		public override void AddRange(ColumnHeader[] values)
		{
			foreach (ColumnHeader column in values) Add(column);
		}

		public new int Count
		{
			get { return _all != null ? _all.Count : _shown.Count; }
		}

		public new ColumnHeader this[int index]
		{
			get { return _all != null ? _all[index] : _shown[index]; }
		}

		IEnumerator<OLVColumn> IEnumerable<OLVColumn>.GetEnumerator()
		{
			return _all != null ? _all.GetEnumerator() : _shown.OfType<OLVColumn>().GetEnumerator();
		}

		public new IEnumerator GetEnumerator()
		{
			return _all != null ? _all.GetEnumerator() : _shown.GetEnumerator();
		}

		IEnumerator IEnumerable.GetEnumerator()
		{
			return GetEnumerator();
		}
	}

	/// <summary>A row of the list, with the model object it shows.</summary>
	public class OLVListItem : ListViewItem
	{
		public OLVListItem(object rowObject)
		{
			RowObject = rowObject;
		}

		public object RowObject { get; private set; }
	}

	/// <summary>A list view whose rows are model objects.</summary>
	public class ObjectListView : ListView, ISupportInitialize
	{
		public enum ColumnSelectBehaviour
		{
			None,
			ModalDialog
		}

		private readonly OLVColumnCollection _columns;
		private readonly OLVColumnCollection _allColumns;
		private readonly List<object> _objects = new List<object>();
		private readonly Label _emptyListLabel;
		private IModelFilter _modelFilter;
		private bool _useFiltering;
		private bool _selectionChangedPending;
		private int _initializing;

		public ObjectListView()
		{
			_columns = new OLVColumnCollection(this, base.Columns);
			_allColumns = new OLVColumnCollection(this, null);
			View = View.Details;
			_emptyListLabel = new Label
			{
				AutoSize = false,
				Dock = DockStyle.Top,
				Height = 24,
				TextAlign = ContentAlignment.MiddleCenter,
				ForeColor = SystemColors.GrayText,
				Visible = false
			};
			Controls.Add(_emptyListLabel);
		}

		/// <summary>Raised once after the selection has changed, however many rows changed.</summary>
		public event EventHandler SelectionChanged;

		public new OLVColumnCollection Columns
		{
			get { return _columns; }
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public OLVColumnCollection AllColumns
		{
			get { return _allColumns; }
		}

		public ColumnSelectBehaviour SelectColumnsOnRightClickBehaviour { get; set; }
		public bool ShowFilterMenuOnRightClick { get; set; }
		public bool ShowImagesOnSubItems { get; set; }

		/// <summary>Rows are built as items; the list never asks for virtual items.</summary>
		public new bool VirtualMode { get; set; }

		public string EmptyListMsg
		{
			get { return _emptyListLabel.Text; }
			set
			{
				_emptyListLabel.Text = value;
				UpdateEmptyListMessage();
			}
		}

		public bool UseFiltering
		{
			get { return _useFiltering; }
			set
			{
				_useFiltering = value;
				BuildList();
			}
		}

		public IModelFilter ModelFilter
		{
			get { return _modelFilter; }
			set
			{
				_modelFilter = value;
				BuildList();
			}
		}

		/// <summary>All model objects of the list, filtered out or not.</summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public virtual IEnumerable Objects
		{
			get { return _objects.ToList(); }
			set
			{
				_objects.Clear();
				if (value != null) _objects.AddRange(value.Cast<object>());
				BuildList();
			}
		}

		public virtual void AddObjects(ICollection modelObjects)
		{
			_objects.AddRange(modelObjects.Cast<object>());
			BuildList();
		}

		public virtual void RemoveObjects(ICollection modelObjects)
		{
			foreach (object model in modelObjects.Cast<object>().ToList()) _objects.Remove(model);
			BuildList();
		}

		public void RemoveObject(object modelObject)
		{
			RemoveObjects(new[] { modelObject });
		}

		/// <summary>The number of rows shown.</summary>
		public int GetItemCount()
		{
			return Items.Count;
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public object SelectedObject
		{
			get { return SelectedItems.Count == 1 ? ((OLVListItem)SelectedItems[0]).RowObject : null; }
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public IList SelectedObjects
		{
			get { return SelectedItems.Cast<OLVListItem>().Select(item => item.RowObject).ToList(); }
			set
			{
				var wanted = new HashSet<object>(value != null ? value.Cast<object>() : Enumerable.Empty<object>());
				foreach (OLVListItem item in Items) item.Selected = wanted.Contains(item.RowObject);
			}
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public int SelectedIndex
		{
			get { return SelectedIndices.Count > 0 ? SelectedIndices[0] : -1; }
			set
			{
				SelectedIndices.Clear();
				if (value >= 0 && value < Items.Count) Items[value].Selected = true;
			}
		}

		/// <summary>Makes the rows anew from the model objects, keeping the selected ones selected.</summary>
		protected void BuildList()
		{
			if (_initializing > 0) return;
			var selected = new HashSet<object>(SelectedItems.Cast<OLVListItem>().Select(item => item.RowObject));
			IEnumerable<object> shown = _objects;
			if (_useFiltering && _modelFilter != null) shown = shown.Where(_modelFilter.Filter);
			BeginUpdate();
			try
			{
				Items.Clear();
				foreach (object model in shown)
				{
					var item = new OLVListItem(model);
					for (int i = 0; i < _columns.Count; i++)
					{
						string text = ((OLVColumn)_columns[i]).GetStringValue(model);
						if (i == 0) item.Text = text;
						else item.SubItems.Add(text);
					}
					Items.Add(item);
					item.Selected = selected.Contains(model);
				}
			}
			finally
			{
				EndUpdate();
			}
			UpdateEmptyListMessage();
		}

		private void UpdateEmptyListMessage()
		{
			_emptyListLabel.Visible = Items.Count == 0 && !string.IsNullOrEmpty(_emptyListLabel.Text);
		}

		protected override void OnSelectedIndexChanged(EventArgs e)
		{
			base.OnSelectedIndexChanged(e);
			if (!IsHandleCreated)
			{
				OnSelectionChanged(EventArgs.Empty);
				return;
			}
			if (_selectionChangedPending) return;
			_selectionChangedPending = true;
			BeginInvoke(new Action(() =>
			{
				_selectionChangedPending = false;
				OnSelectionChanged(EventArgs.Empty);
			}));
		}

		protected virtual void OnSelectionChanged(EventArgs e)
		{
			SelectionChanged?.Invoke(this, e);
		}

		/// <summary>Columns that fill free space share what the other columns leave of the width.</summary>
		protected override void OnResize(EventArgs e)
		{
			base.OnResize(e);
			ResizeFreeSpaceFillingColumns();
		}

		private void ResizeFreeSpaceFillingColumns()
		{
			List<OLVColumn> filling = _columns.OfType<OLVColumn>().Where(column => column.FillsFreeSpace).ToList();
			if (filling.Count == 0) return;
			int fixedWidth = _columns.Cast<ColumnHeader>().Where(column => !filling.Contains(column)).Sum(column => column.Width);
			int free = ClientSize.Width - fixedWidth;
			foreach (OLVColumn column in filling) column.Width = Math.Max(free / filling.Count, 20);
		}

		public void BeginInit()
		{
			_initializing++;
		}

		public void EndInit()
		{
			if (--_initializing == 0)
			{
				BuildList();
				ResizeFreeSpaceFillingColumns();
			}
		}
	}

	/// <summary>An object list whose model objects come from a data source (a list, or a list that raises ListChanged).</summary>
	public class FastDataListView : ObjectListView
	{
		private object _dataSource;

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public object DataSource
		{
			get { return _dataSource; }
			set
			{
				var oldList = _dataSource as IBindingList;
				if (oldList != null) oldList.ListChanged -= DataSource_ListChanged;
				_dataSource = value;
				var newList = _dataSource as IBindingList;
				if (newList != null) newList.ListChanged += DataSource_ListChanged;
				Objects = _dataSource as IEnumerable;
			}
		}

		private void DataSource_ListChanged(object sender, ListChangedEventArgs e)
		{
			Objects = _dataSource as IEnumerable;
		}
	}
}
