namespace ValraNor.Finance.Example
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.IO;
    using System.Linq;
    using System.Windows.Forms;
    using ValraNor.Finance.DataProvider;
    using ValraNor.Finance.Win;

    /// <summary>
    /// The host's part for the library: hands formulas the bars of CSV files, prints what the
    /// formulas named return, then lets FormulaManager edit that formula list.
    /// Usage: ValraNor.Finance.Example.exe SYMBOL.csv [OTHER.csv ...] FORMULA ...
    /// </summary>
    internal static class Program
    {
        [STAThread]
        private static void Main(string[] args)
        {
            StockDataProvider[] stocks = args.Where(a => a.EndsWith(".csv")).Select(Load).ToArray();
            string[] formulas = args.Where(a => !a.EndsWith(".csv")).ToArray();
            foreach (StockDataProvider stock in stocks)
            {
                stocks[0].Stocks[stock.Label] = stock;
            }
            foreach (string name in formulas)
            {
                FormulaBase formula = FormulaBase.GetFormulaByName(name);
                FormulaPackage package = formula.Run(stocks[0]);
                Console.WriteLine(name + " " + formula.Title);
                foreach (FormulaData data in package.Data)
                {
                    Console.WriteLine("  " + data.Name + ": " + string.Join(" ", data.GetInViewData().Select(v => v.ToString("0.###", CultureInfo.InvariantCulture))));
                }
            }
            FormulaManager manager = new FormulaManager();
            if (manager.ShowForm(formulas) == DialogResult.OK)
            {
                Console.WriteLine(manager.CurrentFormulas);
            }
        }

        // A header line of column names, DATE first (yyyy-MM-dd), then a line a bar.
        private static StockDataProvider Load(string file)
        {
            string[][] rows = File.ReadAllLines(file).Select(l => l.Split(',')).ToArray();
            Dictionary<string, double[]> columns = new Dictionary<string, double[]>();
            for (int c = 0; c < rows[0].Length; c++)
            {
                columns[rows[0][c]] = rows.Skip(1).Select(r => c == 0 ? DateTime.Parse(r[c], CultureInfo.InvariantCulture).ToOADate() : double.Parse(r[c], CultureInfo.InvariantCulture)).ToArray();
            }
            return new StockDataProvider(Path.GetFileNameWithoutExtension(file), columns);
        }
    }
}
