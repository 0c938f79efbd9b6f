namespace ValraNor.Finance
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.Linq;
    using System.Reflection;
    using ValraNor.Finance.DataProvider;

    /// <summary>
    /// The base of every formula. A formula names its parameters with AddParam, each backed by its
    /// public field of the same name (case aside), and reads its data through the members below.
    /// </summary>
    public abstract class FormulaBase
    {
        private class Param
        {
            public FieldInfo Field;
            public double Min;
            public double Max;
        }

        private readonly List<Param> parameters = new List<Param>();
        private IDataProvider dataProvider;
        public string Title = "";
        public bool TextVisible = true;

        public abstract FormulaPackage Run(IDataProvider DP);

        public abstract string LongName { get; }

        public abstract string Description { get; }

        public string FullName
        {
            get { return this.GetType().FullName; }
        }

        public string CombineName
        {
            get { return this.GetType().Name + " (" + this.LongName + ")"; }
        }

        public IDataProvider DataProvider
        {
            get { return this.dataProvider; }
            set
            {
                this.dataProvider = value;
                FormulaData.Count = value["DATE"].Length;
            }
        }

        // The default is kept as given, even outside the range; values set later are clamped into it.
        protected void AddParam(string Name, double Default, double Min, double Max)
        {
            this.AddParam(Name, Min, Max).SetValue(this, Default);
        }

        protected void AddParam(string Name, string Default, string Min, string Max)
        {
            this.AddParam(Name, double.MinValue, double.MaxValue).SetValue(this, Default);
        }

        private FieldInfo AddParam(string Name, double Min, double Max)
        {
            FieldInfo field = this.GetType().GetField(Name, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
            this.parameters.Add(new Param { Field = field, Min = Min, Max = Max });
            return field;
        }

        internal string[] ParamValues
        {
            get { return this.parameters.Select(p => Convert.ToString(p.Field.GetValue(this), CultureInfo.InvariantCulture)).ToArray(); }
        }

        // The parameters as list text shows them after the name, as in "MA(12)".
        internal string ParamText
        {
            get { return this.parameters.Count == 0 ? "" : "(" + string.Join(",", this.ParamValues) + ")"; }
        }

        // Sets the parameters in order; a number that does not parse leaves its parameter as it was.
        internal void SetParams(string[] Values)
        {
            for (int i = 0; i < Math.Min(Values.Length, this.parameters.Count); i++)
            {
                Param p = this.parameters[i];
                double value;
                if (p.Field.FieldType != typeof(double))
                {
                    p.Field.SetValue(this, Values[i]);
                }
                else if (double.TryParse(Values[i], NumberStyles.Float, CultureInfo.InvariantCulture, out value))
                {
                    p.Field.SetValue(this, Math.Max(p.Min, Math.Min(p.Max, value)));
                }
            }
        }

        // The public formula classes in the loaded assemblies that build on this library, FML.NATIVE's
        // (beside this library) among them.
        internal static IEnumerable<Type> FormulaTypes()
        {
            Assembly.Load("FML.NATIVE");
            string library = typeof(FormulaBase).Assembly.GetName().Name;
            return from a in AppDomain.CurrentDomain.GetAssemblies()
                   where !a.IsDynamic && a.GetReferencedAssemblies().Any(r => r.Name == library)
                   from t in a.GetTypes()
                   where t.IsPublic && t.IsSubclassOf(typeof(FormulaBase)) && !t.IsAbstract
                   select t;
        }

        // Text such as "MA", "Native.EMA(26)": the name ends the class's full name, case aside, and
        // the values in brackets set the parameters. Null when no class fits.
        internal static FormulaBase FindFormula(string Text)
        {
            if (Text == null)
            {
                return null;
            }
            int i = Text.IndexOf('(');
            string name = "." + (i < 0 ? Text : Text.Substring(0, i));
            Type type = FormulaTypes().FirstOrDefault(t => ("." + t.FullName).EndsWith(name, StringComparison.OrdinalIgnoreCase));
            if (type == null)
            {
                return null;
            }
            FormulaBase formula = (FormulaBase) Activator.CreateInstance(type);
            if (i >= 0)
            {
                formula.SetParams(Text.Substring(i + 1).TrimEnd(')').Split(','));
            }
            return formula;
        }

        /// <summary>
        /// The formula a name gives; for a name no class has, the ERROR formula titled with that name.
        /// </summary>
        public static FormulaBase GetFormulaByName(string Name)
        {
            return FindFormula(Name) ?? FindFormula("ERROR(" + Name.Split('(')[0] + " not found)");
        }

        public FormulaData C
        {
            get { return this.ORGDATA("CLOSE"); }
        }

        public FormulaData VOL
        {
            get { return this.ORGDATA("VOLUME"); }
        }

        // The price bars, drawn as candles: close, with open, high and low as columns.
        public FormulaData STOCK
        {
            get
            {
                FormulaData stock = this.C;
                stock.Columns["O"] = this.DataProvider["OPEN"];
                stock.Columns["H"] = this.DataProvider["HIGH"];
                stock.Columns["L"] = this.DataProvider["LOW"];
                stock.RenderType = FormulaRenderType.Candlestick;
                return stock;
            }
        }

        public string STKLABEL
        {
            get { return this.DataProvider.Label; }
        }

        // A provider column; one there is not gives NaN, which draws nothing.
        public FormulaData ORGDATA(string Name)
        {
            double[] data = this.DataProvider[Name];
            return data == null ? double.NaN : new FormulaData(data);
        }

        // A column of another symbol, set against this symbol's bars by date; a date that symbol
        // lacks, or a symbol there is not, gives NaN.
        public FormulaData FML(string Stock, string Column)
        {
            IDataProvider other = this.DataProvider.GetStock(Stock);
            if (other == null)
            {
                return double.NaN;
            }
            Dictionary<double, double> byDate = new Dictionary<double, double>();
            double[] dates = other["DATE"];
            double[] values = other[Column];
            for (int i = 0; i < dates.Length; i++)
            {
                byDate[dates[i]] = values[i];
            }
            return new FormulaData(Array.ConvertAll(this.DataProvider["DATE"], d => byDate.TryGetValue(d, out double v) ? v : double.NaN));
        }

        // The simple moving average: the mean of the last N values, NaN until N bars are there.
        public FormulaData MA(FormulaData Data, double N)
        {
            double[] x = Data.GetInViewData();
            int n = (int) N;
            double[] result = Enumerable.Repeat(double.NaN, x.Length).ToArray();
            for (int i = n - 1; i < x.Length; i++)
            {
                double sum = 0;
                for (int j = i - n + 1; j <= i; j++)
                {
                    sum += x[j];
                }
                result[i] = sum / n;
            }
            return new FormulaData(result);
        }

        // The exponential moving average, (2 * X + (N - 1) * previous) / (N + 1); it starts from the
        // first value, and again after NaN.
        public FormulaData EMA(FormulaData Data, double N)
        {
            double[] x = Data.GetInViewData();
            double[] result = new double[x.Length];
            for (int i = 0; i < x.Length; i++)
            {
                double previous = i == 0 ? double.NaN : result[i - 1];
                result[i] = double.IsNaN(previous) ? x[i] : (2 * x[i] + (N - 1) * previous) / (N + 1);
            }
            return new FormulaData(result);
        }

        public void SETNAME(string Name)
        {
            this.Title = Name;
        }

        public void SETNAME(FormulaData Data, string Name)
        {
            Data.Name = Name;
        }

        public void SETTEXTVISIBLE(bool Visible)
        {
            this.TextVisible = Visible;
        }

        public void SETTEXTVISIBLE(FormulaData Data, bool Visible)
        {
            Data.TextVisible = Visible;
        }
    }
}
