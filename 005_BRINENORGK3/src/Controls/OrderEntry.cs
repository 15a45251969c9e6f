/*
 * A WinForms control for entering a manual order against one instrument and for showing greek
 * pricing options. Edits to the quantity and price boxes are checked as they happen. Quantity must
 * parse as a positive unsigned integer, and price must parse through the selected instrument.
 * CheckElements enables Buy and Sell only when both are valid and an instrument is set, so
 * SelectedInstrument has to be assigned before any price text can count as valid. A click passes
 * through PlaceOrder, which builds an Order to suit the chosen order type and hands it to the
 * instrument. Rate, GreekModel, the display mode and the exponent buttons reach the host only
 * through properties and change events.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Security;
using System.Windows.Forms;
using BRINENOR.GK3.Enumeration;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.GK3.Properties;

namespace BRINENOR.GK3.Controls
{
  [SuppressUnmanagedCodeSecurity]
  internal partial class OrderEntry : UserControl
  {
    #region events associated with PriceExponentChange should not be modified
    /// <summary>
    /// Raised when the price exponent has been incremented using the data adapter
    /// </summary>
    [Category("Behavior")]
    public event EventHandler PriceExponentIncremented;
    /// <summary>
    /// Raises the <see cref="PriceExponentIncremented"/> event.
    /// </summary>
    /// <param name="e">The event instance containing the event data.</param>
    private void OnPriceExponentIncremented(EventArgs e)
    {
      // The delegate is copied to a local before the null check, so a handler removed between the
      // check and the call cannot cause a null invocation.
      var handler = PriceExponentIncremented;
      if (handler != null)
      {
        handler(this, e);
      }
    }
    /// <summary>
    /// Raised when the price exponent has been decremented using the data adapter
    /// </summary>
    [Category("Behavior")]
    public event EventHandler PriceExponentDecremented;
    /// <summary>
    /// Raises the <see cref="PriceExponentDecremented"/> event.
    /// </summary>
    /// <param name="e">The event instance containing the event data.</param>
    private void OnPriceExponentDecremented(EventArgs e)
    {
      var handler = PriceExponentDecremented;
      if (handler != null)
      {
        handler(this, e);
      }
    }
    #endregion


    /// <summary>
    /// Raised when the effective interest rate has changed
    /// </summary>
    [Category("Behavior")]
    public event EventHandler RateChanged;
    /// <summary>
    /// Raises the <see cref="RateChanged"/> event.
    /// </summary>
    /// <param name="e">The event instance containing the event data.</param>
    private void OnRateChanged(EventArgs e)
    {
      var handler = RateChanged;
      if (handler != null)
      {
        handler(this, e);
      }
    }

    #region IsPriceExponentModifiable property
    /// <summary>
    /// Set to null if the account does not have a PriceExponent
    /// </summary>
    [DefaultValue(null)]
    public bool? IsPriceExponentModifiable
    {
      get
      {
        return _isPriceExponentModifiable;
      }
      set
      {
        // Both the value and its presence are compared, so null and false count as different.
        // Going from null to false gets past this check and shows the buttons in a disabled state.
        if (_isPriceExponentModifiable.GetValueOrDefault() == value.GetValueOrDefault()
          && _isPriceExponentModifiable.HasValue == value.HasValue)
        {
          return;
        }

        _isPriceExponentModifiable = value;

        // Null hides both exponent buttons, and a value shows them. Enabled is updated only when a
        // value exists, so after a change to null the hidden buttons keep their old Enabled state.
        bool visible = _isPriceExponentModifiable.HasValue;

        if(visible)
        {
          btnManglePriceUp.Enabled = _isPriceExponentModifiable.Value;
          btnManglePriceDown.Enabled = _isPriceExponentModifiable.Value;
        }

        btnManglePriceUp.Visible = visible;
        btnManglePriceDown.Visible = visible;
      }
    }

    private bool? _isPriceExponentModifiable;
    #endregion

    #region Rate property
    /// <summary>
    /// Effective interest rate as used by the adapter
    /// </summary>
    public double Rate
    {
      get
      {
        return _rate;
      }
      private set
      {
        // This is exact double equality, and NaN never equals itself. txtRate_TextChanged assigns
        // NaN on every failed parse, so each invalid edit raises RateChanged again.
        if (_rate == value)
        {
          return;
        }

        _rate = value;
        OnRateChanged(EventArgs.Empty);
      }
    }
    private double _rate;
    #endregion

    #region Yield property
    /// <summary>
    /// Effective dividend/yield
    /// </summary>
    public double Yield
    {
      get
      {
        return _yield;
      }

      private set
      {
        if (_yield == value)
        {
          return;
        }

        // Assigning a value equal to the current one raises no YieldChanged.
        _yield = value;
        OnYieldChanged(EventArgs.Empty);
      }
    }
    private double _yield;
    #endregion

    #region YieldChanged event
    /// <summary>
    /// Raised when the yield has changed
    /// </summary>
    [Category("Behavior")]
    public event EventHandler YieldChanged;
    /// <summary>
    /// Raises the <see cref="YieldChanged"/> event.
    /// </summary>
    /// <param name="e">The event instance containing the event data.</param>
    private void OnYieldChanged(EventArgs e)
    {
      var handler = YieldChanged;
      if (handler != null)
      {
        handler(this, e);
      }
    }
    #endregion

    #region PriceDisplayMode property

    public PriceDisplayMode PriceDisplayMode
    {
      get
      {
        return _priceDisplayMode;
      }
      set
      {
        if (_priceDisplayMode == value)
        {
          return;
        }

        // Only the event is raised here; neither this setter nor the control reformats txtPrice
        // for the new mode.
        _priceDisplayMode = value;
        OnPriceDisplayModeChanged(EventArgs.Empty);
      }
    }
    private PriceDisplayMode _priceDisplayMode;

    /// <summary>
    /// Raised after the <see cref="PriceDisplayMode"/> property has changed
    /// </summary>
    [Category("Property Changed")]
    public event EventHandler PriceDisplayModeChanged;
    /// <summary>
    /// Raises the <see cref="PriceDisplayModeChanged"/> event.
    /// </summary>
    /// <param name="e">The event instance containing the event data.</param>
    private void OnPriceDisplayModeChanged(EventArgs e)
    {
      var handler = PriceDisplayModeChanged;
      if (handler != null)
      {
        handler(this, e);
      }
    }
    #endregion


    #region GreekModel property

    /// <summary>
    /// Null means greeks are switched off; cmbPriceModel_SelectedIndexChanged sets null whenever
    /// chkGreeks is unchecked.
    /// </summary>
    public GreekModel? GreekModel
    {
      get
      {
        return _greekModel;
      }
      set
      {
        if (_greekModel == value)
        {
          return;
        }

        _greekModel = value;
        OnGreekModelChanged(EventArgs.Empty);
      }
    }
    private GreekModel? _greekModel;
    #endregion


    #region GreekModelChanged event
    /// <summary>
    /// Raised after the <see cref="GreekModel"/> property has changed
    /// </summary>
    [Category("Property Changed")]
    public event EventHandler GreekModelChanged;
    /// <summary>
    /// Raises the <see cref="GreekModelChanged"/> event.
    /// </summary>
    /// <param name="e">The event instance containing the event data.</param>
    private void OnGreekModelChanged(EventArgs e)
    {
      var handler = GreekModelChanged;
      if (handler != null)
      {
        handler(this, e);
      }
    }
    #endregion


    #region SelectedInstrument property

    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public IInstrument SelectedInstrument
    {
      get
      {
        return _selectedInstrument;
      }
      set
      {
        // There is no equality check, so assigning the same instrument again refreshes the labels,
        // the rate box and the account provider.
        _selectedInstrument = value;

        if (_selectedInstrument == null)
        {
          lblInstrument.Text = string.Empty;
          lblAdapter.Text = string.Empty;
          // Writing to txtRate fires txtRate_TextChanged. An empty string fails to parse, so
          // clearing the instrument turns the rate box red and sets Rate to NaN.
          txtRate.Text = string.Empty;

          cmbAccount.AccountProvider = null;
          cmbAccount.Enabled = false;
          // CheckPrice runs in both branches because price validity depends on the instrument.
          // With no instrument the price is invalid and Buy and Sell are disabled.
          CheckPrice();
          return;
        }

        lblInstrument.Text = _selectedInstrument.ShortDescription;
        lblAdapter.Text = _selectedInstrument.Source;

        // Only instruments that implement IInstrumentGreek fill the rate box. For any other
        // instrument the previous rate text is left in place.
        var greekInstrument = _selectedInstrument as IInstrumentGreek;
        if (greekInstrument != null)
        {
          txtRate.Text = greekInstrument.Rate.ToString(CultureInfo.InvariantCulture);
        }

        // The account list draws its accounts from the instrument's provider and is enabled only
        // while an instrument is set.
        cmbAccount.AccountProvider = _selectedInstrument.AccountProvider;

        cmbAccount.Enabled = true;

        CheckPrice();
      }
    }
    private IInstrument _selectedInstrument;
    #endregion


    #region SelectedAccount property
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public Account SelectedAccount
    {
      get
      {
        return cmbAccount.SelectedAccount;
      }
      set
      {
        // This setter raises SelectedAccountChanged only for a real change. Selections made by the
        // user reach the same event through cmbAccount_SelectionChangeCommitted.
        if (SelectedAccount == value)
        {
          return;
        }

        cmbAccount.SelectedAccount = value;
        OnSelectedAccountChanged(EventArgs.Empty);
      }
    }
    #endregion


    #region Price property
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public Price Price
    {
      get
      {
        return _price;
      }
      set
      {
        if (_price == value)
        {
          return;
        }

        _price = value;
        // Writing the box fires txtPrice_TextChanged, which parses the text back through
        // CheckPrice and may replace _price with the rounded result of that parse.
        txtPrice.Text = Price.String;
      }
    }
    private Price _price;
    #endregion


    public OrderEntry()
    {
      InitializeComponent();
      // Enum members whose underlying value is zero or below are left out of both lists. Distinct
      // removes duplicate TimeInForce entries that aliased enum members would produce. The first
      // remaining item becomes the default.
      cmbOrderType.DataSource =
        Enum.GetValues(typeof(OrderType)).Cast<object>().Where(x => (int)(OrderType)x > 0).ToArray();
      cmbTIF.DataSource =
        Enum.GetValues(typeof(TimeInForce)).Cast<object>().Where(x => (int)(TimeInForce)x > 0).Distinct().ToArray();
      cmbPriceModel.DataSource = Enum.GetValues(typeof(GreekModel));
      cmbOrderType.SelectedIndex = 0;
      cmbTIF.SelectedIndex = 0;

      PriceDisplayMode = PriceDisplayMode.Native;

      // _defaultBackColor is captured only here, after the lists are bound. A selection change
      // fired earlier would have assigned its still-empty value, and the Gainsboro set on this
      // line overrides that.
      BackColor = Color.Gainsboro;
      _defaultBackColor = BackColor;
    }

    #region Quantity property
    public uint Quantity
    {
      get
      {
        return _quantity;
      }
      set
      {
        // Writing txtQty triggers txtQty_TextChanged, which decides validity. A value of 0 shows
        // "0" but is marked invalid and red, because only positive quantities are accepted there.
        _quantity = value;
        txtQty.Text = _quantity.ToString(CultureInfo.InvariantCulture);
      }
    }
    private uint _quantity;
    #endregion


    private void btnSell_Click(object sender, EventArgs e)
    {
      PlaceOrder(Side.Sell);
    }

    private void btnBuy_Click(object sender, EventArgs e)
    {
      PlaceOrder(Side.Buy);
    }

    private void PlaceOrder(Side side)
    {
      // This uses the last successfully parsed _price. While the box text is invalid,
      // CheckElements keeps Buy and Sell disabled, so a click cannot reach this code with text
      // that failed to parse.
      Price price = Price;

      if(!price.IsValid)
      {
        return;
      }

      // The lists are bound to plain enum arrays with no ValueMember, so SelectedItem and
      // SelectedValue both yield the enum value itself.
      OrderType orderType = (OrderType)cmbOrderType.SelectedItem;
      TimeInForce timeInForce = (TimeInForce)cmbTIF.SelectedValue;

      switch(orderType)
      {
        case OrderType.Limit:
        {
          // Across the cases, the first price argument takes the box price for Limit, StopLimit
          // and StopOrBetter. The second takes the stop price for Stop and StopLimit and the
          // trigger for StopOrBetter. Unused slots get default values.
          SelectedInstrument.NewOrder(new Order(SelectedInstrument, cmbAccount.SelectedAccount, side, orderType, _quantity, OrderSource.Manual, null, Price, default(Price), default(DateTime), timeInForce, 0));
          break;
        }
        case OrderType.Market:
        {
          // A market order carries no price, yet the price box must still hold a valid price
          // because of the check above.
          SelectedInstrument.NewOrder(new Order(SelectedInstrument, cmbAccount.SelectedAccount, side, orderType, _quantity, OrderSource.Manual, null, default(Price), default(Price), default(DateTime), timeInForce, 0));
          break;
        }
        case OrderType.Stop:
        {
          SelectedInstrument.NewOrder(new Order(SelectedInstrument, cmbAccount.SelectedAccount, side, orderType, _quantity, OrderSource.Manual, null, default(Price), Price, default(DateTime), timeInForce, 0));
          break;
        }
        case OrderType.StopLimit:
        {
          // The price is both the stop and the limit.
          SelectedInstrument.NewOrder(new Order(SelectedInstrument, cmbAccount.SelectedAccount, side, orderType, _quantity, OrderSource.Manual, null, Price, Price, default(DateTime), timeInForce, 0));
          break;
        }
        case OrderType.StopOrBetter:
        {
          // The trigger box is not checked as the user types, and it is parsed without the nearest
          // rounding used for the price box. A bad trigger therefore shows up only here, as a
          // message box, and no order is sent.
          Price triggerPrice = SelectedInstrument.GetPrice(txtStopTrigger.Text);
          if(!triggerPrice.IsValid)
          {
            MessageBox.Show(this, "Stop trigger is an invalid price", "Stop trigger invalid", MessageBoxButtons.OK, MessageBoxIcon.Error);
            return;
          }
          SelectedInstrument.NewOrder(new Order(SelectedInstrument, cmbAccount.SelectedAccount, side, orderType, _quantity, OrderSource.Manual, null, Price, triggerPrice, default(DateTime), timeInForce, 0));
          break;
        }
        case OrderType.ManualFill:
        {
          // ManualFill records a fill on the instrument directly, using the box price, the
          // quantity, the side and the account, instead of creating an Order.
          SelectedInstrument.AddManualFill(Price, _quantity, side, cmbAccount.SelectedAccount);
          break;
        }
        default:
        {
          // Any order type in the list that the cases above do not handle throws here.
          throw new InvalidOperationException("Unexpected order type");
        }
      }
    }

    public void HideGreeksCheckBox()
    {
      chkGreeks.Visible = false;
    }

    private void btnQtyUp_Click(object sender, EventArgs e)
    {
      ++Quantity;
    }

    private void btnQtyDown_Click(object sender, EventArgs e)
    {
      // The guard stops the unsigned quantity from wrapping below zero. Stepping down to 0 still
      // shows "0", which txtQty_TextChanged marks invalid.
      if(_quantity > 0)
      {
        --Quantity;
      }
    }

    private void btnPriceUp_Click(object sender, EventArgs e)
    {
      if(!Price.IsValid)
      {
        return;
      }

      // The Price setter writes the new text, and its text handler parses it again. The explicit
      // CheckPrice call then validates once more, even when the setter skipped an equal value.
      Price += 1;
      CheckPrice();
    }

    private void btnPriceDown_Click(object sender, EventArgs e)
    {
      if(!Price.IsValid)
      {
        return;
      }

      Price -= 1;
      CheckPrice();
    }

    private void txtQty_TextChanged(object sender, EventArgs e)
    {
      // An empty box counts as invalid but stays uncoloured, while text that does not parse or is
      // zero turns red. In both invalid cases _quantity keeps the last valid value. For example,
      // "12" then "0" leaves _quantity at 12 with a red box.
      uint newQuantity = 0U;
      if(String.IsNullOrEmpty(txtQty.Text))
      {
        _validQty = false;

        txtQty.BackColor = Color.White;
        txtQty.ForeColor = Color.Black;
      }
      else if(UInt32.TryParse(txtQty.Text, out newQuantity) && newQuantity > 0)
      {
        _validQty = true;
        _quantity = newQuantity;

        txtQty.BackColor = Color.White;
        txtQty.ForeColor = Color.Black;
      }
      else
      {
        _validQty = false;

        txtQty.BackColor = Color.Red;
        txtQty.ForeColor = Color.White;
      }

      CheckElements();
    }
    /// <summary>
    /// This starts false, so Buy and Sell stay disabled until a positive quantity is typed or
    /// assigned.
    /// </summary>
    private bool _validQty;

    private void txtPrice_TextChanged(object sender, EventArgs e)
    {
      // In the designer no instrument exists to parse against.
      if(DesignMode)
      {
        return;
      }

      CheckPrice();
    }

    private void CheckPrice()
    {
      string priceText = txtPrice.Text;

      if(String.IsNullOrEmpty(priceText) || SelectedInstrument == null)
      {
        _validPrice = false;

        txtPrice.BackColor = Color.White;
        txtPrice.ForeColor = Color.Black;
      }
      else
      {
        // Text that falls between valid prices is rounded to the nearest one rather than rejected.
        // The rounded value is stored in _price, but the box text is not rewritten.
        Price price = SelectedInstrument.GetPrice(priceText, RoundingOption.Nearest);
        if(price.IsValid)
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
    /// <summary>
    /// This is set only by CheckPrice and becomes false whenever the text is empty, unparseable or
    /// has no instrument to parse against.
    /// </summary>
    private bool _validPrice;

    /// <summary>
    /// Colour and Enabled change together, and only on a transition, giving blue Buy and indian-red
    /// Sell when enabled and the system control colour when disabled.
    /// </summary>
    private void CheckElements()
    {
      if(_validQty && _validPrice && SelectedInstrument != null)
      {
        if(!btnBuy.Enabled)
        {
          btnBuy.BackColor = Color.Blue;
          btnBuy.Enabled = true;
        }

        if(!btnSell.Enabled)
        {
          btnSell.BackColor = Color.IndianRed;
          btnSell.Enabled = true;
        }
      }
      else
      {
        if(btnBuy.Enabled)
        {
          btnBuy.BackColor = SystemColors.Control;
          btnBuy.Enabled = false;
        }

        if(btnSell.Enabled)
        {
          btnSell.BackColor = SystemColors.Control;
          btnSell.Enabled = false;
        }
      }
    }

    private void rbtnDecimal_CheckedChanged(object sender, EventArgs e)
    {
      if(rbtnDecimal.Checked)
      {
        // Both radio handlers act only for the button being checked, so unchecking the other one
        // in the pair does not set the mode a second time.
        PriceDisplayMode = PriceDisplayMode.Decimal;
      }
    }

    private void rbtnNative_CheckedChanged(object sender, EventArgs e)
    {
      if(rbtnNative.Checked)
      {
        PriceDisplayMode = PriceDisplayMode.Native;
      }
    }

    private void chkGreeks_CheckedChanged(object sender, EventArgs e)
    {
      lblPriceModel.Visible = chkGreeks.Checked;
      cmbPriceModel.Visible = chkGreeks.Checked;
      lblRate.Visible = chkGreeks.Checked;
      txtRate.Visible = chkGreeks.Checked;

      // The model handler is called directly so that GreekModel follows the checkbox: unchecking
      // sets it to null, and checking takes the item currently shown in cmbPriceModel.
      cmbPriceModel_SelectedIndexChanged(null, null);
    }

    public void ShowGreeks()
    {
      // CheckedChanged, and with it the visibility and GreekModel updates, fires only if the box
      // was not already checked.
      chkGreeks.Checked = true;
    }

    public void HideGreeks()
    {
      chkGreeks.Checked = false;
    }

    private void cmbPriceModel_SelectedIndexChanged(object sender, EventArgs e)
    {
      // The combo is bound to the GreekModel values, so its selected item unboxes to the nullable
      // enum.
      GreekModel? model = chkGreeks.Checked ? (GreekModel?)cmbPriceModel.SelectedItem : (GreekModel?)null;

      GreekModel = model;
    }


    private void txtRate_TextChanged(object sender, EventArgs e)
    {
      double value;
      // The invariant culture means a dot is always the decimal separator, which matches how
      // SelectedInstrument formats the instrument's rate into this box. Text that fails to parse
      // becomes NaN, so listeners receive no usable rate.
      if (double.TryParse(txtRate.Text, NumberStyles.Float, CultureInfo.InvariantCulture, out value))
      {
        txtRate.ForeColor = Color.Black;
        txtRate.BackColor = Color.White;
      }
      else
      {
        txtRate.ForeColor = Color.White;
        txtRate.BackColor = Color.Red;
        value = double.NaN;
      }

      Rate = value;
    }


    #region SelectedAccountChanged event
    /// <summary>
    /// Raised after the <see cref="SelectedAccount"/> property has changed
    /// </summary>
    public event EventHandler SelectedAccountChanged;
    /// <summary>
    /// Raises the <see cref="SelectedAccountChanged"/> event.
    /// </summary>
    /// <param name="e">The event instance containing the event data.</param>
    private void OnSelectedAccountChanged(EventArgs e)
    {
      var handler = SelectedAccountChanged;
      if (handler != null)
      {
        handler(this, e);
      }
    }
    #endregion


    private void cmbAccount_SelectionChangeCommitted(object sender, EventArgs e)
    {
      // Only selections the user commits raise the event here. Assignments through SelectedAccount
      // raise it from that setter instead.
      OnSelectedAccountChanged(e);
    }

    /// <summary>
    /// Store the default back color so that it's only resolved once
    /// </summary>
    private readonly Color _defaultBackColor;
    
    private void cmbOrderType_SelectedIndexChanged(object sender, EventArgs e)
    {
      // ManualFill darkens the whole control as a cue that no real order will be sent. Every other
      // type restores the colour captured in the constructor.
      if((OrderType)cmbOrderType.SelectedItem == OrderType.ManualFill)
      {
        BackColor = Color.DarkGray;
      }
      else
      {
        BackColor = _defaultBackColor;
      }
    }

    private void btnManglePriceDown_Click(object sender, EventArgs e)
    {
      // The exponent buttons only raise events; any change to the price exponent is left to the
      // handlers.
      OnPriceExponentDecremented(e);
    }

    private void btnManglePriceUp_Click(object sender, EventArgs e)
    {
      OnPriceExponentIncremented(e);
    }
  }
}
