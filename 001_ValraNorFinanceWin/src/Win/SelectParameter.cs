namespace ValraNor.Finance.Win
{
    using System;
    using System.Windows.Forms;

    /// <summary>
    /// Moves a formula's parameters between its list text, such as "MA(12)", and the parameter boxes.
    /// </summary>
    public class SelectParameter
    {
        // Fills a box for each parameter of the formula, blanks and disables the rest; Name gets
        // the text without its parameters. Null text, or a name no formula has, fills no box.
        public void ParamToTextBox(string Formula, TextBox[] Boxes, out string Name)
        {
            FormulaBase formula = FormulaBase.FindFormula(Formula);
            string[] values = formula == null ? new string[0] : formula.ParamValues;
            Name = Formula?.Split('(')[0];
            for (int i = 0; i < Boxes.Length; i++)
            {
                Boxes[i].Text = i < values.Length ? values[i] : "";
                Boxes[i].Enabled = i < values.Length;
            }
        }

        // The formula text with the boxes' values as its parameters, or "" when that changes
        // nothing or no formula has the name.
        public string TextBoxToParam(string Formula, TextBox[] Boxes)
        {
            FormulaBase formula = FormulaBase.FindFormula(Formula);
            if (formula == null)
            {
                return "";
            }
            string before = formula.ParamText;
            formula.SetParams(Array.ConvertAll(Boxes, b => b.Text));
            return formula.ParamText == before ? "" : Formula.Split('(')[0] + formula.ParamText;
        }
    }
}
