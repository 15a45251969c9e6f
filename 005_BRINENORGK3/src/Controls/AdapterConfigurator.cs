/*
 * Builds an editor table for a set of ConfigField objects and writes edited values back into them.
 * Assigning ConfigurableFields makes one ConfigMeta per field through GenerateRow. GenerateRow
 * picks a control from the field's enum symbols or its type code, and wires the control's change
 * event to write the value back at once. The setter then places each row in a three-column table:
 * label, splitter, editor. CommitValues repeats that write-back for every row on the UI thread.
 * When IsWELVANIX is set before assignment, the setter instead fills the fields from stored login
 * data and builds no editors.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Security;
using System.Windows.Forms;
using BRINENOR.CALRAREN;
using JALVANEX;

namespace BRINENOR.GK3.Controls
{
    [SuppressUnmanagedCodeSecurity]
    internal partial class AdapterConfigurator : UserControl
    {
        /// <summary>
        /// Ties one ConfigField to the label and editor built for it; ValueAccessor reads the
        /// editor back into the type the field expects, such as turning a NumericUpDown decimal
        /// back into the field's integer type.
        /// </summary>
        private class ConfigMeta
        {
            public ConfigField ConfigField;
            public Label LabelControl;
            public Control ValueControl;
            /// <summary>
            /// Takes the editor as a plain Control and casts it to the concrete type it was built
            /// with.
            /// </summary>
            public Func<Control, object> ValueAccessor;

            /// <summary>
            /// Called both from each editor's change event and from CommitValues, so the field
            /// follows the editor while the user types.
            /// </summary>
            public void CommitValue()
            {
                ConfigField.Value = ValueAccessor(ValueControl);
            }
        }

        /// <summary>
        /// Created only when an assigned field set is empty, and kept so the next assignment can
        /// remove it before adding another.
        /// </summary>
        private Label lblNoFields;

        /// <summary>
        /// Starts empty so the getter and CommitValues work before any fields are assigned; it is
        /// replaced only when a non-empty set is laid out.
        /// </summary>
        private IEnumerable<ConfigMeta> _configMetas = new ConfigMeta[0];

        public AdapterConfigurator()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Read by the ConfigurableFields setter, so it has to be set before the fields are
        /// assigned.
        /// </summary>
        public bool IsWELVANIX { get; set; }

        public IEnumerable<ConfigField> ConfigurableFields
        {
            get { return _configMetas.Select(x => x.ConfigField); }
            set
            {
                if (value == null)
                    throw new ArgumentNullException("value");

                // When IsWELVANIX is set, the fields are filled from stored login data and no editor
                // rows are built, so the panel keeps whatever it showed before.
                if (IsWELVANIX)
                {
                    string welvanixError = null;
                    WELVANIXLoginData login = null;

                    try
                    {
                        // The login data is read once from the user session and cached on
                        // AdapterManager; later assignments reuse the cached value.
                        if (AdapterManager.WELVANIXLoginData == null)
                            login = AdapterManager.WELVANIXLoginData = Program.UserSession.ReadWELVANIXLoginData(out welvanixError);
                        else //If the WELVANIX credentials are already set, then this means we were unable to log in.
                        {
                            login = AdapterManager.WELVANIXLoginData;
                        }
                    }
                    catch (Exception ex)
                    {
                        // A failed read only reports the message and leaves every field untouched.
                        MessageBox.Show(this, "Failed to retrieve WELVANIX login data: " + ex.Message);
                        return;
                    }
                    // A reported error or missing login data also leaves the fields as they were.
                    if (welvanixError != null || login == null) return;

                    foreach (ConfigField cnf in value)
                    {
                        // Values go straight into the fields, not through editors;
                        // PriceUpdateFrequency and any name not listed keep their current values.
                        switch (cnf.Name)
                        {
                            case "ServerType":
                                // The server name maps to a numeric value: PROD gives 1, SIM gives
                                // 2, and any other name throws, ending the loop with the earlier
                                // fields already filled.
                                switch (login.Server)
                                {
                                    case "PROD":
                                        cnf.Value = 1;
                                        break;
                                    case "SIM":
                                        cnf.Value = 2;
                                        break;
                                    default:
                                        throw new Exception("Something bad happened, Sam!");
                                }
                                break;
                            case "ApplicationID":
                                cnf.Value = login.AppName;
                                break;
                            case "LicenseID":
                                cnf.Value = login.AppLicense;
                                break;
                            case "Firm":
                                cnf.Value = login.Firm;
                                break;
                            case "UserID":
                                cnf.Value = login.Username;
                                break;
                            case "Password":
                                cnf.Value = login.Password;
                                break;
                            case "PriceUpdateFrequency":
                                break;
                        }
                    }
                    return;
                }
                // value is enumerated here and twice more below (Count and Select), so it has to
                // yield the same items each time.
                bool hasFields = value.Any();
                tableLayoutPanel1.Visible = hasFields;
                if (hasFields)
                {
                    if (lblNoFields != null)
                        Controls.Remove(lblNoFields);
                }
                else
                {
                    // Any earlier message label is removed first, so at most one is ever shown.
                    if (lblNoFields != null)
                        Controls.Remove(lblNoFields);
                    lblNoFields = new Label
                    {
                        Text = "There are no configuration fields available for this adapter.",
                        AutoSize = false,
                        Dock = DockStyle.Fill,
                        TextAlign = ContentAlignment.MiddleCenter
                    };
                    Controls.Add(lblNoFields);
                    return;
                }


                // Clears the previous rows before rebuilding; the splitter panel goes with them
                // and is re-added below.
                tableLayoutPanel1.Controls.Remove(pnlSplitter);
                tableLayoutPanel1.Controls.Clear();


                var metas = new List<ConfigMeta>();
                SuspendLayout();
                int i = 0;
                // One row per field plus a final filler row; for three fields RowCount is 4 and
                // rows 0 to 2 hold editors.
                tableLayoutPanel1.RowCount = value.Count() + 1;
                tableLayoutPanel1.RowStyles.Clear();

                tableLayoutPanel1.Controls.Add(pnlSplitter, 1, 0);
                // The splitter sits in the middle column and spans every row, drawing one dividing
                // line between labels and editors.
                tableLayoutPanel1.SetRowSpan(pnlSplitter, tableLayoutPanel1.RowCount);

                // GenerateRow runs lazily as the loop enumerates, so rows are built and placed in
                // field order, with i as the row number.
                foreach (ConfigMeta meta in value.Select(GenerateRow))
                {
                    metas.Add(meta);

                    Label labelControl = meta.LabelControl;
                    Control valueControl = meta.ValueControl;

                    // Boolean fields have no separate label because the check box shows the text
                    // itself, which leaves column 0 empty for that row.
                    if (labelControl != null)
                    {
                        labelControl.TextAlign = ContentAlignment.MiddleRight;
                        labelControl.Dock = DockStyle.Fill;
                        tableLayoutPanel1.Controls.Add(labelControl, 0, i);
                    }

                    valueControl.Anchor = AnchorStyles.Left;
                    tableLayoutPanel1.Controls.Add(valueControl, 2, i);

                    tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.AutoSize));

                    i++;
                }

                // The filler row takes the remaining height, so the auto-sized field rows stay
                // packed at the top.
                tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Percent, 100f));

                // Stored only after every row is built, so the getter and CommitValues see the new
                // set as a whole.
                _configMetas = metas;
                ResumeLayout();
            }
        }
        public void CommitValues()
        {
            // Editors must be read on the thread that owns them; from another thread the method
            // re-enters itself through Invoke, which waits until the UI thread has finished.
            if (InvokeRequired)
            {
                Invoke(new Action(CommitValues), null);
                return;
            }

            foreach (ConfigMeta meta in _configMetas)
                meta.CommitValue();
        }

        /// <summary>
        /// Reads a type's public static MinValue field by reflection and gives null for types
        /// without one; for example, Int16 gives -32768.
        /// </summary>
        private static object GetMinValue(Type type)
        {
            FieldInfo fi = type.GetField("MinValue", BindingFlags.Static | BindingFlags.Public);
            return fi != null ? fi.GetValue(null) : null;
        }

        /// <summary>
        /// Same lookup for MaxValue; even UInt64's maximum fits a decimal, so NumericUpDown can
        /// take it.
        /// </summary>
        private static object GetMaxValue(Type type)
        {
            FieldInfo fi = type.GetField("MaxValue", BindingFlags.Static | BindingFlags.Public);
            return fi != null ? fi.GetValue(null) : null;
        }

        private static Label MakeLabel(string s)
        {
            // Appends a colon, so "Port" becomes "Port:".
            return new Label { Text = s + ':' };
        }

        private ConfigMeta GenerateRow(ConfigField field)
        {
            object fieldValue = field.Value;
            ConfigField.FieldType type = field.Type;
            ConfigMeta meta = null;

            // The handler captures the meta variable rather than its current value, so it sees the
            // ConfigMeta each branch assigns before wiring the event.
            EventHandler valueChanged = (sender, e) => { meta.CommitValue(); };

            // A field with enum symbols gets a drop-down list whatever its type name, bound to the
            // symbols' Value and Text members.
            if (type.EnumSymbols != null)
            {
                var comboBox = new ComboBox
                {
                    ValueMember = "Value",
                    DisplayMember = "Text",
                    DataSource = type.EnumSymbols,
                    DropDownStyle = ComboBoxStyle.DropDownList
                };

                // The selection is applied when the box receives a binding context, because its
                // bound items are not available before then.
                comboBox.BindingContextChanged += (sender, e) => { comboBox.SelectedValue = fieldValue; };

                meta = new ConfigMeta
                {
                    ConfigField = field,
                    LabelControl = MakeLabel(field.Text),
                    ValueControl = comboBox,
                    ValueAccessor = control => ((ComboBox)control).SelectedValue
                };

                comboBox.SelectedIndexChanged += valueChanged;

                return meta;
            }

            // The type name is resolved to a runtime type so an editor can be chosen by its type
            // code.
            Type ctType = Type.GetType(type.TypeName);
            TypeCode typeCode = Type.GetTypeCode(ctType);

            // A missing value for a value type becomes that type's default, such as false for
            // Boolean or 0 for Int32, so the casts and conversions below have a value to work on.
            if (fieldValue == null && ctType.IsValueType)
                fieldValue = Activator.CreateInstance(ctType);

            switch (typeCode)
            {
                case TypeCode.Boolean:
                    var checkBox = new CheckBox { Text = field.Text, Checked = (bool)fieldValue, AutoSize = true };
                    meta = new ConfigMeta
                    {
                        ConfigField = field,
                        LabelControl = null,
                        ValueControl = checkBox,
                        ValueAccessor = control => ((CheckBox)control).Checked
                    };
                    checkBox.CheckedChanged += valueChanged;
                    return meta;
                case TypeCode.SByte:
                case TypeCode.Byte:
                case TypeCode.Int16:
                case TypeCode.UInt16:
                case TypeCode.Int32:
                case TypeCode.UInt32:
                case TypeCode.Int64:
                case TypeCode.UInt64:
                    // Limits come from the type's own range, so Byte allows 0 to 255. The accessor
                    // converts back with the captured type code: 42m becomes Int32 42 for an Int32
                    // field.
                    var numUpDn = new NumericUpDown
                    {
                        Minimum = Convert.ToDecimal(GetMinValue(ctType)),
                        Maximum = Convert.ToDecimal(GetMaxValue(ctType)),
                        Value = Convert.ToDecimal(fieldValue),
                        Width = 60
                    };

                    meta = new ConfigMeta
                    {
                        ConfigField = field,
                        LabelControl = MakeLabel(field.Text),
                        ValueControl = numUpDn,
                        ValueAccessor = control =>
                            Convert.ChangeType(((NumericUpDown)control).Value, typeCode)
                    };

                    numUpDn.ValueChanged += valueChanged;
                    return meta;
                case TypeCode.Char:
                    // Limited to one character; an empty box commits the default char.
                    var textBoxChar = new TextBox { Text = Convert.ToString(fieldValue), MaxLength = 1 };
                    meta = new ConfigMeta
                    {
                        ConfigField = field,
                        LabelControl = MakeLabel(field.Text),
                        ValueControl = textBoxChar,
                        ValueAccessor = control => control.Text.Length > 0 ? control.Text[0] : default(char)
                    };
                    textBoxChar.TextChanged += valueChanged;
                    return meta;
                case TypeCode.String:
                    var textBoxString = new TextBox { Text = (string)fieldValue };
                    meta = new ConfigMeta
                    {
                        ConfigField = field,
                        LabelControl = MakeLabel(field.Text),
                        ValueControl = textBoxString,
                        ValueAccessor = control => control.Text
                    };
                    textBoxString.TextChanged += valueChanged;
                    return meta;
                default:
                    // Any other type gets an editor only if it is IPAddress; for everything else
                    // no row is produced and null is returned.
                    if (ctType == typeof(IPAddress))
                    {
                        // The stored value is read as text: the default is a string, a committed
                        // value an IPAddress. If it is null or does not parse, ipAddr stays null
                        // and the control starts blank.
                        IPAddress.TryParse(Convert.ToString(fieldValue), out IPAddress ipAddr);
                        IPv4Control ipControl = new IPv4Control { IPAddress = ipAddr };
                        meta = new ConfigMeta
                        {
                            ConfigField = field,
                            LabelControl = MakeLabel(field.Text),
                            ValueControl = ipControl,
                            ValueAccessor = control => ((IPv4Control)control).IPAddress
                        };
                        // The shared handler is attached through its Invoke method, which adapts
                        // it to this event.
                        ipControl.FieldChanged += valueChanged.Invoke;
                        return meta;
                    }
                    return null;
            }
        }

        /// <summary>
        /// Acts only inside the designer, where it hides the table and shows a placeholder text
        /// box; at run time it returns at once.
        /// </summary>
        private void AdapterConfigurator_Load(object sender, EventArgs e)
        {
            if (!DesignMode) return;
            tableLayoutPanel1.Visible = false;
            Controls.Add(new TextBox
            {
                Text = "Adapter Configuration Control Placeholder",
                Multiline = true,
                Dock = DockStyle.Fill
            });
        }

        /// <summary>
        /// Accepts Boolean, Char, the eight integer types, String, enums and IPAddress, matching
        /// the editors GenerateRow builds; in GenerateRow, enums are handled through the field's
        /// enum symbols.
        /// </summary>
        public static bool IsTypeSupported(Type type)
        {
            switch (Type.GetTypeCode(type))
            {
                case TypeCode.Boolean:
                case TypeCode.Char:
                case TypeCode.SByte:
                case TypeCode.Byte:
                case TypeCode.Int16:
                case TypeCode.UInt16:
                case TypeCode.Int32:
                case TypeCode.UInt32:
                case TypeCode.Int64:
                case TypeCode.UInt64:
                case TypeCode.String:
                    return true;
                default:
                    if (type.IsEnum)
                        return true;
                    else if (TypeHelper.ReflectionEquals(type, typeof(IPAddress)))
                        return true;
                    break;
            }

            return false;
        }
    }
}
