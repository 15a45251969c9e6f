using System;
using System.ComponentModel;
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
            // The list can change on other threads (a workspace loads on a worker thread); its
            // changes come here on this form's thread.
            _formulae = new ControlBindingList(Program.FormulaManager.Formulae, this);
            // A changed formula is written to its own row alone: its change comes while the grid
            // still ends the edit, and rebuilding every row then pulls them from under the grid.
            _formulae.ListChanged += (sender, e) =>
            {
                if (e.ListChangedType == ListChangedType.ItemChanged)
                    dgvFormulae.Rows[e.NewIndex].Cells[1].Value = ((FormulaManager.FormulaPair)dgvFormulae.Rows[e.NewIndex].Tag).Formula;
                else
                    RefreshRows();
            };
            RefreshRows();
        }

        private void RefreshRows()
        {
            dgvFormulae.Rows.Clear();
            foreach (var pair in Program.FormulaManager.Formulae.ToList())
                dgvFormulae.Rows[dgvFormulae.Rows.Add(pair.Name, pair.Formula)].Tag = pair;
        }

        /// <summary>An edited formula goes into the saved one.</summary>
        private void dgvFormulae_CellEndEdit(object sender, DataGridViewCellEventArgs e)
        {
            DataGridViewRow row = dgvFormulae.Rows[e.RowIndex];
            string formula = Convert.ToString(row.Cells[1].Value).Trim();
            if (formula.Length > 0)
                ((FormulaManager.FormulaPair)row.Tag).Formula = formula;
            else
                row.Cells[1].Value = ((FormulaManager.FormulaPair)row.Tag).Formula;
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
                .Select(row => (FormulaManager.FormulaPair)row.Tag).ToList())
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
            var pnlEntry = new Panel();
            SuspendLayout();
            dgvFormulae.AllowUserToAddRows = false;
            dgvFormulae.AllowUserToDeleteRows = false;
            dgvFormulae.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
            dgvFormulae.Columns.Add(new DataGridViewTextBoxColumn { HeaderText = "Name", ReadOnly = true, FillWeight = 30 });
            dgvFormulae.Columns.Add(new DataGridViewTextBoxColumn { HeaderText = "Formula", FillWeight = 70 });
            dgvFormulae.CellEndEdit += dgvFormulae_CellEndEdit;
            dgvFormulae.Dock = DockStyle.Fill;
            dgvFormulae.RowHeadersVisible = false;
            dgvFormulae.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            pnlEntry.Dock = DockStyle.Bottom;
            pnlEntry.Size = new Size(560, 32);
            txtName.Location = new Point(4, 6);
            txtName.Size = new Size(150, 20);
            txtFormula.Location = new Point(158, 6);
            txtFormula.Size = new Size(236, 20);
            txtFormula.Anchor = AnchorStyles.Left | AnchorStyles.Right | AnchorStyles.Top;
            btnAdd.Text = "Add";
            btnAdd.Location = new Point(400, 4);
            btnAdd.Anchor = AnchorStyles.Right | AnchorStyles.Top;
            btnAdd.Click += btnAdd_Click;
            btnRemove.Text = "Remove";
            btnRemove.Location = new Point(480, 4);
            btnRemove.Anchor = AnchorStyles.Right | AnchorStyles.Top;
            btnRemove.Click += btnRemove_Click;
            pnlEntry.Controls.AddRange(new Control[] { txtName, txtFormula, btnAdd, btnRemove });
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
