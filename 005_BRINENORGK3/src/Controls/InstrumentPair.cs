/*
 * Pairs an instrument with an integer index and reports changes to bound listeners through
 * INotifyPropertyChanged. The display name comes only from the index. Assigning an instrument
 * caches its short description as InstrumentName before raising the change event.
 */
using System;
using System.ComponentModel;
using System.Security;
using BRINENOR.CALRAREN;

namespace BRINENOR.GK3.Controls
{
    /// <summary>
    /// Class representing a paired instrument object and whether it's the
    ///     primary instrument or a reference/scaler instrument.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    public class InstrumentPair : INotifyPropertyChanged
    {
        #region PropertyChanged Declarations
        public const string NamePropertyName = "Name";
        public const string InstrumentPropertyName = "Instrument";
        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// Copying the handler to a local first means a subscriber removed after the null check
        /// cannot cause a null invocation.
        /// </summary>
        private void OnPropertyChanged(string propertyName)
        {
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }
        #endregion PropertyChanged Declarations

        /// <summary>
        /// Index of the instrument 
        ///     (0 = primary, >0 is a custom index and denote a reference)
        /// </summary>
        public int Index;

        #region Private Fields
        private string _name;
        private IInstrument _instrument;
        #endregion Private Fields
        #region Public Methods
        public InstrumentPair(IInstrument instrument, int index)
        {
            // No handler can be attached yet, so assigning Instrument here only fills
            // InstrumentName and raises nothing.
            Index = index;
            Instrument = instrument;
        }
        #endregion Public Methods

        #region Public Properties
        /// <summary>
        /// Name of the instrument object
        /// </summary>
        public string Name
        {
            get
            {
                // The name comes from Index alone, for example 0 gives "Primary" and 3 gives
                // "Reference 3". Any nonzero index, including a negative one, takes the reference
                // form.
                if (Index == 0)
                {
                    return "Primary";
                }
                return "Reference " + Index;
            }
            private set
            {
                if (_name == value)
                {
                    return;
                }
                _name = value;
                OnPropertyChanged(NamePropertyName);
            }
        }

        /// <summary>
        /// The instrument object
        /// </summary>
        public IInstrument Instrument
        {
            get
            {
                return _instrument;
            }
            set
            {
                // Interface types cannot overload ==, so this is a reference comparison, and
                // reassigning the same object raises no event.
                if (_instrument == value)
                {
                    return;
                }
                _instrument = value;
                // The value must be non-null because its ShortDescription is read here.
                // InstrumentName keeps the text from this moment and raises no notification of its
                // own.
                InstrumentName = _instrument.ShortDescription;
                OnPropertyChanged(InstrumentPropertyName);
            }
        }

        public string InstrumentName { get; private set; }
        #endregion Public Properties
    }
}
