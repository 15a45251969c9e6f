/*
 * Wraps one instrument as a picker row by copying its description, source, type, call/put and
 * underlying into properties, and refreshes them whenever the instrument's discovery state
 * changes. Setting Instrument moves the DiscoveryStateChanged subscription from the old instrument
 * to the new one, then refreshes. A refresh raised by that event also asks the owning picker to
 * re-run its filter. Disposing the item, either directly or when the owner is disposed, clears the
 * instrument, which unsubscribes and resets the properties.
 */
using System;

using BRINENOR.CALRAREN;
using CALRARENEnumeration = BRINENOR.CALRAREN.Enumeration;

namespace BRINENOR.GK3.Controls
{
	public class InstrumentPickerDataItem:
		IDisposable
	{
		// fields
		private IInstrument _instrument;
		private InstrumentPicker _owner;

		// constants
		public const string DescriptionPropertyName = @"Description";
		public const string SourcePropertyName = @"Source";
		public const string InstrumentPropertyName = @"Instrument";
		public const string TypePropertyName = @"Type";
		public const string CallPutPropertyName = @"CallPut";
		public const string UnderlyingPropertyName = @"Underlying";

		// properties - public
		public string Description
		{
			get;

			private set;
		}

		public string Source
		{
			get;

			private set;
		}

		public IInstrument Instrument
		{
			get
			{
				return _instrument;
			}

			private set
			{
				// Unsubscribing first stops a replaced or cleared instrument from calling back
				// into this item.
				if (_instrument != null)
				{
					_instrument.DiscoveryStateChanged -= instrument_DiscoveryStateChanged;
				}

				_instrument = value;

				if (_instrument != null)
				{
					_instrument.DiscoveryStateChanged += instrument_DiscoveryStateChanged;
				}

				UpdateInstrumentProperties();
			}
		}

		public CALRARENEnumeration.InstrumentType Type
		{
			get;

			private set;
		}

		public CALRARENEnumeration.CallPut CallPut
		{
			get;

			private set;
		}

		public IInstrument Underlying
		{
			get;

			private set;
		}

		// methods - public

		public InstrumentPickerDataItem(InstrumentPicker owner, IInstrument instrument)
		{
			_owner = owner;
			Instrument = instrument;


			// The owner is dereferenced here, so a null owner throws, and the item's teardown
			// follows the picker's.
			_owner.Disposed += _owner_Disposed;
		}

		public void Dispose()
		{
			Instrument = null;
		}

		// private event handlers

		private void _owner_Disposed(object sender, EventArgs e)
		{
			Dispose();
		}

		private void instrument_DiscoveryStateChanged(object sender, EventArgs e)
		{
			UpdateInstrumentProperties();

			if (_owner != null)
			{
				_owner.UpdateFilter();
			}
		}


		public void UpdateInstrumentProperties()
		{
			// A cleared item shows null text and Unknown enum values.
			if (_instrument == null)
			{
				Description = null;
				Source = null;
				Type = CALRARENEnumeration.InstrumentType.Unknown;
				CallPut = CALRARENEnumeration.CallPut.Unknown;
				Underlying = null;
				return;
			}

			Description = _instrument.ShortDescription;
			Source = _instrument.Source;
			Type = _instrument.Type;
			CallPut = _instrument.CallPut;

			IInstrumentGreek instrumentGreek = (_instrument as IInstrumentGreek);
			// An instrument that is not a greek, or a greek without an underlying, is treated as
			// its own underlying, so Underlying is null only when there is no instrument.
			if (instrumentGreek == null || instrumentGreek.Underlying == null)
			{
				Underlying = _instrument;
			}
			else
			{
				Underlying = instrumentGreek.Underlying;
			}
		}
	}
}
