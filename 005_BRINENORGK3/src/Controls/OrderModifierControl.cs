/*
 * A Windows Forms control for changing the quantity and limit price of one selected order, and for
 * cancelling the selected orders, all orders, or the orders in a filtered list. Assigning
 * SelectedOrderList fills the instrument label and text boxes from a sole order. Text edits and
 * the up/down buttons update _quantity and _price, and CheckPrice then CheckElements recompute the
 * validity flags that decide whether Change is enabled. A subscribed FilteredOrderList reports its
 * count, which drives the Delete Filtered button and the count label through ControlHelper.Post.
 * Load captures the designer button colours so the EnabledChanged handlers can grey the buttons
 * out and later restore them.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Linq;
using System.Globalization;
using System.ComponentModel;
using System.Drawing;
using System.Data;
using System.Reflection;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.GK3.Forms;

namespace BRINENOR.GK3.Controls
{
	[System.Security.SuppressUnmanagedCodeSecurity()]
	internal class OrderModifierControl : UserControl
	{
		#region Fields
		/// <summary>
		/// A uint, so it cannot go negative; the text handler stores a parsed value only when it is
		/// above zero.
		/// </summary>
		private uint _quantity;
		/// <summary>
		/// This flag and _validPrice must both be true before Change is enabled or acted on.
		/// </summary>
		private bool _validQuantity;
		private bool _validPrice;
		private Price _price;
		/// <summary>
		/// Starts as an empty array so Count, Take and ToArray work before any selection is
		/// assigned.
		/// </summary>
		private IList<Order> _selectedOrderList = new Order[0];
		#endregion

		public OrderModifierControl()
		{
			InitializeComponent();
		}

		#region Properties
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public Price Price
		{
			get { return _price; }
			set
			{
				_price = value;
				// The handler is detached while the text is written, so the assignment does not
				// re-parse the text; the price buttons call CheckPrice themselves afterwards.
				txtPrice.TextChanged -= txtPrice_TextChanged;
				txtPrice.Text = Price.String;
				txtPrice.TextChanged += txtPrice_TextChanged;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public IList<Order> SelectedOrderList
		{
			get { return _selectedOrderList; }
			set
			{
				if (value == null)
				{
					throw new ArgumentNullException("value");
				}

				_selectedOrderList = value;

				// Take(2) tells none, one and many apart without walking the whole list, so case 2
				// means two or more orders.
				switch (_selectedOrderList.Take(2).Count())
				{
					case 0:
						lblInstrument.Text = "Instrument";
						CheckElements();
						break;

					case 1:
						{
							var order = _selectedOrderList.First();

							if (order == null)
							{
								break;
							}

							if (order.Instrument == null)
							{
								return;
							}

							lblInstrument.Text = order.Instrument.LongDescription;
							// Writing txtQty.Text fires txtQty_TextChanged, which sets
							// _validQuantity; writing txtPrice.Text also fires CheckPrice before
							// _price is set to the order's limit price.
							txtQty.Text = order.WorkingQuantity.ToString();
							_quantity = order.WorkingQuantity;
							txtPrice.Text = order.LimitPrice.String;
							_price = order.LimitPrice;
							// Only this branch enables Delete; the other branches leave its state
							// as it was.
							btnDelete.Enabled = true;
							CheckPrice();
						}

						break;

					case 2:
						lblInstrument.Text = "Instrument";
						CheckElements();
						break;

					default:
						throw new System.Exception();
				}
			}
		}
		#endregion

		#region Events
		private void btnDelete_Click(object sender, EventArgs e)
		{
			// Loops over a copy, so a change to the selection list during Cancel does not disturb
			// the loop.
			foreach (var order in _selectedOrderList.ToArray())
			{
				order.Cancel();
			}
		}

		private void btnQtyUp_Click(object sender, EventArgs e)
		{
			// Pre-increment, so the new value is shown; e.g. 4 becomes 5, and the text handler
			// then revalidates it.
			txtQty.Text = (++_quantity).ToString(CultureInfo.InvariantCulture);
			CheckElements();
		}

		private void btnQtyDown_Click(object sender, EventArgs e)
		{
			// The guard stops the uint wrapping at zero; stepping from 1 to 0 shows "0", which the
			// text handler marks invalid and red.
			if (_quantity > 0)
			{
				txtQty.Text = (--_quantity).ToString(CultureInfo.InvariantCulture);
			}
			CheckElements();
		}

		private void btnPriceUp_Click(object sender, EventArgs e)
		{
			// Stepping requires a valid current price; the change goes through the Price setter.
			if (!Price.IsValid)
			{
				return;
			}

			Price += 1;
			CheckPrice();
		}

		private void btnPriceDown_Click(object sender, EventArgs e)
		{
			if (!Price.IsValid)
			{
				return;
			}

			Price -= 1;
			CheckPrice();
		}

		private void txtQty_TextChanged(object sender, EventArgs e)
		{
			var num = 0u;
			var newColor = Color.White;
			var newForeColor = Color.Black;

			// Empty text is invalid but keeps normal colours; "abc" or "0" is invalid and turns
			// red; "12" is valid and stores 12.
			if (string.IsNullOrEmpty(txtQty.Text))
			{
				_validQuantity = false;
			}
			else if (uint.TryParse(txtQty.Text, out num) && num > 0)
			{
				_validQuantity = true;
				_quantity = num;
			}
			else
			{
				_validQuantity = false;
				newColor = Color.Red;
				newForeColor = Color.White;
			}

			txtQty.BackColor = newColor;
			txtQty.ForeColor = newForeColor;

			CheckElements();
		}

		private void txtPrice_TextChanged(object sender, EventArgs e)
		{
			// At design time there are no orders to price against.
			if (DesignMode)
			{
				return;
			}

			CheckPrice();
		}
		#endregion

		private void CheckPrice()
		{
			// Without text or a first order with an instrument, the price is invalid but not shown
			// in red.
			if (string.IsNullOrEmpty(txtPrice.Text) || _selectedOrderList.Count == 0 || _selectedOrderList[0].Instrument == null)
			{
				_validPrice = false;
				txtPrice.BackColor = Color.White;
				txtPrice.ForeColor = Color.Black;
			}
			else
			{
				// Parsing uses the first order's instrument, rounding to the nearest price; only a
				// valid result replaces _price.
				var price = _selectedOrderList[0].Instrument.GetPrice(txtPrice.Text, RoundingOption.ToNearest);

				if (price.IsValid)
				{
					_validPrice = true;
					txtPrice.BackColor = Color.White;
					txtPrice.ForeColor = Color.Black;
					_price = price;
				}
				else
				{
					_validPrice = false;
					txtPrice.BackColor = Color.Red;
					txtPrice.ForeColor = Color.White;
				}
			}

			CheckElements();
		}

		private void CheckElements()
		{
			// Short-circuiting means index 0 is read only once Count is known to be exactly 1.
			btnChange.Enabled = _validQuantity && _validPrice && _selectedOrderList.Count == 1 && !_selectedOrderList[0].IsStale && OrderStatusHelper.IsWorking(_selectedOrderList[0].Status);
		}

		private void btnDeleteAll_Click(object sender, EventArgs e)
		{
			// Button2 makes No the default answer.
			if (MessageBox.Show(this, "Are you sure you want to cancel ALL orders?", Assembly.GetExecutingAssembly().GetName().Name, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) != DialogResult.Yes)
			{
				return;
			}
			
			List<Order> orders = null;

			// Consume hands the view to the callback, which copies it into orders before the loop
			// runs; stale orders are then skipped.
			Program.Orders.Consume(view => orders = view.Cast<Order>().ToList());

			foreach (var order in orders)
			{
				if (!order.IsStale)
				{
					order.Cancel();
				}
			}
		}

		private void btnChange_Click(object sender, EventArgs e)
		{
			if (_validQuantity && _validPrice && _selectedOrderList[0].Instrument != null)
			{
				_selectedOrderList[0].Replace(_quantity, Price);
			}
		}

		private void btnChange_EnabledChanged(object sender, EventArgs e)
		{
			// gray if not enabled, otherwise original color
			btnChange.BackColor = btnChange.Enabled ? _changeButtonColor : Color.Gray;
		}

		private Color _changeButtonColor;
		private Color _deleteButtonColor;

		private void OrderModifierControl_Load(object sender, EventArgs e)
		{
			// Both buttons start disabled, so EnabledChanged would not fire yet; their colours are
			// saved here before they are greyed out.
			_changeButtonColor = btnChange.BackColor;
			_deleteButtonColor = btnDelete.BackColor;
			btnChange.BackColor = Color.Gray;
			btnDelete.BackColor = Color.Gray;
		}

		private void btnDelete_EnabledChanged(object sender, EventArgs e)
		{
			if (!btnDelete.Enabled)
			{
				btnDelete.BackColor = Color.Gray;
				return;
			}

			btnDelete.BackColor = _deleteButtonColor;
		}

		private void btnDeleteFiltered_Click(object sender, EventArgs e)
		{
			var orderList = _filteredOrderList.Where(x => !x.IsStale && OrderStatusHelper.IsWorking(x.Status)).ToList(); // ToList() because it may be impossible to enumerate the values below
			var count = orderList.Count;

			if (count == 0) // No orders meet the requirements for cancelation
			{
				return;
			}

			// One order gives "1 order"; three give "3 orders".
			var message = string.Format("Are you sure you want to cancel {0} {1}?", count, count != 1 ? "orders" : "order");

			if (MessageBox.Show(this, message, Assembly.GetExecutingAssembly().GetName().Name, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) != DialogResult.Yes)
			{
				return;
			}

			foreach (var order in orderList)
			{
				order.Cancel();
			}
		}

		#region FilteredOrderList
		private OrderListForm.FilteredOrderList _filteredOrderList;

		public OrderListForm.FilteredOrderList FilteredOrderList
		{
			get
			{
				return _filteredOrderList;
			}
			set
			{
				// Reassigning the same list does nothing; otherwise the handler moves from the old
				// list to the new one.
				if (_filteredOrderList == value)
				{
					return;
				}

				if (_filteredOrderList != null)
				{
					_filteredOrderList.CollectionChanged -= _filteredOrderList_CollectionChanged;
				}

				_filteredOrderList = value;

				if (_filteredOrderList != null)
				{
					_filteredOrderList.CollectionChanged += _filteredOrderList_CollectionChanged;
				}
			}
		}

		/// <summary>
		/// The count most recently applied to the label and button.
		/// </summary>
		private int _lastFilteredOrderListCount;
		/// <summary>
		/// The latest count reported by the list.
		/// </summary>
		private int _filteredOrderListCount;

		private void _filteredOrderList_CollectionChanged(object sender, EventArgs e)
		{
			// The event will capture the _filteredOrderList.Count because it runs so late
			_filteredOrderListCount = _filteredOrderList.Count;

            // No UI work is posted when the count matches the one already applied; the posted
            // delegate reads the fields when it runs.
            if (_filteredOrderListCount == _lastFilteredOrderListCount)
            {
                return;
            }

            ControlHelper.Post(this, () =>
            {
                var count = _filteredOrderListCount;
                var lastCount = _lastFilteredOrderListCount;

                btnDeleteFiltered.Enabled = count != 0;

                // The label appears only above five orders, and visibility changes only when that
                // threshold is crossed; e.g. going from 4 to 7 shows "Filtered Orders: 7", and
                // going from 7 to 3 hides it.
                var countIsGreaterThanFive = count > 5;
                var lastCountIsGreaterThanFive = lastCount > 5;

                if (countIsGreaterThanFive)
                {
                    lblOrderCount.Text = string.Format("Filtered Orders: {0}", count);
                }

                if (countIsGreaterThanFive != lastCountIsGreaterThanFive)
                {
                    lblOrderCount.Visible = countIsGreaterThanFive;
                }

                _lastFilteredOrderListCount = _filteredOrderListCount;
            });
		}
		#endregion

		#region Component Designer generated code
		private IContainer components;
		private Label lblInstrument;
		private TextBox txtQty;
		private Button btnQtyUp;
		private TextBox txtPrice;
		private Button btnPriceUp;
		private Button btnDeleteAll;
		private Button btnDeleteFiltered;
		private TableLayoutPanel tableLayoutPanel1;
		private Button btnPriceDown;
		private Button btnQtyDown;
		private Button btnDelete;
		private Button btnChange;
		private Label lblOrderCount;

		protected override void Dispose(bool disposing)
		{
			if (disposing && components != null)
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			var resources = new ComponentResourceManager(typeof(OrderModifierControl));
			lblInstrument = new Label();
			txtQty = new TextBox();
			btnQtyUp = new Button();
			txtPrice = new TextBox();
			btnPriceUp = new Button();
			btnDeleteAll = new Button();
			btnDeleteFiltered = new Button();
			tableLayoutPanel1 = new TableLayoutPanel();
			btnPriceDown = new Button();
			btnQtyDown = new Button();
			btnDelete = new Button();
			btnChange = new Button();
			lblOrderCount = new Label();
			tableLayoutPanel1.SuspendLayout();
			SuspendLayout();
			//
			// lblInstrument
			//
			lblInstrument.AutoEllipsis = true;
			lblInstrument.AutoSize = true;
			tableLayoutPanel1.SetColumnSpan(lblInstrument, 7);
			lblInstrument.Dock = DockStyle.Fill;
			lblInstrument.Font = new Font("Microsoft Sans Serif", 14.25F, FontStyle.Bold, GraphicsUnit.Point, 0);
			lblInstrument.Location = new Point(3, 0);
			lblInstrument.MaximumSize = new Size(0, 24);
			lblInstrument.Name = "lblInstrument";
			lblInstrument.Size = new Size(881, 24);
			lblInstrument.TabIndex = 2021;
			lblInstrument.Text = "Instrument";
			//
			// txtQty
			//
			txtQty.BorderStyle = BorderStyle.FixedSingle;
			txtQty.Dock = DockStyle.Fill;
			txtQty.Font = new Font("Microsoft Sans Serif", 38.25F, FontStyle.Regular, GraphicsUnit.Point, 0);
			txtQty.Location = new Point(232, 27);
			txtQty.Margin = new Padding(1, 3, 1, 1);
			txtQty.Name = "txtQty";
			tableLayoutPanel1.SetRowSpan(txtQty, 2);
			txtQty.Size = new Size(112, 65);
			txtQty.TabIndex = 2007;
			txtQty.TextAlign = HorizontalAlignment.Center;
			txtQty.TextChanged += txtQty_TextChanged;
			//
			// btnQtyUp
			//
			btnQtyUp.Dock = DockStyle.Fill;
			btnQtyUp.Font = new Font("Microsoft Sans Serif", 20.25F, FontStyle.Bold, GraphicsUnit.Point, 0);
			btnQtyUp.ForeColor = SystemColors.ControlLightLight;
			btnQtyUp.Image = (Image)resources.GetObject("btnQtyUp.Image");
			btnQtyUp.Location = new Point(155, 25);
			btnQtyUp.Margin = new Padding(1);
			btnQtyUp.Name = "btnQtyUp";
			btnQtyUp.Size = new Size(75, 34);
			btnQtyUp.TabIndex = 2008;
			btnQtyUp.UseVisualStyleBackColor = true;
			btnQtyUp.Click += btnQtyUp_Click;
			//
			// txtPrice
			//
			txtPrice.BorderStyle = BorderStyle.FixedSingle;
			txtPrice.Dock = DockStyle.Fill;
			txtPrice.Font = new Font("Microsoft Sans Serif", 38.25F, FontStyle.Regular, GraphicsUnit.Point, 0);
			txtPrice.Location = new Point(423, 27);
			txtPrice.Margin = new Padding(1, 3, 1, 1);
			txtPrice.Name = "txtPrice";
			tableLayoutPanel1.SetRowSpan(txtPrice, 2);
			txtPrice.Size = new Size(213, 65);
			txtPrice.TabIndex = 2010;
			txtPrice.TextAlign = HorizontalAlignment.Center;
			txtPrice.TextChanged += txtPrice_TextChanged;
			//
			// btnPriceUp
			//
			btnPriceUp.Dock = DockStyle.Fill;
			btnPriceUp.Font = new Font("Microsoft Sans Serif", 20.25F, FontStyle.Bold, GraphicsUnit.Point, 0);
			btnPriceUp.Image = (Image)resources.GetObject("btnPriceUp.Image");
			btnPriceUp.Location = new Point(346, 25);
			btnPriceUp.Margin = new Padding(1);
			btnPriceUp.Name = "btnPriceUp";
			btnPriceUp.Size = new Size(75, 34);
			btnPriceUp.TabIndex = 2011;
			btnPriceUp.UseVisualStyleBackColor = true;
			btnPriceUp.Click += btnPriceUp_Click;
			//
			// btnDeleteAll
			//
			btnDeleteAll.BackColor = Color.IndianRed;
			btnDeleteAll.Dock = DockStyle.Fill;
			btnDeleteAll.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, 0);
			btnDeleteAll.ForeColor = Color.White;
			btnDeleteAll.Location = new Point(78, 25);
			btnDeleteAll.Margin = new Padding(1);
			btnDeleteAll.Name = "btnDeleteAll";
			btnDeleteAll.Size = new Size(75, 34);
			btnDeleteAll.TabIndex = 2027;
			btnDeleteAll.Text = "Delete All";
			btnDeleteAll.UseVisualStyleBackColor = false;
			btnDeleteAll.Click += btnDeleteAll_Click;
			//
			// btnDeleteFiltered
			//
			btnDeleteFiltered.BackColor = Color.IndianRed;
			btnDeleteFiltered.Dock = DockStyle.Fill;
			btnDeleteFiltered.Enabled = false;
			btnDeleteFiltered.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, 0);
			btnDeleteFiltered.ForeColor = Color.White;
			btnDeleteFiltered.Location = new Point(1, 25);
			btnDeleteFiltered.Margin = new Padding(1);
			btnDeleteFiltered.Name = "btnDeleteFiltered";
			btnDeleteFiltered.Size = new Size(75, 34);
			btnDeleteFiltered.TabIndex = 2026;
			btnDeleteFiltered.Text = "Delete Filtered";
			btnDeleteFiltered.UseVisualStyleBackColor = false;
			btnDeleteFiltered.Click += btnDeleteFiltered_Click;
			//
			// tableLayoutPanel1
			//
			tableLayoutPanel1.AutoSize = true;
			tableLayoutPanel1.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			tableLayoutPanel1.ColumnCount = 7;
			tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle());
			tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle());
			tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle());
			tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle());
			tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle());
			tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle());
			tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
			tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 20F));
			tableLayoutPanel1.Controls.Add(lblInstrument, 0, 0);
			tableLayoutPanel1.Controls.Add(btnDeleteFiltered, 0, 1);
			tableLayoutPanel1.Controls.Add(txtPrice, 5, 1);
			tableLayoutPanel1.Controls.Add(btnPriceDown, 4, 2);
			tableLayoutPanel1.Controls.Add(txtQty, 3, 1);
			tableLayoutPanel1.Controls.Add(btnQtyDown, 2, 2);
			tableLayoutPanel1.Controls.Add(btnPriceUp, 4, 1);
			tableLayoutPanel1.Controls.Add(btnDelete, 1, 2);
			tableLayoutPanel1.Controls.Add(btnChange, 0, 2);
			tableLayoutPanel1.Controls.Add(btnQtyUp, 2, 1);
			tableLayoutPanel1.Controls.Add(btnDeleteAll, 1, 1);
			tableLayoutPanel1.Controls.Add(lblOrderCount, 6, 2);
			tableLayoutPanel1.Dock = DockStyle.Fill;
			tableLayoutPanel1.Location = new Point(0, 0);
			tableLayoutPanel1.Name = "tableLayoutPanel1";
			tableLayoutPanel1.RowCount = 4;
			tableLayoutPanel1.RowStyles.Add(new RowStyle());
			tableLayoutPanel1.RowStyles.Add(new RowStyle());
			tableLayoutPanel1.RowStyles.Add(new RowStyle());
			tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
			tableLayoutPanel1.Size = new Size(887, 118);
			tableLayoutPanel1.TabIndex = 2031;
			//
			// btnPriceDown
			//
			btnPriceDown.Dock = DockStyle.Fill;
			btnPriceDown.Font = new Font("Microsoft Sans Serif", 20.25F, FontStyle.Bold, GraphicsUnit.Point, 0);
			btnPriceDown.Image = (Image)resources.GetObject("btnPriceDown.Image");
			btnPriceDown.Location = new Point(346, 61);
			btnPriceDown.Margin = new Padding(1);
			btnPriceDown.Name = "btnPriceDown";
			btnPriceDown.Size = new Size(75, 32);
			btnPriceDown.TabIndex = 2012;
			btnPriceDown.UseVisualStyleBackColor = true;
			btnPriceDown.Click += btnPriceDown_Click;
			//
			// btnQtyDown
			//
			btnQtyDown.Dock = DockStyle.Fill;
			btnQtyDown.Font = new Font("Microsoft Sans Serif", 20.25F, FontStyle.Bold, GraphicsUnit.Point, 0);
			btnQtyDown.Image = (Image)resources.GetObject("btnQtyDown.Image");
			btnQtyDown.Location = new Point(155, 61);
			btnQtyDown.Margin = new Padding(1);
			btnQtyDown.Name = "btnQtyDown";
			btnQtyDown.Size = new Size(75, 32);
			btnQtyDown.TabIndex = 2009;
			btnQtyDown.UseVisualStyleBackColor = true;
			btnQtyDown.Click += btnQtyDown_Click;
			//
			// btnDelete
			//
			btnDelete.BackColor = Color.IndianRed;
			btnDelete.Dock = DockStyle.Fill;
			btnDelete.Enabled = false;
			btnDelete.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, 0);
			btnDelete.ForeColor = Color.White;
			btnDelete.Location = new Point(78, 61);
			btnDelete.Margin = new Padding(1);
			btnDelete.Name = "btnDelete";
			btnDelete.Size = new Size(75, 32);
			btnDelete.TabIndex = 2028;
			btnDelete.Text = "Delete";
			btnDelete.UseVisualStyleBackColor = false;
			btnDelete.EnabledChanged += btnDelete_EnabledChanged;
			btnDelete.Click += btnDelete_Click;
			//
			// btnChange
			//
			btnChange.BackColor = Color.Green;
			btnChange.Dock = DockStyle.Fill;
			btnChange.Enabled = false;
			btnChange.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, 0);
			btnChange.ForeColor = Color.White;
			btnChange.Location = new Point(1, 61);
			btnChange.Margin = new Padding(1);
			btnChange.Name = "btnChange";
			btnChange.Size = new Size(75, 32);
			btnChange.TabIndex = 2029;
			btnChange.Text = "Change";
			btnChange.UseVisualStyleBackColor = false;
			btnChange.EnabledChanged += btnChange_EnabledChanged;
			btnChange.Click += btnChange_Click;
			//
			// lblOrderCount
			//
			lblOrderCount.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
			lblOrderCount.AutoEllipsis = true;
			lblOrderCount.AutoSize = true;
			lblOrderCount.Location = new Point(813, 81);
			lblOrderCount.MaximumSize = new Size(0, 13);
			lblOrderCount.Name = "lblOrderCount";
			lblOrderCount.Size = new Size(71, 13);
			lblOrderCount.TabIndex = 2030;
			lblOrderCount.Text = "lblOrderCount";
			lblOrderCount.Visible = false;
			//
			// OrderModifierControl
			//
			AutoScaleDimensions = new SizeF(6F, 13F);
			AutoScaleMode = AutoScaleMode.Font;
			BackColor = SystemColors.ControlLight;
			Controls.Add(tableLayoutPanel1);
			Name = "OrderModifierControl";
			Size = new Size(887, 118);
			Load += OrderModifierControl_Load;
			tableLayoutPanel1.ResumeLayout(false);
			tableLayoutPanel1.PerformLayout();
			ResumeLayout(false);
			PerformLayout();
		}
		#endregion
	}
}
