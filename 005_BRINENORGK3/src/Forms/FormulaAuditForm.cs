using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using BRINENOR.GK3.Controls;

namespace BRINENOR.GK3.Forms
{
    /// <summary>
    /// Formula Audit: the saved named formulas (FormulaManager). A formula is edited in the grid;
    /// Add saves the typed name and formula, Remove drops the selected ones.
    /// </summary>
    [System.Security.SuppressUnmanagedCodeSecurity]
    internal class FormulaAuditForm : Form
    {
        private readonly ControlBindingList _formulae;
        private DataGridView dgvFormulae;
        private TextBox txtName;
        private TextBox txtFormula;
        private Button btnAdd;
        private Button btnRemove;

        public FormulaAuditForm()
        {
            InitializeComponent();
            _formulae = new ControlBindingList(Program.FormulaManager.Formulae, this);
            dgvFormulae.DataSource = _formulae;
        }

        private void btnAdd_Click(object sender, EventArgs e)
        {
            string name = txtName.Text.Trim(), formula = txtFormula.Text.Trim();
            if (name.Length == 0 || formula.Length == 0)
            {
                MessageBox.Show(this, "A formula needs a name and a formula.", Text);
                return;
            }
            if (Program.FormulaManager.Formulae.Any(pair => pair.Name == name))
            {
                MessageBox.Show(this, "There is already a formula named " + name + ".", Text);
                return;
            }
            Program.FormulaManager.Add(name, formula);
            txtName.Clear();
            txtFormula.Clear();
        }

        private void btnRemove_Click(object sender, EventArgs e)
        {
            foreach (var pair in dgvFormulae.SelectedRows.Cast<DataGridViewRow>()
                .Select(row => (FormulaManager.FormulaPair)row.DataBoundItem).ToList())
                Program.FormulaManager.Remove(pair.Name);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) _formulae.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            dgvFormulae = new DataGridView();
            txtName = new TextBox();
            txtFormula = new TextBox();
            btnAdd = new Button();
            btnRemove = new Button();
            var pnlEntry = new TableLayoutPanel();
            SuspendLayout();
            dgvFormulae.AllowUserToAddRows = false;
            dgvFormulae.AllowUserToDeleteRows = false;
            dgvFormulae.AutoGenerateColumns = false;
            dgvFormulae.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
            dgvFormulae.Columns.Add(new DataGridViewTextBoxColumn { DataPropertyName = "Name", HeaderText = "Name", ReadOnly = true, FillWeight = 30 });
            dgvFormulae.Columns.Add(new DataGridViewTextBoxColumn { DataPropertyName = FormulaManager.FormulaPair.FormulaPropertyName, HeaderText = "Formula", FillWeight = 70 });
            dgvFormulae.Dock = DockStyle.Fill;
            dgvFormulae.RowHeadersVisible = false;
            dgvFormulae.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            pnlEntry.ColumnCount = 4;
            pnlEntry.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 30F));
            pnlEntry.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 70F));
            pnlEntry.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));
            pnlEntry.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));
            pnlEntry.Dock = DockStyle.Bottom;
            pnlEntry.Height = 32;
            txtName.Dock = DockStyle.Fill;
            txtFormula.Dock = DockStyle.Fill;
            btnAdd.Text = "Add";
            btnAdd.Click += btnAdd_Click;
            btnRemove.Text = "Remove";
            btnRemove.Click += btnRemove_Click;
            pnlEntry.Controls.Add(txtName, 0, 0);
            pnlEntry.Controls.Add(txtFormula, 1, 0);
            pnlEntry.Controls.Add(btnAdd, 2, 0);
            pnlEntry.Controls.Add(btnRemove, 3, 0);
            AcceptButton = btnAdd;
            ClientSize = new Size(560, 320);
            Controls.Add(dgvFormulae);
            Controls.Add(pnlEntry);
            Name = "FormulaAuditForm";
            Text = "Formula Audit";
            ResumeLayout(false);
        }
    }
}
