/*
 * A NumericUpDown that holds a Price tied to an instrument instead of a decimal, keeping its own
 * current value, minimum and maximum and routing typing, spinning and display through them. Typed
 * text is parsed by ParseEditText, clamped by Constrain and stored through the Value setter, which
 * raises ValueChanged and then calls UpdateEditText to rewrite the text in Native or Decimal form.
 * The instrument is held through a lease, and changing it clears the bounds and re-prices the
 * current value. Non-public NumericUpDown acceleration methods and its initializing field are
 * reached by compiled expressions and field exposure, and act as no-ops when the base class lacks
 * them.
 */
using System;
using System.ComponentModel;
using System.Globalization;
using System.Linq.Expressions;
using System.Reflection;
using System.Windows.Forms;
using System.Windows.Forms.VisualStyles;
using BRINENOR.GK3.Enumeration;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.CALRAREN.Leasing;
namespace BRINENOR.GK3.Controls
{
	[DefaultProperty("Value")]
	[DefaultEvent("ValueChanged")]
	[DefaultBindingProperty("Value")]
	public sealed class PriceUpDown : NumericUpDown, IReferenceLessee
	{
		/// <summary>
		/// Compiled once, on first use, into a delegate that calls the base class's non-public
		/// StopAcceleration; the delegate can be null, so callers go through ?.Invoke.
		/// </summary>
		private static readonly Lazy<Action<NumericUpDown>> s_stopAcceleration = new Lazy<Action<NumericUpDown>>(delegate
		{
			ParameterExpression parameterExpression = Expression.Parameter(typeof(NumericUpDown));
			MethodInfo method = typeof(NumericUpDown).GetMethod("StopAcceleration", BindingFlags.Instance | BindingFlags.NonPublic);
			// Mono's NumericUpDown does not accelerate, so there is nothing to call.
			if (method == null)
				return null;
			MethodCallExpression body = Expression.Call(parameterExpression, method);
			return Expression.Lambda<Action<NumericUpDown>>(body, new ParameterExpression[]
			{
				parameterExpression
			}).Compile();
		});
		/// <summary>
		/// Same scheme for SetNextAcceleration, which each spin calls before it steps.
		/// </summary>
		private static readonly Lazy<Action<NumericUpDown>> s_setNextAcceleration = new Lazy<Action<NumericUpDown>>(delegate
		{
			ParameterExpression parameterExpression = Expression.Parameter(typeof(NumericUpDown));
			MethodInfo method = typeof(NumericUpDown).GetMethod("SetNextAcceleration", BindingFlags.Instance | BindingFlags.NonPublic);
			// Mono's NumericUpDown does not accelerate, so there is nothing to call.
			if (method == null)
				return null;
			MethodCallExpression body = Expression.Call(parameterExpression, method);
			return Expression.Lambda<Action<NumericUpDown>>(body, new ParameterExpression[]
			{
				parameterExpression
			}).Compile();
		});
		/// <summary>
		/// Reads the base class's private initializing field; the lazy value may be null when
		/// exposure fails, and the initializing property then reads false.
		/// </summary>
		private static readonly Lazy<TypeHelper.ExposedInstanceField<NumericUpDown, bool>> s_initializing = new Lazy<TypeHelper.ExposedInstanceField<NumericUpDown, bool>>(() => FrameworkInternals.TryExpose(() => TypeHelper.ExposeInstanceField<NumericUpDown, bool>("initializing")));
		/// <summary>
		/// Set by the Value setter so the next UpdateEditText rewrites the text even when the new
		/// value is invalid; UpdateEditText clears it.
		/// </summary>
		private bool _currentValueChanged;
		private PriceDisplayMode _priceDisplayMode;
		private LeasedReference<IInstrument> _currentInstrumentRef;
		private Price _currentValue;
		private Price _minimum;
		private Price _maximum;
		public override string Text
		{
			get
			{
				return base.Text;
			}
			// Assigning text moves Manual mode back to Native, since ParseEditText and
			// GetNumberText handle only Native and Decimal.
			set
			{
				if (this._priceDisplayMode == PriceDisplayMode.Manual)
				{
					this._priceDisplayMode = PriceDisplayMode.Native;
				}
				base.Text = value;
			}
		}
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public IInstrument Instrument
		{
			get
			{
				if (this._currentInstrumentRef == null)
				{
					return null;
				}
				return this._currentInstrumentRef.Reference;
			}
			// Frees the old lease before leasing the new instrument with this control as lessee. A
			// null instrument only drops the lease and leaves value and bounds alone. Otherwise
			// the bounds are cleared, and an invalid current value becomes the instrument's price
			// for 0.0 without raising ValueChanged.
			set
			{
				if (this.Instrument == value)
				{
					return;
				}
				IInstrument instrument = value;
				if (this._currentInstrumentRef != null)
				{
					this._currentInstrumentRef.Free();
				}
				this._currentInstrumentRef = ((instrument != null) ? ((IReferenceTenant)instrument).LeaseStore.Add<IInstrument>(this) : null);
				if (instrument == null)
				{
					return;
				}
				if (this._minimum.IsValid)
				{
					this._minimum = Price.Empty;
				}
				if (this._maximum.IsValid)
				{
					this._maximum = Price.Empty;
				}
				if (!this._currentValue.IsValid)
				{
					this._currentValue = instrument.GetPrice(PriceDecimal.Custom(0.0), RoundingOption.Default);
					return;
				}
				// A valid value is re-priced on the new instrument from its native string or its
				// decimal, matching the display mode, and then stored through Value; any other
				// mode throws.
				Price price;
				switch (this._priceDisplayMode)
				{
				case PriceDisplayMode.Native:
					price = instrument.GetPrice(this._currentValue.String, RoundingOption.Default);
					this.Text = price.String;
					break;
				case PriceDisplayMode.Decimal:
					price = instrument.GetPrice(this._currentValue.Decimal, RoundingOption.Default);
					this.Text = price.Custom.ToString(CultureInfo.CurrentCulture);
					break;
				default:
					throw new InvalidOperationException();
				}
				this.Value = price;
			}
		}
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(false), Bindable(true)]
		public Price Value
		{
			get
			{
				if (base.UserEdit)
				{
					this.ValidateEditText();
				}
				return this._currentValue;
			}
			// Equal values return without raising ValueChanged. A value for another instrument is
			// taken unchecked and moves Instrument with it, and when the current value is invalid
			// the new one is also taken without bound checks.
			set
			{
				if (this._currentValue == value)
				{
					return;
				}
				bool otherInstrument = this._currentValue.Instrument != value.Instrument;
				if (this._currentValue.IsValid)
				{
					if (otherInstrument)
					{
						this._currentValue = value;
						this.Instrument = this._currentValue.Instrument;
					}
					else
					{
						if (this._minimum.IsValid && value < this._minimum)
						{
							throw new ArgumentOutOfRangeException("value", value, "value may not be less than Minimum");
						}
						if (this._maximum.IsValid && value > this._maximum)
						{
							throw new ArgumentOutOfRangeException("value", value, "value may not be greater than Minimum");
						}
						this._currentValue = value;
					}
				}
				else
				{
					this._currentValue = value;
				}
				// ValueChanged fires before the text is rewritten; the flag makes UpdateEditText
				// refresh the text even for an invalid value.
				this.OnValueChanged(EventArgs.Empty);
				this._currentValueChanged = true;
				this.UpdateEditText();
			}
		}
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(false)]
		public Price Minimum
		{
			get
			{
				return this._minimum;
			}
			set
			{
				// A valid minimum must share the current instrument, and an invalid Price removes
				// the bound. A minimum above the current value pulls the value up to it through
				// Value, which raises ValueChanged.
				if (this._minimum == value)
				{
					return;
				}
				if (value.IsValid && value.Instrument != this.Instrument)
				{
					throw new ArgumentException("value must have the same instrument", "value");
				}
				this._minimum = value;
				if (this._currentValue.IsValid && this._minimum.IsValid && this._currentValue < this._minimum)
				{
					this.Value = this._minimum;
				}
			}
		}
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(false)]
		public Price Maximum
		{
			get
			{
				return this._maximum;
			}
			set
			{
				// Mirror of Minimum: a maximum below the current value pulls the value down to it.
				if (this._maximum == value)
				{
					return;
				}
				if (value.IsValid && value.Instrument != this.Instrument)
				{
					throw new ArgumentException("value must have the same instrument", "value");
				}
				this._maximum = value;
				if (this._currentValue.IsValid && this._maximum.IsValid && this._currentValue > this._maximum)
				{
					this.Value = this._maximum;
				}
			}
		}
		[DefaultValue(1)]
		public int Increment
		{
			get
			{
				return (int)base.Increment;
			}
			// Prices step in whole units: the base decimal increment is truncated to int on read,
			// and values below 1 are rejected, so each spin adds or subtracts at least 1.
			set
			{
				if (value < 1)
				{
					throw new ArgumentOutOfRangeException("value", value, "value must be at least 1");
				}
				base.Increment = value;
			}
		}
		/// <summary>
		/// Not supported, hence the <c>NotSupportedException</c> thrown by the getter.
		/// </summary>
		/// <exception cref="T:System.NotSupportedException">
		/// The operation is not supported under any circumstances.
		/// </exception>
		[EditorBrowsable(EditorBrowsableState.Never), Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public new bool Hexadecimal
		{
			get
			{
				throw new NotSupportedException();
			}
		}
		/// <summary>
		/// Not supported, hence the <c>NotSupportedException</c> thrown by the getter.
		/// </summary>
		/// <exception cref="T:System.NotSupportedException">
		/// The operation is not supported under any circumstances.
		/// </exception>
		[EditorBrowsable(EditorBrowsableState.Never), Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public new bool ThousandsSeparator
		{
			get
			{
				throw new NotSupportedException();
			}
		}
		/// <summary>
		/// Not supported, hence the <c>NotSupportedException</c> thrown by the getter.
		/// </summary>
		/// <exception cref="T:System.NotSupportedException">
		/// The operation is not supported under any circumstances.
		/// </exception>
		[EditorBrowsable(EditorBrowsableState.Never), Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public new int DecimalPlaces
		{
			get
			{
				throw new NotSupportedException();
			}
		}
		/// <summary>
		/// Passes typed keys straight to KeyPress handlers, skipping NumericUpDown's own key
		/// filtering, so characters beyond digits and separators can reach the text box.
		/// </summary>
		protected override void OnTextBoxKeyPress(object source, KeyPressEventArgs e)
		{
			base.OnKeyPress(e);
		}
		/// <summary>
		/// Turns the edit text into a Price on the current instrument and stores it clamped into
		/// range. Empty text, no instrument, or decimal text that won't parse leave the value
		/// unchanged. UserEdit is cleared in every case, even when GetPrice or the Value setter
		/// throws, so a bad entry is not parsed again on each Value read.
		/// </summary>
		private void ParseEditText()
		{
			try
			{
				if (string.IsNullOrEmpty(this.Text) || this.Instrument == null)
				{
					return;
				}
				switch (this._priceDisplayMode)
				{
				case PriceDisplayMode.Decimal:
				{
					double parsed;
					// Parsed with the current culture, the same culture GetNumberText writes
					// decimal text in.
					if (!double.TryParse(this.Text, out parsed))
					{
						return;
					}
					PriceDecimal value = PriceDecimal.Custom(parsed);
					this.Value = this.Constrain(this.Instrument.GetPrice(value, RoundingOption.Default));
					break;
				}
				case PriceDisplayMode.Native:
					this.Value = this.Constrain(this.Instrument.GetPrice(this.Text, RoundingOption.Default));
					break;
				}
			}
			finally
			{
				base.UserEdit = false;
			}
		}
		/// <summary>
		/// Pending typed text is committed first so the step starts from it. A step that gives an
		/// invalid price or crosses a bound is refused and acceleration stops, so the value halts
		/// short of the edge instead of clamping; e.g. with maximum 105, value 104 and Increment 2,
		/// 106 is refused and 104 stays.
		/// </summary>
		public override void UpButton()
		{
			this.SetNextAcceleration();
			if (base.UserEdit)
			{
				this.ParseEditText();
			}
			if (!this._currentValue.IsValid)
			{
				return;
			}
			Price price = this._currentValue + (int)base.Increment;
			if (price.IsValid && (!this._minimum.IsValid || price >= this._minimum) && (!this._maximum.IsValid || price <= this._maximum))
			{
				this.Value = price;
				return;
			}
			this.StopAcceleration();
		}
		/// <summary>
		/// Mirror of UpButton, subtracting Increment.
		/// </summary>
		public override void DownButton()
		{
			this.SetNextAcceleration();
			if (base.UserEdit)
			{
				this.ParseEditText();
			}
			if (!this._currentValue.IsValid)
			{
				return;
			}
			Price price = this._currentValue - (int)base.Increment;
			if (price.IsValid && (!this._minimum.IsValid || price >= this._minimum) && (!this._maximum.IsValid || price <= this._maximum))
			{
				this.Value = price;
				return;
			}
			this.StopAcceleration();
		}
		/// <summary>
		/// Gives "name [type]" when the control is sited, else only the full type name.
		/// </summary>
		public override string ToString()
		{
			ISite site = base.Site;
			return string.Format((site != null) ? "{0} [{1}]" : "{1}", (site != null) ? site.Name : null, base.GetType().FullName);
		}
		/// <summary>
		/// Skipped while the base class is initializing. Otherwise it commits pending typed text,
		/// then rewrites the text unless the value is invalid and unchanged, which leaves the
		/// user's text in place. ChangingText tells the base class that this text change is not a
		/// user edit.
		/// </summary>
		protected override void UpdateEditText()
		{
			if (this.initializing)
			{
				return;
			}
			if (base.UserEdit)
			{
				this.ParseEditText();
			}
			if (!this._currentValueChanged && !this._currentValue.IsValid)
			{
				return;
			}
			this._currentValueChanged = false;
			base.ChangingText = true;
			this.Text = this.GetNumberText(this._currentValue);
		}
		/// <summary>
		/// Clamps a valid price into the range set by whichever bounds are valid; e.g. minimum 10
		/// turns 8 into 10. Invalid prices pass through unchanged.
		/// </summary>
		private Price Constrain(Price value)
		{
			if (value.IsValid && this._minimum.IsValid && value < this._minimum)
			{
				return this._minimum;
			}
			if (value.IsValid && this._maximum.IsValid && value > this._maximum)
			{
				return this._maximum;
			}
			return value;
		}
		/// <summary>
		/// Formats the stored current value as its native string or as its decimal in the current
		/// culture; other modes throw.
		/// </summary>
		private string GetNumberText(Price value)
		{
			switch (this._priceDisplayMode)
			{
			case PriceDisplayMode.Native:
				return this._currentValue.String;
			case PriceDisplayMode.Decimal:
				return this._currentValue.Decimal.ToString(CultureInfo.CurrentCulture);
			default:
				throw new InvalidOperationException();
			}
		}
		/// <summary>
		/// Commits the typed text, then redraws it in formatted form; the Value getter calls this
		/// while an edit is pending.
		/// </summary>
		protected override void ValidateEditText()
		{
			this.ParseEditText();
			this.UpdateEditText();
		}
		[DefaultValue(PriceDisplayMode.Native)]
		public PriceDisplayMode PriceDisplayMode
		{
			get
			{
				return this._priceDisplayMode;
			}
			// Only Native and Decimal are accepted; switching redraws the current value in the new
			// form.
			set
			{
				if (this._priceDisplayMode == value)
				{
					return;
				}
				switch (value)
				{
				case PriceDisplayMode.Native:
				case PriceDisplayMode.Decimal:
					this._priceDisplayMode = value;
					this.UpdateEditText();
					return;
				default:
					throw new ArgumentOutOfRangeException("value");
				}
			}
		}
		private void StopAcceleration()
		{
			PriceUpDown.s_stopAcceleration.Value?.Invoke(this);
		}
		private void SetNextAcceleration()
		{
			PriceUpDown.s_setNextAcceleration.Value?.Invoke(this);
		}
		private bool initializing
		{
			get
			{
				// Mono's NumericUpDown keeps no such flag; there it is never initializing.
				return PriceUpDown.s_initializing.Value != null && PriceUpDown.s_initializing.Value[this];
			}
		}
		/// <summary>
		/// Accepts only a lease held by this control, then clears Instrument, which frees that
		/// lease and leaves value and bounds as they were.
		/// </summary>
		void IReferenceLessee.Free(LeasedReference leasedRef)
		{
			if (leasedRef.Lessee != this)
			{
				throw new ArgumentException("leasedRef is not owned by this object", "leasedRef");
			}
			this.Instrument = null;
		}
		ILeaseRoot IReferenceLessee.GetLeaseRoot(LeasedReference leasedRef)
		{
			return null;
		}
	}
}
