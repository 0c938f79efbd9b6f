namespace ValraNor.Finance.Win
{
    using System;
    using System.Linq;
    using System.Windows.Forms;

    /// <summary>
    /// The formula picker behind "More...": lists every formula class loaded.
    /// </summary>
    public class SelectFormula : Form
    {
        private ListBox lbFormulas;

        public SelectFormula()
        {
            Button btnOK = new Button { Text = "OK", DialogResult = DialogResult.OK, Dock = DockStyle.Bottom };
            Button btnCancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Dock = DockStyle.Bottom };
            this.lbFormulas = new ListBox { Dock = DockStyle.Fill, DisplayMember = "CombineName" };
            this.Controls.AddRange(new Control[] { this.lbFormulas, btnOK, btnCancel });
            this.AcceptButton = btnOK;
            this.CancelButton = btnCancel;
            this.Text = "Select Formula";
        }

        /// <summary>
        /// Shows the list with Default (a formula text, or null) selected; returns the chosen
        /// formula's name, followed by its parameters when WithParams is set, or null on Cancel.
        /// </summary>
        public string ShowForm(string Default, bool WithParams)
        {
            FormulaBase[] formulas = FormulaBase.FormulaTypes().Select(t => (FormulaBase) Activator.CreateInstance(t)).ToArray();
            this.lbFormulas.Items.AddRange(formulas);
            FormulaBase selected = FormulaBase.FindFormula(Default);
            this.lbFormulas.SelectedIndex = Array.FindIndex(formulas, f => f.GetType() == selected?.GetType());
            DialogResult result = base.ShowDialog();
            FormulaBase formula = (FormulaBase) this.lbFormulas.SelectedItem;
            if (result != DialogResult.OK || formula == null)
            {
                return null;
            }
            return formula.FullName.Substring(4) + (WithParams ? formula.ParamText : "");
        }
    }
}
