/*
 * Hosts a market-depth grid control for one instrument in a window, with a menu for text size,
 * panel visibility, implied display and colors. Every open instance counts into a shared static
 * counter: the first one installs an application-wide message filter, and the last one disposed
 * removes it. While a depth window is active, that filter swallows middle-button presses, and on
 * release it recenters every depth window in the window manager's z-order list. Setting Instrument
 * takes a lease from the instrument's lease store, and when the lessee Free callback runs, the
 * form clears its grid and closes. The nested WItem snapshots the form's state for a saved
 * workspace, and its Loader writes that state back, skipping nullable settings that were not
 * stored.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Runtime.Serialization;
using System.Threading;
using System.Windows.Forms;
using BRINENOR.GK3.Controls;
using BRINENOR.GK3.Enumeration;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Leasing;
namespace BRINENOR.GK3.Forms
{
	/// <summary>
	/// A WorkspaceLayoutForm which displays the market depth of an IInstrument.
	/// </summary>
	[System.Security.SuppressUnmanagedCodeSecurity()]
	internal sealed class InstrumentDepthForm : WorkspaceForm, IReferenceLessee
	{
		#region Designer Fields
		private IContainer components;
		private InstrumentDepthControl idcMain;
		private MenuStrip menuStrip1;
		private ToolStripMenuItem enbiggenFontsToolStripMenuItem;
		private ToolStripMenuItem TextSizeToolStripMenuItem;
		private ToolStripMenuItem showTopPanelToolStripMenuItem;
		private ToolStripMenuItem showBottomPanelToolStripMenuItem;
		private ColorDialog colorDialog;
		private ToolStripMenuItem editColorsToolStripMenuItem;
		private ToolStripMenuItem largeTextToolStripMenuItem;
		private ToolStripMenuItem regularTextToolStripMenuItem;
		private ToolStripMenuItem smallTextToolStripMenuItem;
		private ToolStripMenuItem showImpliedToolStripMenuItem;
		#endregion Designer Fields
		#region Window Management
		#region Message Filter
		/// <summary>
		/// Guards adding and removing the shared filter so the two static count methods never race
		/// on the application's filter list.
		/// </summary>
		private static readonly object _messageFilterLock = new object();

		/// <summary>
		/// One filter instance serves all depth forms, so the same object that was added is the one
		/// later removed.
		/// </summary>
		private static MessageFilter _messageFilter = new MessageFilter();

		/// <summary>
		/// Process Windows messages before they are dispatched to the target controls and
		/// allow us to intercept certain keyboard/mouse messages across the entire application.
		/// </summary>
		private class MessageFilter : IMessageFilter
		{
			/// <summary>
			/// Both middle-button messages are consumed by the filter, so no control in the
			/// application receives them while a depth form is active.
			/// </summary>
			private const int WM_MBUTTONDOWN = 0x0207;
			private const int WM_MBUTTONUP = 0x0208;
			// Reference the InstrumentDepthControl
			private static Func<InstrumentDepthForm, InstrumentDepthControl> rc = (x) => { return x.idcMain; };
			/// <summary>
			/// Performs message filtering (Windows Forms)
			/// </summary>
			/// <param name="m">The Windows message.</param>
			/// <returns>true to filter the message and stop it from being dispatched; false to allow
			/// the message to continue to the next filter or control.</returns>
			public bool PreFilterMessage(ref Message m)
			{
				// Ensure that the current one is active, otherwise bail.
				if (!(Form.ActiveForm is InstrumentDepthForm))
					return false;
				// Any message reaches this point only when the active form is a depth form;
				// otherwise it has already passed through untouched.
				int msgType = m.Msg;
				switch (msgType)
				{
					// A middle-button release recenters every open depth window, not just the
					// active one, then falls into the press case so the release is also swallowed.
					case WM_MBUTTONUP:
						{
							// OfType narrows the z-order list to depth forms, and rc maps each
							// form to its grid control for the ResetCenterTick call.
							var qr = Program.WindowManager.ZOrderList.OfType<InstrumentDepthForm>();
							foreach (var obj in qr.Select(rc))
							{
								obj.ResetCenterTick();
							}
							// Clears the result before the message is marked as handled.
							m.Result = default;
							goto case WM_MBUTTONDOWN;
						}
					// Every other message returns false and continues to the next filter or its
					// target control.
					default:
						{
							return false;
						}
					// Returning true stops dispatch, so the press never reaches the control under
					// the cursor.
					case WM_MBUTTONDOWN:
						{
							return true;
						}
				}
			}
		}
		#endregion Message Filter

		#region Instance Handling
		/// <summary>
		/// Count of live depth forms, changed only through Interlocked so concurrent constructions
		/// and disposals see consistent values.
		/// </summary>
		private static int _instanceCount = 0;

		/// <summary>
		/// 
		/// </summary>
		private static void IncrementInstanceCount()
		{
			// We need to watch the number of depth forms open and if its the first one add the message filter
			if (Interlocked.Increment(ref _instanceCount) == 1)
			{
				// Only the 0 to 1 transition adds the filter. Opening a second form (1 to 2) skips
				// this, so the filter is never installed twice.
				lock (_messageFilterLock)
				{
					Application.AddMessageFilter(_messageFilter);
				}
			}
		}
		/// <summary>
		/// 
		/// </summary>
		private static void DecrementInstanceCount()
		{
			// Only the return to zero removes the filter. Closing one of two forms (2 to 1) keeps
			// it active for the remaining window.
			if (Interlocked.Decrement(ref _instanceCount) == 0)
			{
				lock (_messageFilterLock)
				{
					Application.RemoveMessageFilter(_messageFilter);
				}
			}
		}
		#endregion Instance Handling
		/// <summary>
		/// The open color editor, or null; lets a second Edit Colors click focus the existing
		/// editor instead of opening another.
		/// </summary>
		private InstrumentDepthColorManagerForm _colorForm;
		#endregion Window Management
		#region Construction and Destruction
		/// <summary>
		/// 
		/// </summary>
		public InstrumentDepthForm()
		{
			// Counted before the controls are built. The matching decrement happens in
			// Dispose(true).
			IncrementInstanceCount();
			this.InitializeComponent();
			// Brings the menu check in line with the control's value. This assignment raises
			// CheckedChanged, which writes the same value back to the control.
			this.showImpliedToolStripMenuItem.Checked = idcMain.ShowImplied;
			// Computes MinimumSize from the control's minimum plus the frame. The next line then
			// narrows the window to that width while keeping its height.
			idcMain_MinimumSizeChanged(null, null);
			Size = new Size(this.MinimumSize.Width, Height);
		}
		/// <summary>
		/// 
		/// </summary>
		/// <param name="instrument"></param>
		/// <param name="account"></param>
		public InstrumentDepthForm(IInstrument instrument, Account account = default)
		{
			IncrementInstanceCount();
			this.InitializeComponent();
			this.showImpliedToolStripMenuItem.Checked = idcMain.ShowImplied;
			idcMain_MinimumSizeChanged(null, null);
			Size = new Size(this.MinimumSize.Width, Height);
			// The Instrument setter also sets the title and takes the lease, so it must run after
			// InitializeComponent has created idcMain.
			this.Instrument = instrument;
			// A default account leaves the control's own selection in place rather than
			// overwriting it.
			if (account != default(Account))
			{
				this.SelectedAccount = account;
			}
		}

		/// <summary>
		/// 
		/// </summary>
		/// <param name="disposing"></param>
		protected override void Dispose(bool disposing)
		{
			// Filter counting, component cleanup and lease release happen only on the disposing
			// path; the base class runs on both paths.
			if (disposing)
			{
				if (components != null)
				{
					components.Dispose();
				}
				DecrementInstanceCount();
				if (_leasedRef != null)
				{
					_leasedRef.Free();
				}
			}
			base.Dispose(disposing);
		}
		#endregion Construction and Destruction
		#region Workspace
		/// <summary>
		/// 
		/// </summary>
		/// <returns></returns>
		public override WorkspaceForm.WItem ToWorkspace()
		{
			// Captures the current account, instrument, layout, colors and column widths into a
			// serializable workspace item.
			return (new WItem(this));
		}
		#endregion Workspace
		#region Properties
		/// <summary>
		/// The selected account.
		/// </summary>
		public Account SelectedAccount
		{
			get { return idcMain.SelectedAccount; }
			set { idcMain.SelectedAccount = value; }
		}
		/// <summary>
		/// Center the table on a particular value
		/// </summary>
		/// <param name="price"></param>
		public void CenterOnPrice(Price price)
		{
			// Passes straight to the grid control, which owns the centering logic.
			idcMain.CenterOnPrice(price);
		}

		/// <summary>
		/// The IInstrument being displayed.
		/// </summary>
		public IInstrument Instrument
		{
			get
			{
				return idcMain.Instrument;
			}
			set
			{
				// Release any leased references...
				if (_leasedRef != null)
				{
					// Releases the previous lease first, so the form holds at most one lease at a
					// time.
					_leasedRef.Free();
				}
				idcMain.Instrument = value;
				// The window title follows the instrument's short description, and is empty when
				// there is no instrument.
				Text = (value == null) ? String.Empty : value.ShortDescription;
				// A null instrument leaves no lease. Otherwise the form registers itself as the
				// lessee so the store can call Free on it.
				_leasedRef = (value == null)
					? null
					: value.LeaseStore.Add(this);
			}
		}
		/// <summary>Gets or sets the text size of the AbstractLayoutControl's order entry form fields and prices table.</summary>
		public TextSize TextSize
		{
			set
			{
				idcMain.TextSize = value;
				// Keeps the three text-size menu checks exclusive. A value outside these three
				// cases leaves the checks unchanged.
				switch (value)
				{
					case TextSize.Large:
						largeTextToolStripMenuItem.Checked = true;
						smallTextToolStripMenuItem.Checked = false;
						regularTextToolStripMenuItem.Checked = false;
						break;
					case TextSize.Regular:
						largeTextToolStripMenuItem.Checked = false;
						smallTextToolStripMenuItem.Checked = false;
						regularTextToolStripMenuItem.Checked = true;
						break;
					case TextSize.Small:
						largeTextToolStripMenuItem.Checked = false;
						smallTextToolStripMenuItem.Checked = true;
						regularTextToolStripMenuItem.Checked = false;
						break;
				}
			}
			get
			{
				return (idcMain.TextSize);
			}
		}
		#endregion Properties
		#region Event Handling
		private void idcMain_MinimumSizeChanged(object sender, EventArgs e)
		{
			// The frame border counts twice, once for each side. For example, a border width of 4,
			// a caption of 23 and a menu of 24 give borderSize 8 and titleBar 28×55. With the
			// control minimum of 245×480, MinimumSize becomes 273×535.
			int borderSize = SystemInformation.FrameBorderSize.Width * 2;
			Size titleBar = new Size(borderSize + 20, SystemInformation.CaptionHeight + borderSize + menuStrip1.Height);
			MinimumSize = Size.Add(idcMain.MinimumSize, titleBar);
		}

		private void showTopPanelToolStripMenuItem_CheckedChanged(object sender, EventArgs e)
		{
			// The menu item uses CheckOnClick, so each click toggles Checked and this handler
			// forwards the new state to the control.
			idcMain.TopPanelVisible = showTopPanelToolStripMenuItem.Checked;
		}

		private void showBottomPanelToolStripMenuItem_CheckedChanged(object sender, EventArgs e)
		{
			idcMain.BottomPanelVisible = showBottomPanelToolStripMenuItem.Checked;
		}
		#endregion Event Handling
		#region IReferenceLessee Members
		ILeaseRoot IReferenceLessee.GetLeaseRoot(LeasedReference leasedRef)
		{
			// Returns no lease root for this lessee.
			return (null);
		}

		void IReferenceLessee.Free(LeasedReference leasedRef)
		{
			// Detaches the grid from the instrument before closing, so it stops showing an
			// instrument whose lease has ended.
			idcMain.Instrument = null;
			Close();
		}
		#endregion IReferenceLessee Members

		public void CopyColorsFrom(InstrumentDepthControl idc)
		{
			// Copies all eight colors from another depth control, in the argument order SetColors
			// takes them.
			idcMain.SetColors(idc.BuyColumnBackColor, idc.SellColumnBackColor, idc.PriceColumnBackColor, idc.PriceColumnForeColor, idc.SellHighlightBackColor, idc.BuyHighlightBackColor, idc.BuyHighlightForeColor, idc.SellHighlightForeColor);
		}
		private void editColorsToolStripMenuItem_Click(object sender, EventArgs e)
		{
			// Only one editor per form: a repeated click just brings the existing editor forward.
			if (_colorForm != null)
			{
				_colorForm.Focus();
			}
			else
			{
				_colorForm = new InstrumentDepthColorManagerForm(idcMain, this);
				// The close handler resets _colorForm, so the next Edit Colors click builds a
				// fresh editor.
				_colorForm.FormClosed += ColorForm_FormClosed;
				_colorForm.Show(this);
			}
		}

		private void ColorForm_FormClosed(object sender, EventArgs e)
		{
			// Unsubscribes before dropping the reference, so the closed editor keeps no delegate
			// pointing back at this form.
			this._colorForm.FormClosed -= this.ColorForm_FormClosed;
			this._colorForm = null;
		}

		private void largeTextToolStripMenuItem_Click(object sender, EventArgs e)
		{
			// These items do not use CheckOnClick, so the handler clears the other two size checks
			// by hand.
			idcMain.TextSize = TextSize.Large;
			regularTextToolStripMenuItem.Checked = false;
			smallTextToolStripMenuItem.Checked = false;
			// Snaps the width to the new minimum width, which MinimumSizeChanged has recomputed
			// for the new text size.
			Size = new Size(this.MinimumSize.Width, Height);
		}

		private void regularTextToolStripMenuItem_Click(object sender, EventArgs e)
		{
			idcMain.TextSize = TextSize.Regular;
			largeTextToolStripMenuItem.Checked = false;
			smallTextToolStripMenuItem.Checked = false;
			Size = new Size(this.MinimumSize.Width, Height);
		}

		private void smallTextToolStripMenuItem_Click(object sender, EventArgs e)
		{
			idcMain.TextSize = TextSize.Small;
			regularTextToolStripMenuItem.Checked = false;
			largeTextToolStripMenuItem.Checked = false;
			Size = new Size(this.MinimumSize.Width, Height);
		}

		/// <summary>
		/// Lease on the currently shown instrument, or null when none is shown. It is released in
		/// the Instrument setter and in Dispose.
		/// </summary>
		private LeasedReference<IInstrument> _leasedRef;
		private void showImpliedToolStripMenuItem_CheckedChanged(object sender, EventArgs e)
		{
			// Forwards the menu toggle to the grid control.
			idcMain.ShowImplied = showImpliedToolStripMenuItem.Checked;
		}

		#region Designer
		/// <summary>
		/// Builds the grid inside a padded fill panel, the Window menu with its submenus, and wires
		/// each menu item and the control's MinimumSizeChanged event to the handlers above.
		/// </summary>
		private void InitializeComponent()
		{
			this.idcMain = new InstrumentDepthControl();
			this.menuStrip1 = new MenuStrip();
			this.enbiggenFontsToolStripMenuItem = new ToolStripMenuItem();
			this.TextSizeToolStripMenuItem = new ToolStripMenuItem();
			this.largeTextToolStripMenuItem = new ToolStripMenuItem();
			this.regularTextToolStripMenuItem = new ToolStripMenuItem();
			this.smallTextToolStripMenuItem = new ToolStripMenuItem();
			this.showTopPanelToolStripMenuItem = new ToolStripMenuItem();
			this.showBottomPanelToolStripMenuItem = new ToolStripMenuItem();
			this.showImpliedToolStripMenuItem = new ToolStripMenuItem();
			this.editColorsToolStripMenuItem = new ToolStripMenuItem();
			this.colorDialog = new ColorDialog();
			Panel panel1 = new Panel();
			panel1.SuspendLayout();
			this.menuStrip1.SuspendLayout();
			this.SuspendLayout();
			// 
			// panel1
			// 
			panel1.BackColor = Color.Transparent;
			panel1.Controls.Add(this.idcMain);
			panel1.Dock = DockStyle.Fill;
			panel1.Location = new Point(0, 24);
			panel1.Name = "panel1";
			panel1.Padding = new Padding(10, 10, 10, 0);
			panel1.Size = new Size(265, 828);
			panel1.TabIndex = 2;
			// 
			// idcMain
			// 
			this.idcMain.BackColor = SystemColors.Control;
			this.idcMain.BottomPanelVisible = true;
			this.idcMain.Dock = DockStyle.Fill;
			this.idcMain.Instrument = null;
			this.idcMain.Location = new Point(10, 10);
			this.idcMain.MinimumSize = new Size(245, 480);
			this.idcMain.Name = "idcMain";
			this.idcMain.ShowImplied = true;
			this.idcMain.Size = new Size(245, 818);
			this.idcMain.TabIndex = 0;
			this.idcMain.TextSize = TextSize.Regular;
			this.idcMain.TopPanelVisible = true;
			this.idcMain.MinimumSizeChanged += new EventHandler(this.idcMain_MinimumSizeChanged);
			// 
			// menuStrip1
			// 
			this.menuStrip1.Items.AddRange(new ToolStripItem[] { this.enbiggenFontsToolStripMenuItem });
			this.menuStrip1.Location = new Point(0, 0);
			this.menuStrip1.Name = "menuStrip1";
			this.menuStrip1.Size = new Size(265, 24);
			this.menuStrip1.TabIndex = 1;
			this.menuStrip1.Text = "menuStrip1";
			// 
			// enbiggenFontsToolStripMenuItem
			// 
			this.enbiggenFontsToolStripMenuItem.DropDownItems.AddRange(new ToolStripItem[] { this.TextSizeToolStripMenuItem, this.showTopPanelToolStripMenuItem, this.showBottomPanelToolStripMenuItem, this.showImpliedToolStripMenuItem, this.editColorsToolStripMenuItem });
			this.enbiggenFontsToolStripMenuItem.Name = "enbiggenFontsToolStripMenuItem";
			this.enbiggenFontsToolStripMenuItem.Size = new Size(63, 20);
			this.enbiggenFontsToolStripMenuItem.Text = "Window";
			// 
			// TextSizeToolStripMenuItem
			// 
			this.TextSizeToolStripMenuItem.DropDownItems.AddRange(new ToolStripItem[] { this.largeTextToolStripMenuItem, this.regularTextToolStripMenuItem, this.smallTextToolStripMenuItem });
			this.TextSizeToolStripMenuItem.Name = "TextSizeToolStripMenuItem";
			this.TextSizeToolStripMenuItem.Size = new Size(178, 22);
			this.TextSizeToolStripMenuItem.Text = "Text Size";
			// 
			// largeTextToolStripMenuItem
			// 
			this.largeTextToolStripMenuItem.Name = "largeTextToolStripMenuItem";
			this.largeTextToolStripMenuItem.Size = new Size(139, 22);
			this.largeTextToolStripMenuItem.Text = "Large Text";
			this.largeTextToolStripMenuItem.Click += new EventHandler(this.largeTextToolStripMenuItem_Click);
			// 
			// regularTextToolStripMenuItem
			// 
			this.regularTextToolStripMenuItem.Checked = true;
			this.regularTextToolStripMenuItem.CheckState = CheckState.Checked;
			this.regularTextToolStripMenuItem.Name = "regularTextToolStripMenuItem";
			this.regularTextToolStripMenuItem.Size = new Size(139, 22);
			this.regularTextToolStripMenuItem.Text = "Regular Text";
			this.regularTextToolStripMenuItem.Click += new EventHandler(this.regularTextToolStripMenuItem_Click);
			// 
			// smallTextToolStripMenuItem
			// 
			this.smallTextToolStripMenuItem.Name = "smallTextToolStripMenuItem";
			this.smallTextToolStripMenuItem.Size = new Size(139, 22);
			this.smallTextToolStripMenuItem.Text = "Small Text";
			this.smallTextToolStripMenuItem.Click += new EventHandler(this.smallTextToolStripMenuItem_Click);
			// 
			// showTopPanelToolStripMenuItem
			// 
			this.showTopPanelToolStripMenuItem.Checked = true;
			this.showTopPanelToolStripMenuItem.CheckOnClick = true;
			this.showTopPanelToolStripMenuItem.CheckState = CheckState.Checked;
			this.showTopPanelToolStripMenuItem.Name = "showTopPanelToolStripMenuItem";
			this.showTopPanelToolStripMenuItem.Size = new Size(178, 22);
			this.showTopPanelToolStripMenuItem.Text = "Show Top Panel";
			this.showTopPanelToolStripMenuItem.CheckedChanged += new EventHandler(this.showTopPanelToolStripMenuItem_CheckedChanged);
			// 
			// showBottomPanelToolStripMenuItem
			// 
			this.showBottomPanelToolStripMenuItem.Checked = true;
			this.showBottomPanelToolStripMenuItem.CheckOnClick = true;
			this.showBottomPanelToolStripMenuItem.CheckState = CheckState.Checked;
			this.showBottomPanelToolStripMenuItem.Name = "showBottomPanelToolStripMenuItem";
			this.showBottomPanelToolStripMenuItem.Size = new Size(178, 22);
			this.showBottomPanelToolStripMenuItem.Text = "Show Bottom Panel";
			this.showBottomPanelToolStripMenuItem.CheckedChanged += new EventHandler(this.showBottomPanelToolStripMenuItem_CheckedChanged);
			// 
			// showImpliedToolStripMenuItem
			// 
			this.showImpliedToolStripMenuItem.CheckOnClick = true;
			this.showImpliedToolStripMenuItem.Name = "showImpliedToolStripMenuItem";
			this.showImpliedToolStripMenuItem.Size = new Size(178, 22);
			this.showImpliedToolStripMenuItem.Text = "Show Implied";
			this.showImpliedToolStripMenuItem.CheckedChanged += new EventHandler(this.showImpliedToolStripMenuItem_CheckedChanged);
			// 
			// editColorsToolStripMenuItem
			// 
			this.editColorsToolStripMenuItem.Name = "editColorsToolStripMenuItem";
			this.editColorsToolStripMenuItem.Size = new Size(178, 22);
			this.editColorsToolStripMenuItem.Text = "Edit Colors";
			this.editColorsToolStripMenuItem.Click += new EventHandler(this.editColorsToolStripMenuItem_Click);
			// 
			// InstrumentDepthForm
			// 
			this.AutoScaleDimensions = new SizeF(6f, 13f);
			this.AutoScaleMode = AutoScaleMode.Font;
			this.BackColor = Color.FromArgb(50, 50, 50);
			this.ClientSize = new Size(265, 862);
			this.Controls.Add(panel1);
			this.Controls.Add(this.menuStrip1);
			this.MainMenuStrip = this.menuStrip1;
			this.Name = "InstrumentDepthForm";
			this.Padding = new Padding(0, 0, 0, 10);
			this.Text = "MarketDepthForm";
			panel1.ResumeLayout(false);
			this.menuStrip1.ResumeLayout(false);
			this.menuStrip1.PerformLayout();
			this.ResumeLayout(false);
			this.PerformLayout();
		}
		#endregion Designer

		#region Workspace
		/// <summary>
		/// 
		/// </summary>
		[System.Security.SuppressUnmanagedCodeSecurity()]
		[DataContract]
		new public class WItem : WorkspaceForm.WItem
		{
			#region Construction
			/// <summary>
			/// 
			/// </summary>
			/// <param name="marketDepth"></param>
			public WItem(InstrumentDepthForm marketDepth) : base(marketDepth)
			{
				// Reads account, center price and colors directly from the grid control, so the
				// snapshot reflects what is currently displayed.
				this.Account = marketDepth.idcMain.SelectedAccount;
				this.CenterPrice = marketDepth.idcMain.CenterPrice;
				this.Instrument = marketDepth.Instrument;
				this.TextSize = marketDepth.TextSize;
				// Panel visibility is read from the menu checks, which the CheckedChanged handlers
				// keep in step with the control.
				this.TopPanelVisible = marketDepth.showTopPanelToolStripMenuItem.Checked;
				this.BottomPanelVisible = marketDepth.showBottomPanelToolStripMenuItem.Checked;
				this.BuyColumnBackColor = marketDepth.idcMain.BuyColumnBackColor;
				this.PriceColumnBackColor = marketDepth.idcMain.PriceColumnBackColor;
				this.PriceColumnForeColor = marketDepth.idcMain.PriceColumnForeColor;
				this.SellColumnBackColor = marketDepth.idcMain.SellColumnBackColor;
				this.SellHighlightBackColor = marketDepth.idcMain.SellHighlightBackColor;
				this.SellHighlightForeColor = marketDepth.idcMain.SellHighlightForeColor;
				this.BuyHighlightBackColor = marketDepth.idcMain.BuyHighlightBackColor;
				this.BuyHighlightForeColor = marketDepth.idcMain.BuyHighlightForeColor;
				this.BuyColumnWidth = marketDepth.idcMain.BuyColumnWidth;
				this.PriceColumnWidth = marketDepth.idcMain.PriceColumnWidth;
				this.SellColumnWidth = marketDepth.idcMain.SellColumnWidth;
				this.LastColumnWidth = marketDepth.idcMain.LastColumnWidth;
				this.ShowImplied = marketDepth.idcMain.ShowImplied;
				// Always written as false. The Loader consults LargeText only when TextSize is
				// null.
				this.LargeText = false;
			}
			#endregion Construction
			#region Data Members
			/// <summary>
			/// The account the market depth order entry controls are set to.
			/// </summary>
			[DataMember]
			public Account Account;
			/// <summary>
			/// The price in the CenterPrice row of the market depth.
			/// </summary>
			[DataMember]
			public Price CenterPrice;
			/// <summary>
			/// The instrument being displayed by the market depth.
			/// </summary>
			[DataMember]
			public IInstrument Instrument;
			/// <summary>
			/// 
			/// </summary>
			[DataMember]
			public bool LargeText;

			/// <summary>
			/// Nullable so that an entry stored without this value comes back as null, and the
			/// Loader then leaves the control's current setting alone.
			/// </summary>
			[DataMember]
			public TextSize? TextSize;
			/// <summary>
			/// 
			/// </summary>
			[DataMember]
			public bool? TopPanelVisible;
			/// <summary>
			/// 
			/// </summary>
			[DataMember]
			public bool? BottomPanelVisible;
			/// <summary>
			/// 
			/// </summary>
			[DataMember]
			public Color? BuyColumnBackColor;
			/// <summary>
			/// 
			/// </summary>
			[DataMember]
			public Color? PriceColumnBackColor;
			/// <summary>
			/// 
			/// </summary>
			[DataMember]
			public Color? PriceColumnForeColor;
			/// <summary>
			/// 
			/// </summary>
			[DataMember]
			public Color? SellColumnBackColor;
			/// <summary>
			/// 
			/// </summary>
			[DataMember]
			public Color? SellHighlightBackColor;
			/// <summary>
			/// 
			/// </summary>
			[DataMember]
			public Color? SellHighlightForeColor;
			/// <summary>
			/// 
			/// </summary>
			[DataMember]
			public Color? BuyHighlightBackColor;
			/// <summary>
			/// 
			/// </summary>
			[DataMember]
			public Color? BuyHighlightForeColor;
			/// <summary>
			/// 
			/// </summary>
			[DataMember]
			public int? BuyColumnWidth;
			/// <summary>
			/// 
			/// </summary>
			[DataMember]
			public int? PriceColumnWidth;
			/// <summary>
			/// 
			/// </summary>
			[DataMember]
			public int? SellColumnWidth;
			/// <summary>
			/// 
			/// </summary>
			[DataMember]
			public int? LastColumnWidth;
			/// <summary>
			/// 
			/// </summary>
			[DataMember]
			public bool? ShowImplied;
			#endregion Data Members
			#region Workspace Loader
			/// <summary>
			/// 
			/// </summary>
			[System.Security.SuppressUnmanagedCodeSecurity()]
			new protected class Loader : WorkspaceForm.WItem.Loader
			{
				/// <summary>
				/// 
				/// </summary>
				public Loader(WItem wItem, InstrumentDepthForm marketDepth) : base(wItem, marketDepth)
				{
					// Restores onto a freshly built form, writing each stored value over the
					// designer defaults.
					marketDepth.idcMain.SelectedAccount = wItem.Account;
					marketDepth.idcMain.CenterPrice = wItem.CenterPrice;
					// Goes through the form's setter rather than the control's, so the title and
					// lease are set up as well.
					marketDepth.Instrument = wItem.Instrument;
					// TextSize takes precedence. LargeText is used only when TextSize is null, and
					// if neither is set the size stays Regular.
					if (wItem.TextSize.HasValue)
						marketDepth.TextSize = wItem.TextSize.Value;
					else if (wItem.LargeText)
						marketDepth.TextSize = Enumeration.TextSize.Large;
					// Setting the check raises CheckedChanged, which pushes the visibility to the
					// control.
					if (wItem.TopPanelVisible.HasValue)
						marketDepth.showTopPanelToolStripMenuItem.Checked = wItem.TopPanelVisible.Value;
					if (wItem.BottomPanelVisible.HasValue)
						marketDepth.showBottomPanelToolStripMenuItem.Checked = wItem.BottomPanelVisible.Value;
					if (wItem.BuyColumnBackColor.HasValue)
						marketDepth.idcMain.BuyColumnBackColor = wItem.BuyColumnBackColor.Value;
					if (wItem.PriceColumnBackColor.HasValue)
						marketDepth.idcMain.PriceColumnBackColor = wItem.PriceColumnBackColor.Value;
					if (wItem.PriceColumnForeColor.HasValue)
						marketDepth.idcMain.PriceColumnForeColor = wItem.PriceColumnForeColor.Value;
					if (wItem.SellColumnBackColor.HasValue)
						marketDepth.idcMain.SellColumnBackColor = wItem.SellColumnBackColor.Value;
					if (wItem.SellHighlightBackColor.HasValue)
						marketDepth.idcMain.SellHighlightBackColor = wItem.SellHighlightBackColor.Value;
					if (wItem.SellHighlightForeColor.HasValue)
						marketDepth.idcMain.SellHighlightForeColor = wItem.SellHighlightForeColor.Value;
					if (wItem.BuyHighlightBackColor.HasValue)
						marketDepth.idcMain.BuyHighlightBackColor = wItem.BuyHighlightBackColor.Value;
					if (wItem.BuyHighlightForeColor.HasValue)
						marketDepth.idcMain.BuyHighlightForeColor = wItem.BuyHighlightForeColor.Value;
					if (wItem.BuyColumnWidth.HasValue)
						marketDepth.idcMain.BuyColumnWidth = wItem.BuyColumnWidth.Value;
					if (wItem.PriceColumnWidth.HasValue)
						marketDepth.idcMain.PriceColumnWidth = wItem.PriceColumnWidth.Value;
					if (wItem.SellColumnWidth.HasValue)
						marketDepth.idcMain.SellColumnWidth = wItem.SellColumnWidth.Value;
					if (wItem.LastColumnWidth.HasValue)
						marketDepth.idcMain.LastColumnWidth = wItem.LastColumnWidth.Value;
					// Restored through the menu check, whose handler then updates the control,
					// keeping both in agreement.
					if (wItem.ShowImplied.HasValue)
						marketDepth.showImpliedToolStripMenuItem.Checked = wItem.ShowImplied.Value;
					// Bounds are applied last, so the saved window size overrides the width
					// adjustments made during construction.
					marketDepth.Bounds = wItem.Bounds;
				}
			}
			#endregion Workspace Loader
			#region Overrides
			/// <summary>
			/// 
			/// </summary>
			protected override Type LoaderType
			{
				// Tells the base workspace item which loader type to construct when this item is
				// restored.
				get { return (typeof(Loader)); }
			}
			#endregion Overrides
		}
		#endregion Workspace
	}
}
