using System;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Net;
using System.Windows.Forms;

namespace BRINENOR.GK3.Controls
{
    /// <summary>
    /// Four boxes for an IPv4 address. Only digits go in, each field is 0 to 255, and a dot or a
    /// third digit moves on to the next field. IPAddress is null until all four fields are filled.
    /// </summary>
    [System.Security.SuppressUnmanagedCodeSecurity]
    internal class IPv4Control : UserControl
    {
        private readonly TextBox[] _fields = new TextBox[4];

        /// <summary>Raised when the text of any field changes.</summary>
        public event EventHandler FieldChanged;

        public IPv4Control()
        {
            SuspendLayout();
            BorderStyle = BorderStyle.Fixed3D;
            BackColor = SystemColors.Window;
            Size = new Size(140, 22);
            for (int i = 0; i < 4; i++)
            {
                var field = new TextBox
                {
                    BorderStyle = BorderStyle.None,
                    Location = new Point(4 + i * 34, 2),
                    MaxLength = 3,
                    Size = new Size(26, 16),
                    TextAlign = HorizontalAlignment.Center
                };
                int index = i;
                field.KeyPress += (sender, e) => Field_KeyPress(index, e);
                field.TextChanged += (sender, e) => Field_TextChanged(index);
                _fields[i] = field;
                Controls.Add(field);
                if (i < 3) Controls.Add(new Label { Text = ".", Location = new Point(30 + i * 34, 2), Size = new Size(8, 16) });
            }
            ResumeLayout(false);
        }

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IPAddress IPAddress
        {
            get
            {
                if (_fields.Any(box => box.Text.Length == 0)) return null;
                return new IPAddress(_fields.Select(box => byte.Parse(box.Text)).ToArray());
            }
            set
            {
                byte[] bytes = value == null ? null : value.GetAddressBytes();
                for (int i = 0; i < 4; i++)
                    _fields[i].Text = bytes != null && bytes.Length == 4 ? bytes[i].ToString() : "";
            }
        }

        private void Field_KeyPress(int index, KeyPressEventArgs e)
        {
            if (e.KeyChar == '.')
            {
                e.Handled = true;
                if (index < 3 && _fields[index].Text.Length > 0) _fields[index + 1].Focus();
            }
            else if (!char.IsDigit(e.KeyChar) && !char.IsControl(e.KeyChar))
                e.Handled = true;
        }

        private void Field_TextChanged(int index)
        {
            TextBox field = _fields[index];
            int value;
            if (int.TryParse(field.Text, out value) && value > 255)
                field.Text = "255";
            else if (field.Focused && field.Text.Length == 3 && index < 3)
                _fields[index + 1].Focus();
            EventHandler handler = FieldChanged;
            if (handler != null) handler(this, EventArgs.Empty);
        }
    }
}
