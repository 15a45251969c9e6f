/*
 * Wraps a DataGridViewColumn and keeps a trailing marker on its header text while the column is
 * filtered.
 */
using System;
using System.Linq;
using System.Windows.Forms;

namespace BRINENOR.GK3.Controls.Filtering
{
    [System.Security.SuppressUnmanagedCodeSecurity]
    internal sealed class FilterColumn
    {
        /// <summary>
        /// Marker appended, after a space, to the header text of a filtered column.
        /// </summary>
        public const char Symbol = '∴';

        private static readonly string AppendSymbol = " " + Symbol;

        private bool _filtered;

        public FilterColumn(System.Windows.Forms.DataGridViewColumn column)
        {
            Column = column;
        }

        public DataGridViewColumn Column
        { get; private set; }

        public string PropertyName
        { get { return Column.DataPropertyName; } }

        public bool Filtered
        {
            get { return _filtered; }
            set
            {
                _filtered = value;
                // Trailing markers and spaces are stripped first, so setting the property
                // repeatedly never stacks markers; e.g. "Price ∴" becomes "Price", and setting
                // true again gives "Price ∴". A marker elsewhere in the header blocks appending.
                this.Column.HeaderText = this.Column.HeaderText.TrimEnd(Symbol, ' ');
                if (_filtered && !this.Column.HeaderText.Contains(Symbol))
                {
                    this.Column.HeaderText += AppendSymbol;
                }
            }
        }

    }
}
