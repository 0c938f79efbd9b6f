namespace ValraNor.Finance
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    public enum FormulaRenderType
    {
        Line,
        Candlestick
    }

    /// <summary>
    /// One series a formula returns: a value a bar, plus the columns O, H, L of a price series.
    /// </summary>
    public class FormulaData
    {
        // The bar count of the data provider the running formula was handed; a constant takes it.
        [ThreadStatic]
        internal static int Count;
        internal readonly Dictionary<string, double[]> Columns = new Dictionary<string, double[]>();
        public string Name = "";
        public FormulaRenderType RenderType;
        public string[] Attrs = new string[0];
        public bool TextVisible = true;

        public FormulaData(double[] data)
        {
            this.Columns["C"] = data;
        }

        public static implicit operator FormulaData(double value)
        {
            return new FormulaData(Enumerable.Repeat(value, Count).ToArray());
        }

        public void SetAttrs(string attrs)
        {
            this.Attrs = Array.ConvertAll(attrs.Split(','), a => a.Trim());
        }

        // No chart narrows the view here, so every bar is in view.
        public double[] GetInViewData()
        {
            return this.GetInViewData("C");
        }

        public double[] GetInViewData(string column)
        {
            return this.Columns[column];
        }
    }
}
