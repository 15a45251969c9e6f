/*
 * Builds one cell of the option sheet table from a row price and a call/put pair of instruments.
 * For each instrument that supports greeks, it works out a delta and an implied price under the
 * American model. It uses the supplied volatility when there is one, and otherwise refreshes the
 * instrument's own greeks. It then appends a "C:" or "P:" text line to Value. The nested print
 * blocks give the page header space and the page-number footer when the table is printed.
 */
using System;
using System.Drawing;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using Printing.DataGridViewPrint;
using System.Collections.Generic;

namespace BRINENOR.GK3.Forms
{
    /// <summary>
    /// Represents an element in a single row in the table in OptionSheetForm.
    /// </summary>
    public class OptionSheetDataItem
    {
        public Price Price { get; private set; }
        public uint Strike { get; private set;}
        public IInstrument CallInstrument { get; private set; }
        public IInstrument PutInstrument { get; private set;}
        public Price CallImpliedPrice { get; private set;}
        public double CallDelta { get; private set; }
        public Price PutImpliedPrice { get; private set;}
        public double PutDelta { get; private set;}
        public string Value { get; private set; }


        /// <summary>
        /// Both sides run the same steps in turn, call first and then put. An instrument that is
        /// null or does not implement IInstrumentGreek is skipped, and its delta and implied price
        /// keep their defaults. If neither side can be priced, Value stays empty.
        /// </summary>
        public OptionSheetDataItem(Price price, IInstrument callInstrument, IInstrument putInstrument, double? callVol = null, double? putVol = null)
        {
            this.Price = price;
            this.CallInstrument = callInstrument;
            this.PutInstrument = putInstrument;
            this.Value = "";
            {
                IInstrumentGreek callInstrumentGreek = callInstrument as IInstrumentGreek;

                if (callInstrumentGreek != null)
                {
                    // When a volatility is supplied, the delta and the implied price are both
                    // computed at that volatility. The instrument's stored greeks are left
                    // untouched.
                    if (callVol != null)
                    {
                        CallDelta = callInstrumentGreek.GetDelta(GreekModel.American, callVol.Value);
                        CallImpliedPrice = OptionSheetDataItem.GetImpliedPrice(callInstrumentGreek, price, callVol);
                    }
                    else
                    {
                        // UpdateGreeks must run before Delta is read, or Delta would hold whatever
                        // the last calculation left there.
                        callInstrumentGreek.UpdateGreeks(GreekModel.American);
                        CallDelta = callInstrumentGreek.Delta;
                        CallImpliedPrice = OptionSheetDataItem.GetImpliedPrice(callInstrumentGreek, price);
                    }

                    // The label comes from the instrument's own CallPut, not from which parameter
                    // it was passed in. A put passed as callInstrument is therefore shown as "P".
                    var itemType = (CallInstrument.CallPut == CallPut.Call) ? "C" : "P";
                    var deltaRound = CallDelta.ToString("0.00");

                    // This produces a line such as "C: 12.5, 0.46", where a delta of 0.456 is
                    // shown rounded to "0.46". The trailing line break always follows the call
                    // line, whether or not a put line comes after it.
                    Value += itemType + ": " + CallImpliedPrice.String + ", " + deltaRound + "\r\n";
                }

            }

            // Put greek data
            {
                IInstrumentGreek putInstrumentGreek = putInstrument as IInstrumentGreek;
                if (putInstrumentGreek != null)
                {
                    if (putVol != null)
                    {
                        PutDelta = putInstrumentGreek.GetDelta(GreekModel.American, putVol.Value);
                        PutImpliedPrice = OptionSheetDataItem.GetImpliedPrice(putInstrumentGreek, price, putVol);
                    }
                    else
                    {
                        putInstrumentGreek.UpdateGreeks(GreekModel.American);
                        PutDelta = putInstrumentGreek.Delta;
                        PutImpliedPrice = OptionSheetDataItem.GetImpliedPrice(putInstrumentGreek, price);
                    }

                    var itemType = (PutInstrument.CallPut == CallPut.Call) ? "C" : "P";
                    var deltaRound = PutDelta.ToString("0.00");

                    Value += itemType + ": " + PutImpliedPrice.String + ", " + deltaRound;

                }
            }
        }

        /// <summary>
        /// Gets the implied price of the given instrument at the given price
        /// </summary>
        private static Price GetImpliedPrice(IInstrumentGreek instrument, Price price, double? vol = null)
        {
            // The model's future price is set to the row price. Without a volatility, the mid
            // price is then read from that model at the row price.
            var math = instrument.Math[GreekModel.American];
            math.FuturePrice = (double)price.Decimal;
            double value;

            if (vol == null)
                value = math.Price(BRINENOR.CALRAREN.OptionsInstrumentMath.BaseMath.PriceType.Mid);
            else
            {
                // With a volatility, the instrument's own GetImpliedPrice is used instead of
                // reading the model's mid price.
                value = (instrument as IInstrumentGreek).GetImpliedPrice(GreekModel.American, vol.Value);
            }

            // The raw double is turned into the instrument's Price type, rounded to the nearest
            // value the instrument allows.
            return instrument.GetPrice(PriceDecimal.Custom(value), RoundingOption.Nearest);
        }

        #region print blocks
        public class HeaderPrintBlock : PrintBlock
        {
            private const float ImgHeight = 75;

            public override SizeF GetSize(Graphics g, DocumentMetrics metrics)
            {
                // Reserves a band as wide as the printable area and ImgHeight + 2 high. Draw
                // paints nothing into it, so it acts only as top spacing.
                return new SizeF(metrics.PrintAbleWidth, ImgHeight + 2);
            }

            public override void Draw(Graphics g, Dictionary<CodeEnum, string> codes)
            {
            }
        }

        public class FooterPrintBlock : PrintBlock
        {
            private readonly Font _font = new Font("Tahoma", 9, GraphicsUnit.Point);

            public override SizeF GetSize(Graphics g, DocumentMetrics metrics)
            {
                // The size is measured from placeholder text, so the footer's height stays the
                // same whatever the page numbers turn out to be.
                return g.MeasureString("Page __ of __", _font);
            }

            public override void Draw(Graphics g, Dictionary<CodeEnum, string> codes)
            {
                var sf = new StringFormat { Trimming = StringTrimming.Word, FormatFlags = StringFormatFlags.NoWrap, Alignment = StringAlignment.Far };
                // The codes dictionary must contain PageNumber and TotalPages, or the indexer
                // throws KeyNotFoundException. The text is drawn right-aligned on one line inside
                // the block's Rectangle.
                var s = string.Format("Page {0} of {1}", codes[CodeEnum.PageNumber], codes[CodeEnum.TotalPages]);
                g.DrawString(s, _font, Brushes.Black, Rectangle, sf);
            }
        }
        #endregion
    }
}
