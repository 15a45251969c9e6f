/*
 * Holds one instrument with an editable volatility as a row that can be bound to a display,
 * raising PropertyChanged whenever the volatility is set to a different value. Description is
 * copied once from the instrument at construction and is not refreshed afterwards.
 */
#region Using Directives

using System.ComponentModel;

using BRINENOR.CALRAREN;

#endregion

namespace BRINENOR.GK3.Forms
{
    public class VolatilityDataItem : INotifyPropertyChanged
    {
        public const string VolatilityPropertyName = "Volatility";

        private double _Volatility;

        public IInstrument Instrument { get; private set; }
        public string Description { get; private set; }

        public VolatilityDataItem(IInstrument instrument, double volatility)
        {
            this.Instrument = instrument;
            this.Volatility = volatility;
            // The instrument must be non-null here. No listener can exist yet, so the assignment
            // above raises nothing.
            this.Description = this.Instrument.ShortDescription;
        }

        public double Volatility
        {
            get
            { return _Volatility; }
            set
            {
                // Uses exact comparison, so NaN never equals itself and setting NaN always raises
                // the event.
                if (_Volatility == value)
                    return;

                _Volatility = value;
                OnPropertyChanged(VolatilityPropertyName);
            }
        }

        private void OnPropertyChanged(string propertyName)
        {
            // Reads the event into a local so a subscriber removed between the null check and the
            // call cannot cause a null invocation.
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler == null)
                return;

            handler(this, new PropertyChangedEventArgs(propertyName));
        }

        public event PropertyChangedEventHandler PropertyChanged;
    }
}
