namespace ValraNor.Finance.DataProvider
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    /// <summary>
    /// The bars of one symbol, a column a name, which formulas read through FormulaBase.
    /// </summary>
    public interface IDataProvider
    {
        /// <summary>
        /// A column (DATE, OPEN, HIGH, LOW, CLOSE, VOLUME) named in full or by its first letters,
        /// or null when there is none.
        /// </summary>
        double[] this[string name] { get; }

        string Label { get; }

        /// <summary>
        /// Another symbol's bars, or null when there are none.
        /// </summary>
        IDataProvider GetStock(string code);
    }

    /// <summary>
    /// The provider the library hands formulas: the columns of one symbol, and in Stocks the other
    /// symbols FML may name.
    /// </summary>
    public class StockDataProvider : IDataProvider
    {
        private readonly Dictionary<string, double[]> columns;
        public readonly Dictionary<string, IDataProvider> Stocks = new Dictionary<string, IDataProvider>(StringComparer.OrdinalIgnoreCase);

        public StockDataProvider(string Label, Dictionary<string, double[]> Columns)
        {
            this.Label = Label;
            this.columns = Columns;
        }

        public string Label { get; }

        public double[] this[string name]
        {
            get { return this.columns.Where(c => name != "" && c.Key.StartsWith(name, StringComparison.OrdinalIgnoreCase)).Select(c => c.Value).FirstOrDefault(); }
        }

        public IDataProvider GetStock(string code)
        {
            IDataProvider stock;
            this.Stocks.TryGetValue(code, out stock);
            return stock;
        }
    }
}
