/*
 * Builds a printable option sheet: a hidden grid with one row per underlying price and one column
 * per strike, each cell made from an OptionSheetDataItem priced from that strike's call, or its
 * put when no call matches. Choosing an instrument sets _underlying, may reset the strike range
 * from the listed strikes, and refills the editable volatility list, which the skew button
 * reshapes around the chosen instrument. Preview and Print both run ValidateInputs,
 * CreateDataItems, CreatePrintableDataGridView and InitializePrintProvider in that order, because
 * each step reads the fields or DataItems the one before it filled. The parsed strike and price
 * fields are shared by all of these steps.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Printing.DataGridViewPrint;
using BRINENOR.GK3.Controls;
using BRINENOR.CALRAREN;

namespace BRINENOR.GK3.Forms
{
    partial class OptionsSheetForm : Form
    {
        /// <summary>
        /// Width in pixels of the row headers on the hidden print grid.
        /// </summary>
        private const Int32 RowHeaderWidth = 100;
        /// <summary>
        /// CreateDataItems refuses more price rows than this, and the user is asked to widen the
        /// intervals.
        /// </summary>
        private const Int32 RowThreshold = 1000;
        /// <summary>
        /// Cap on strike columns, used both for the print sheet and for the number of strikes the
        /// volatility list walks.
        /// </summary>
        private const Int32 ColThreshold = 1000;

        /// <summary>
        /// Instrument whose options fill the sheet. It stays null until the picker yields an
        /// instrument, and Preview and Print refuse to run while it is null.
        /// </summary>
        private CALRAREN.IInstrument _underlying;
        private Boolean _showCalls = true;
        private Boolean _showPuts = true;
        private Double _strikeStart;
        private Double _strikeEnd;
        private Double _strikeInterval;
        private Double _priceStart;
        private Double _priceEnd;
        private Double _priceInterval;
        private Int32 _rowCount;
        private Int32 _colCount;
        /// <summary>
        /// Skew centre, set both by the picker and by clicking a Description cell in the volatility
        /// grid.
        /// </summary>
        private CALRAREN.IInstrument _selectedInstrument;

        /// <summary>
        /// Indexed [price row, strike column], matching the print grid minus its leading Price
        /// column.
        /// </summary>
        private OptionSheetDataItem[,] DataItems;
        /// <summary>
        /// Volatilities here are held as percentages, for example 25 for an implied volatility of
        /// 0.25, and CreateDataItems divides them by 100 again.
        /// </summary>
        private BindingList<VolatilityDataItem> VolatilityDataItems = new BindingList<VolatilityDataItem>();

        #region Constructor
        public OptionsSheetForm()
        {
            //initialize everything
            InitializeComponent();

            //hook up any required events
            instrumentPicker.SelectedInstrumentChanged += InstrumentPicker_InstrumentChanged;

            //Set the data source
            dgvVols.DataSource = VolatilityDataItems;
        }
        #endregion

        #region PrintDatagrid Config
        /// <summary>
        /// Builds a new PrintDocument on every call, so no page settings carry over from an earlier
        /// preview or print. The document name reads _underlying, so callers must have checked it
        /// for null first.
        /// </summary>
        private void InitializePrintProvider()
        {
            printDocument = new System.Drawing.Printing.PrintDocument();
            printDocument.DefaultPageSettings.Margins = new System.Drawing.Printing.Margins(40, 40, 40, 40);
            printDocument.DocumentName = "Options for " + _underlying.ShortDescription;

            // Hands the document, the hidden grid, a title block carrying the document name, and
            // header and footer blocks to the printing library.
            IPrintingDataGridViewProvider provider = PrintingDataGridViewProvider.Create(
                printDocument, DataGridView, true, true, true,
                new TitlePrintBlock { ForeColor = Color.Black, Title = printDocument.DocumentName },
                new OptionSheetDataItem.HeaderPrintBlock(),
                new OptionSheetDataItem.FooterPrintBlock() );

            //Set the page settings for landscape or portrait
            System.Drawing.Printing.PageSettings settings = printDocument.DefaultPageSettings;
            // Orientation comes from the radio buttons at the moment of printing, and the settings
            // are assigned back to DefaultPageSettings in both branches.
            if (rbLandscape.Checked)
            {
                settings.Landscape = true;
                printDocument.DefaultPageSettings = settings;
            }
            else
            {
                settings.Landscape = false;
                printDocument.DefaultPageSettings = settings;
            }
        }
        #endregion

        #region Events
        private void btnPreview_Click(Object sender, EventArgs e)
        {
            // ValidateInputs also loads the strike, price and call/put fields that CreateDataItems
            // depends on, so it must run first.
            if (!ValidateInputs()) return;
            if (_underlying == null)
            {
                MessageBox.Show(this, "The selected Instrument does not have an underlying", "Underlying not found", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }
            // CreateDataItems returns false only when the row or column count is over its
            // threshold.
            if (!CreateDataItems())
            {
                MessageBox.Show(this, "You've created too large of an options sheet. Please change the intervals", "Interval Too Small", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }
            // The grid has to be filled before the print provider is created from it.
            CreatePrintableDataGridView();

            InitializePrintProvider();
            // The dialog is given the document just built, not the one the designer created.
            printPreviewDialog.Document = printDocument;
            printPreviewDialog.ShowDialog(this);
        }

        private void btnPrint_Click(Object sender, EventArgs e)
        {
            if (!ValidateInputs()) return;
            if (_underlying == null)
            {
                MessageBox.Show(this, "The selected Instrument does not have an underlying", "Underlying not found", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }
            if (!CreateDataItems())
            {
                MessageBox.Show(this, "You've created too large of an options sheet. Please change the intervals", "Interval Too Small", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }
            CreatePrintableDataGridView();

            InitializePrintProvider();
            printDialog.Document = printDocument;
            // Printing happens only when the user confirms the dialog.
            if (printDialog.ShowDialog(this) == System.Windows.Forms.DialogResult.OK)
            {
                printDocument.Print();
            }
        }

        private void InstrumentPicker_InstrumentChanged(Object sender, EventArgs e)
        {
            // Kept so the code can tell whether the underlying changed and the strike range needs
            // rebuilding.
            CALRAREN.IInstrument oldUnderlying = _underlying;
            CALRAREN.IInstrument inst = instrumentPicker.SelectedInstrument;
            _selectedInstrument = inst;

            // On a null selection the previous underlying stays in place.
            if (inst == null) return;

            switch (inst.Type)
            {
                case CALRAREN.Enumeration.InstrumentType.Option:
                    CALRAREN.IInstrumentGreek greekInst = inst as CALRAREN.IInstrumentGreek;
                    // An option is swapped for its Underlying when it exposes IInstrumentGreek;
                    // any other type is used as the underlying itself.
                    _underlying = greekInst != null ? greekInst.Underlying : inst;
                    break;
                case CALRAREN.Enumeration.InstrumentType.Spread:
                default:
                    _underlying = inst; //User shouldn't select these types.
                    break;
            }

            // This is a reference comparison, so picking a different option on the same underlying
            // keeps whatever strike range the user typed.
            Boolean newUnderlying = oldUnderlying != _underlying;

            //If the underlying changes then we want to change the range
            if (newUnderlying)
            {
                List<CALRAREN.IInstrumentGreek> greekInsts = null;
                // Consume hands over the shared instrument view, and the IInstrumentGreek entries
                // are copied out of it into a list.
                Program.Instruments.Consume(view => greekInsts = view.OfType<CALRAREN.IInstrumentGreek>().ToList());
                // With no option on this underlying the strike boxes go back to "0" and the
                // volatility list is emptied, and the method returns before
                // CreateVolatilityDataGridView.
                if (greekInsts.All(x => x.Underlying != _underlying) )
                {
                    txtStrikeEnd.Text = "0";
                    txtStrikeStart.Text = "0";
                    txtStrikeInterval.Text = "0";
                    btnSkew.Text = "Skew from: " + inst.Strike + " " + inst.CallPut;
                    VolatilityDataItems.Clear();
                    return;
                }

                // Strikes are scanned for min and max, then for the next strike above min. For
                // example, strikes 110, 100 and 105 in any order give start 100, end 110 and
                // interval 105 - 100 = 5.
                Double min = UInt32.MaxValue;
                Double interval = UInt32.MaxValue;
                Double max = 0.0;
                var strikes = greekInsts.Where(x=>x.Underlying == _underlying && x.Strike.HasValue).ToList();

                foreach (CALRAREN.IInstrumentGreek i in strikes)
                {
                    if (i.Strike > max && i.Strike.HasValue) max = i.Strike.Value;
                    if (i.Strike < min && i.Strike.HasValue) min = i.Strike.Value;
                }
                foreach (CALRAREN.IInstrumentGreek i in strikes)
                {
                    // If only one strike is listed, interval keeps UInt32.MaxValue and the
                    // interval box shows that value minus min.
                    if (i.Strike < interval && i.Strike > min && i.Strike.HasValue) interval = i.Strike.Value;
                }
                txtStrikeStart.Text = min.ToString();
                txtStrikeEnd.Text = max.ToString();
                txtStrikeInterval.Text = (interval - min).ToString();
                
            }

            // Runs for both a new and an unchanged underlying, reading whatever the strike boxes
            // now hold.
            CreateVolatilityDataGridView();

            btnSkew.Text = "Skew from: " + inst.Strike + " " + inst.CallPut;
        }

        /// <summary>
        /// The grid is hidden on the form and exists only as the source for printing. It is cleared
        /// first so that a second preview does not stack new columns on old ones.
        /// </summary>
        private void CreatePrintableDataGridView()
        {
            DataGridView.Columns.Clear();
            DataGridView.Rows.Clear();
            DataGridView.AutoGenerateColumns = false; //we set the columns ourselves
            DataGridView.RowHeadersWidth = RowHeaderWidth;

            // Columns must exist before FillRows adds its value arrays.
            CreateColumns();
            FillRows();
        }

        /// <summary>
        /// Rebuilds the volatility list from each instrument's current implied volatility, which
        /// throws away any manual edits. It returns false, leaving the list empty, when a strike
        /// box does not parse, the interval is zero or start is not below end.
        /// </summary>
        private Boolean CreateVolatilityDataGridView()
        {
            VolatilityDataItems.Clear();
            if (!Double.TryParse(txtStrikeStart.Text, out _strikeStart) || !Double.TryParse(txtStrikeEnd.Text, out _strikeEnd) || !Double.TryParse(txtStrikeInterval.Text, out _strikeInterval)|| _strikeInterval == 0 || _strikeStart >= _strikeEnd ) return false;

            // For example, strikes from 100 to 110 at interval 5 give (10 / 5) + 1 = 3 strikes:
            // 100, 105 and 110.
            Int32 rowCount = (Int32)((_strikeEnd - _strikeStart) / _strikeInterval) + 1;
            if (rowCount > ColThreshold) return false; //Too many columns

            //Set up the datagridview
            for (Int32 j = 0; j < rowCount; ++j)
            {
                Double strike = _strikeStart + j * _strikeInterval;

                CALRAREN.IInstrument call = null;
                List<CALRAREN.IInstrumentGreek> greekInsts = null;
                // The list stays null when both flags are off, and is only read when one of them
                // is on.
                if (_showCalls || _showPuts)
                {
                    Program.Instruments.Consume(view => greekInsts = view.OfType<CALRAREN.IInstrumentGreek>().ToList());
                }
                if (_showCalls)
                {
                    // Strikes are matched by exact equality with start + j * interval, so a listed
                    // strike the step never lands on, such as 102.5 when stepping by 5 from 100,
                    // gets no row.
                    call = greekInsts.FirstOrDefault(x => x.Underlying == _underlying && x.Strike == strike && x.CallPut == CALRAREN.Enumeration.CallPut.Call);
                    var greekCall = call as CALRAREN.IInstrumentGreek;
                    if (greekCall != null)
                    {
                        // Greeks are refreshed before ImpliedVolatility is read, and the value is
                        // scaled by 100 to show as a percentage.
                        greekCall.UpdateGreeks();
                        VolatilityDataItems.Add(new VolatilityDataItem(call, greekCall.ImpliedVolatility * 100));
                    }
                }
                // Calls are added before puts at each strike, so the list runs by ascending strike
                // with the call first.
                if (_showPuts)
                {
                    CALRAREN.IInstrument put = greekInsts.OfType<CALRAREN.IInstrumentGreek>().FirstOrDefault(x => x.Underlying == _underlying && x.Strike == strike && x.CallPut == CALRAREN.Enumeration.CallPut.Put);
                    var greekPut = put as CALRAREN.IInstrumentGreek;
                    if (greekPut != null)
                    {
                        greekPut.UpdateGreeks();
                        VolatilityDataItems.Add(new VolatilityDataItem(put, greekPut.ImpliedVolatility * 100));
                    }
                }
            }
            return true;
        }

        private Boolean CreateDataItems()
        {
            // The integer cast drops any remainder. A price range of 90 to 112 at interval 5 gives
            // 4 + 1 = 5 rows, from 90 to 110, so 112 itself is never priced.
            _rowCount = (Int32)((_priceEnd - _priceStart) / _priceInterval) + 1;
            _colCount = (Int32)((_strikeEnd - _strikeStart) / _strikeInterval) + 1;

            if (_rowCount > RowThreshold) return false; //Too many rows
            if (_colCount > ColThreshold) return false; //Too many columns

            DataItems = new OptionSheetDataItem[_rowCount, _colCount];

            //set up the datagridview
            for (Int32 i = 0; i < _rowCount; ++i)
            {
                Double price = _priceStart + i * _priceInterval;
                for (Int32 j = 0; j < _colCount; ++j)
                {
                    Double strike = _strikeStart + j * _strikeInterval;

                    CALRAREN.IInstrument callInst = null;
                    CALRAREN.IInstrument putInst = null;
                    List<CALRAREN.IInstrumentGreek> grInsts = null;

                    // ValidateInputs rejects the case where both flags are off, so on the Preview
                    // and Print path this list is always filled before the lookups below.
                    if (_showCalls || _showPuts)
                    {
                        // The instrument view is read again for every cell.
                        Program.Instruments.Consume(view => grInsts = view.OfType<CALRAREN.IInstrumentGreek>().ToList());
                    }

                    callInst = _showCalls ? grInsts.FirstOrDefault(x => x.Underlying == _underlying && x.Strike == strike && x.CallPut == CALRAREN.Enumeration.CallPut.Call) : null;
                    putInst = _showPuts ? grInsts.FirstOrDefault(x => x.Underlying == _underlying && x.Strike == strike && x.CallPut == CALRAREN.Enumeration.CallPut.Put) : null;

                    CALRAREN.Price p;
                    // The call is preferred. The put prices the cell only when no call matched or
                    // calls are hidden, and with neither the cell gets Price.Empty.
                    if (callInst != null)
                    {
                        // The instrument is asked for its Price with the row's underlying price
                        // wrapped by PriceDecimal.Custom.
                        p = callInst.GetPrice(CALRAREN.PriceDecimal.Custom(price));
                    }
                    else if (putInst != null)
                    {
                        p = putInst.GetPrice(CALRAREN.PriceDecimal.Custom(price));
                    }
                    else p = CALRAREN.Price.Empty; //No instrument with that strike price. Called "masking"
                    VolatilityDataItem iv;
                    Double? volCall = null;
                    Double? volPut = null;
                    // Volatility is looked up by instrument reference in the editable list and
                    // turned back from percent to a fraction. When no item matches, the value
                    // stays null.
                    iv = VolatilityDataItems.FirstOrDefault(x => x.Instrument == callInst);
                    if (iv != null)
                    volCall = VolatilityDataItems.FirstOrDefault(x => x.Instrument == callInst).Volatility / 100;
                    iv = VolatilityDataItems.FirstOrDefault(x => x.Instrument == putInst);
                    if (iv != null)
                    volPut = VolatilityDataItems.FirstOrDefault(x => x.Instrument == putInst).Volatility / 100;

                    DataItems[i, j] = new OptionSheetDataItem(p, callInst, putInst, volCall, volPut);
                }
            }
            return true;
        }

        /// <summary>
        /// Every column is built on the same wrapping text cell as its template. With the grid's
        /// AllCells row sizing, multi-line values make their rows taller.
        /// </summary>
        private void CreateColumns()
        {
            DataGridViewCell cell = new DataGridViewTextBoxCell();
            cell.Style.WrapMode = DataGridViewTriState.True;
            // Column 0 holds the price labels, so strike column j sits at grid index j + 1.
            DataGridView.Columns.Add(new DataGridViewColumn(cell) {ValueType = typeof(String), HeaderText = "Price"});
            try
            {
                for (Int32 j = 0; j < _colCount; ++j)
                {
                    var col = new DataGridViewColumn(cell);
                    Double strike = _strikeStart + j * _strikeInterval;
                    col.HeaderText = strike.ToString();
                    col.ValueType = typeof(String);
                    DataGridView.Columns.Add(col);
                    
                }
            }
            catch(InvalidOperationException)
            {
                MessageBox.Show( this, "Error: One of your intervals was most likely too low" );
            }
        }

        private void FillRows()
        {
            Int32 row = 0;
            // Each row's price is worked out from its index, as CreateDataItems does, so the label
            // always matches the prices used for that row's cells.
            for (Double price = _priceStart; row < _rowCount; price = _priceStart + row * _priceInterval)
            {
                Object[] items = new Object[_colCount+1];
                items[0] = price.ToString();
                for (Int32 i = 1; i < _colCount+1; ++i)
                {
                    // Grid column i holds DataItems column i - 1, because column 0 is the price
                    // label.
                    items[i] = DataItems[row, i-1].Value;
                }
                DataGridView.Rows.Add(items);
                row++;
            }
        }

        /// <summary>
        /// Parses every text box into its field, turning failed boxes red and passed boxes back to
        /// normal, and returns false if any check fails. Intervals must be strictly positive, and
        /// each end value must be strictly above its start.
        /// </summary>
        private Boolean ValidateInputs()
        {
            // The checkboxes are read again here, so the flags match what is on screen whatever
            // the event handlers saw.
            _showCalls = chkCalls.Checked;
            _showPuts = chkPuts.Checked;
            Boolean success = true;

            if (!Double.TryParse(txtStrikeStart.Text, out _strikeStart))
            {
                ColorControlRed(txtStrikeStart);
                success = false;
            }
            else
            {
                ColorControlNormal(txtStrikeStart);
            }
            if (!Double.TryParse(txtStrikeEnd.Text, out _strikeEnd))
            {
                ColorControlRed(txtStrikeEnd);
                success = false;
            }
            else
            {
                ColorControlNormal(txtStrikeEnd);
            }
            if (!Double.TryParse(txtStrikeInterval.Text, out _strikeInterval) || !(_strikeInterval > 0))
            {
                ColorControlRed(txtStrikeInterval);
                success = false;
            }
            else
            {
                ColorControlNormal(txtStrikeInterval);
            }
            if (!Double.TryParse(txtPriceStart.Text, out _priceStart))
            {
                ColorControlRed(txtPriceStart);
                success = false;
            }
            else
            {
                ColorControlNormal(txtPriceStart);
            }
            if (!Double.TryParse(txtPriceEnd.Text, out _priceEnd))
            {
                ColorControlRed(txtPriceEnd);
                success = false;
            }
            else
            {
                ColorControlNormal(txtPriceEnd);
            }
            if (!Double.TryParse(txtPriceInterval.Text, out _priceInterval) || !(_priceInterval > 0))
            {
                ColorControlRed(txtPriceInterval);
                success = false;
            }
            else
            {
                ColorControlNormal(txtPriceInterval);
            }
            // At least one of calls or puts must be chosen, otherwise no cell could find an
            // instrument.
            if (!_showCalls && !_showPuts)
            {
                ColorControlRed(chkCalls);
                ColorControlRed(chkPuts);
                success = false;
            }
            else
            {
                // Resetting to the parent's colour puts back the panel background behind the
                // checkboxes.
                chkCalls.BackColor = chkCalls.Parent.BackColor;
                chkPuts.BackColor = chkPuts.Parent.BackColor;
            }

            // These range checks run after the single-field checks, so their colouring is the one
            // left on the start and end boxes.
            if (!(_strikeEnd > _strikeStart))
            {
                ColorControlRed(txtStrikeEnd);
                ColorControlRed(txtStrikeStart);
                success = false;
            }
            else
            {
                ColorControlNormal(txtStrikeEnd);
                ColorControlNormal(txtStrikeStart);
            }
            if (!(_priceEnd > _priceStart))
            {
                ColorControlRed(txtPriceEnd);
                ColorControlRed(txtPriceStart);
                success = false;
            }
            else
            {
                ColorControlNormal(txtPriceEnd);
                ColorControlNormal(txtPriceStart);
            }

            return success;
        }

        private void ColorControlRed(Control control)
        {
            control.ForeColor = Color.White;
            control.BackColor = Color.Red;
        }
        private void ColorControlNormal(Control control)
        {
            control.ForeColor = Color.Black;
            control.BackColor = Color.White;
        }

        private void chkCalls_CheckedChanged(Object sender, EventArgs e)
        {
            // Keeps the flag in step so that rebuilds triggered by typing in the strike boxes
            // respect the checkbox.
            _showCalls = chkCalls.Checked;
        }

        private void chkPuts_CheckedChanged(Object sender, EventArgs e)
        {
            _showPuts = chkPuts.Checked;
        }

        #endregion

        /// <summary>
        /// Every key release in a strike box rebuilds the volatility list, which drops any
        /// volatilities edited by hand.
        /// </summary>
        private void txtStrikeInterval_KeyUp(Object sender, KeyEventArgs e)
        {
            CreateVolatilityDataGridView();
        }

        private void txtStrikeEnd_KeyUp(Object sender, KeyEventArgs e)
        {
            CreateVolatilityDataGridView();
        }

        private void txtStrikeStart_KeyUp(Object sender, KeyEventArgs e)
        {
            CreateVolatilityDataGridView();
        }
        private void btnSkew_Click(Object sender, EventArgs e)
        {
            // Volatilities are added step by step from the centre. With centre strike 100 at 20,
            // interval 5, down 0.5 and up 0.25, strike 95 gets 20.5, 90 gets 21.0, 105 gets 20.25
            // and 110 gets 20.5.
            CALRAREN.IInstrument inst = _selectedInstrument;
            if (inst == null) return;

            VolatilityDataItem centerItem = VolatilityDataItems.FirstOrDefault(x => x.Instrument == _selectedInstrument);
            var greekInst = inst as CALRAREN.IInstrumentGreek;
            // Nothing happens unless the chosen instrument is an IInstrumentGreek that also
            // appears in the volatility list.
            if (greekInst == null || centerItem == null) return;

            Double startVol = centerItem.Volatility;
            Double up = (Double)nudUp.Value;
            Double down = (Double)nudDown.Value;

            Double vol = startVol + down; //This makes it so that the center vol doesn't get set twice, and stays the accurate vol

            // Both call and put at the centre strike take the centre's volatility.
            foreach (var item in VolatilityDataItems.Where(x => x.Instrument.Strike == centerItem.Instrument.Strike))
            {
                item.Volatility = startVol;
            }

            // The walk is bounded by the strike fields as last parsed and matches strikes by exact
            // equality.
            for (Double strk = centerItem.Instrument.Strike.Value - _strikeInterval; strk >= _strikeStart; strk -= _strikeInterval )
            {
                foreach (VolatilityDataItem item in VolatilityDataItems.Where(x => x.Instrument.Strike == strk) )
                {
                    item.Volatility = vol;
                }
                vol += down;
            }
            vol = startVol + up;
            for (Double strk = centerItem.Instrument.Strike.Value + _strikeInterval; strk <= _strikeEnd; strk += _strikeInterval )
            {
                foreach (VolatilityDataItem item in VolatilityDataItems.Where(x => x.Instrument.Strike == strk))
                {
                    item.Volatility = vol;
                }
                vol += up;
            }
        }

        private void btnSyncToSettlement_Click(Object sender, EventArgs e)
        {
            // Reloads each instrument's current implied volatility, discarding edits and any
            // applied skew.
            CreateVolatilityDataGridView();
        }

        private void dgvVols_CellClick(Object sender, DataGridViewCellEventArgs e)
        {
            // The column index is compared with the Description column's display position, which
            // holds only while the columns keep their designer order. Negative row indexes are
            // header clicks and are ignored.
            if (e.ColumnIndex == descriptionDataGridViewTextBoxColumn.DisplayIndex && e.RowIndex >=0)
            {
                var vitem = (VolatilityDataItem)dgvVols.Rows[e.RowIndex].DataBoundItem;
                _selectedInstrument = vitem.Instrument;
                btnSkew.Text = "Skew from: " + _selectedInstrument.Strike + " " + _selectedInstrument.CallPut;
            }
        }

        private void dgvVols_CellFormatting(Object sender, DataGridViewCellFormattingEventArgs e)
        {
            if (e.ColumnIndex == descriptionDataGridViewTextBoxColumn.DisplayIndex && e.RowIndex >= 0)
            {
                var vitem = (VolatilityDataItem)dgvVols.Rows[e.RowIndex].DataBoundItem;
                // Put rows get a grey Description cell, setting them apart from call rows.
                if (vitem.Instrument.CallPut == CALRAREN.Enumeration.CallPut.Put)
                {
                    e.CellStyle.BackColor = Color.Gainsboro;
                }
            }
        }
    }
}
