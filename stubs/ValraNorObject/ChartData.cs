// Stand-in for the chart designer's data manager (the designer is a renderer, not to be had
// here): members the client calls only. It keeps the candles the client hands it.
//
// Chart data format (replies of URL_DChart and URL_DChartHR, DataReady's argument, the .chd
// cache files and ExportCandlesDataAsString): one candle a line, lines split by CR/LF,
//     dd.MM.yyyy HH:mm:ss,open,high,low,close,volume
// numbers with '.' as decimal separator, the date the candle's start; lines in any order, a line
// that does not parse is skipped, a volume left out is 0. It is the form the client itself
// builds for DataReady from its ticks (Chart.xaml.vb setLastNTicks). Prices are bid unless
// the request carried BAdat=Ask. A candle whose date the chart holds already replaces it.
namespace ValraNor.Finance.DataProvider
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.IO;
    using System.Linq;
    using System.Text;

    public enum BidAskState
    {
        Bid,
        Ask,
        Middle
    }

    public enum SubIntervalMode
    {
        None,
        First,
        Second,
        Third
    }

    public class CandlePackage
    {
        public DateTime Date;
        public double Open, High, Low, Close, Volume;
    }

    /// <summary>
    /// The candles as columns Date (OADate), Open, High, Low, Close, Volume; the arrays the indexer
    /// hands out are the stored ones, so writes into them stay.
    /// </summary>
    public class CandleColumns
    {
        internal static readonly string[] Names = { "Date", "Open", "High", "Low", "Close", "Volume" };
        private const string DateFormat = "dd.MM.yyyy HH:mm:ss";
        private Dictionary<string, double[]> columns = new Dictionary<string, double[]>(StringComparer.OrdinalIgnoreCase);

        public CandleColumns()
            : this(new List<double[]>())
        {
        }

        private CandleColumns(List<double[]> rows)
        {
            rows.Sort((a, b) => a[0].CompareTo(b[0]));
            for (int c = 0; c < Names.Length; c++)
            {
                this.columns[Names[c]] = rows.Select(r => r[c]).ToArray();
            }
        }

        public int Count
        {
            get { return this.columns["Date"].Length; }
        }

        public double[] this[string name]
        {
            get { return this.columns[name]; }
        }

        public CandlePackage GetDataPackage(int i)
        {
            double[] r = this.Row(i);
            return new CandlePackage { Date = DateTime.FromOADate(r[0]), Open = r[1], High = r[2], Low = r[3], Close = r[4], Volume = r[5] };
        }

        public CandlePackage GetLastPackage()
        {
            return this.Count == 0 ? null : this.GetDataPackage(this.Count - 1);
        }

        private double[] Row(int i)
        {
            return Names.Select(n => this.columns[n][i]).ToArray();
        }

        private List<double[]> Rows()
        {
            return Enumerable.Range(0, this.Count).Select(this.Row).ToList();
        }

        // The columns keyed as the formula engine's provider names them.
        internal Dictionary<string, double[]> ProviderColumns()
        {
            return Names.ToDictionary(n => n.ToUpperInvariant(), n => this.columns[n]);
        }

        internal CandleColumns Merge(string text)
        {
            Dictionary<double, double[]> byDate = this.Rows().ToDictionary(r => r[0]);
            foreach (string line in (text ?? "").Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries))
            {
                double[] row = Parse(line);
                if (row != null)
                {
                    byDate[row[0]] = row;
                }
            }
            return new CandleColumns(byDate.Values.ToList());
        }

        private static double[] Parse(string line)
        {
            string[] f = line.Split(',');
            DateTime date;
            double[] row = new double[Names.Length];
            if (f.Length < 5 || !DateTime.TryParseExact(f[0].Trim(), DateFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, out date))
            {
                return null;
            }
            row[0] = date.ToOADate();
            for (int c = 1; c < Math.Min(f.Length, Names.Length); c++)
            {
                if (!double.TryParse(f[c], NumberStyles.Float, CultureInfo.InvariantCulture, out row[c]))
                {
                    return null;
                }
            }
            return row;
        }

        internal string Export()
        {
            StringBuilder text = new StringBuilder();
            foreach (double[] r in this.Rows())
            {
                text.Append(DateTime.FromOADate(r[0]).ToString(DateFormat, CultureInfo.InvariantCulture));
                text.Append(string.Concat(r.Skip(1).Select(v => "," + v.ToString("G15", CultureInfo.InvariantCulture)))).Append("\r\n");
            }
            return text.ToString();
        }

        // Candles of the given length, each from the candles whose start falls in it.
        internal CandleColumns Compose(TimeSpan length)
        {
            return new CandleColumns(this.Rows()
                .GroupBy(r => DateTime.FromOADate(r[0]).Ticks / length.Ticks)
                .Select(g => new[] { new DateTime(g.Key * length.Ticks).ToOADate(), g.First()[1], g.Max(r => r[2]), g.Min(r => r[3]), g.Last()[4], g.Sum(r => r[5]) })
                .ToList());
        }

        internal CandleColumns Cut(int first, int last)
        {
            List<double[]> rows = this.Rows();
            return new CandleColumns(rows.Skip(first).Take(Math.Max(0, rows.Count - first - last)).ToList());
        }

        internal void AddToPrices(double offset)
        {
            foreach (string n in new[] { "Open", "High", "Low", "Close" })
            {
                double[] col = this.columns[n];
                for (int i = 0; i < col.Length; i++)
                {
                    col[i] += offset;
                }
            }
        }

        // The live price moves the last candle; on a tick chart a later time adds a point.
        internal CandleColumns Update(double price, DateTime time, bool tick)
        {
            if (this.Count == 0 || (tick && time.ToOADate() > this.columns["Date"][this.Count - 1]))
            {
                return tick ? this.Merge(string.Format(CultureInfo.InvariantCulture, "{0:" + DateFormat + "},{1},{1},{1},{1},0", time, price)) : this;
            }
            int last = this.Count - 1;
            this.columns["Close"][last] = price;
            this.columns["High"][last] = Math.Max(this.columns["High"][last], price);
            this.columns["Low"][last] = Math.Min(this.columns["Low"][last], price);
            return this;
        }
    }

    /// <summary>
    /// The chart's candles for one instrument and interval (IT code), on one price side.
    /// </summary>
    public class ChartDataManager
    {
        public BidAskState bidAskState;
        public SubIntervalMode subIntervalMode;
        private CandleColumns main;
        private string instrumentID = "";
        private string interval = "";
        private double spread;
        private TimeSpan composedLength;
        internal string AppPath;
        internal bool NoCache;

        public ChartDataManager()
        {
            this.dscdp = new CandleColumns();
        }

        public CandleColumns dscdp { get; private set; }

        internal bool IsTick
        {
            get { return this.interval == "0"; }
        }

        public CandleColumns GetCDP()
        {
            return this.dscdp;
        }

        public string GetIT()
        {
            return this.interval;
        }

        // DF: the day of the last candle held, from which the server is to send; empty for all.
        public string GenerateDF()
        {
            CandlePackage last = this.dscdp.GetLastPackage();
            return last == null ? "" : last.Date.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture);
        }

        public void ClearAllPoints()
        {
            this.dscdp = new CandleColumns();
            this.main = null;
        }

        internal void SetGraphic(string id, double spread, string interval)
        {
            this.instrumentID = id;
            this.spread = spread;
            this.interval = null;
            this.SetInterval(interval);
        }

        // "05" and "5" are one code; another interval drops the candles and takes the cached ones.
        internal void SetInterval(string code)
        {
            int number;
            code = int.TryParse(code, out number) ? number.ToString(CultureInfo.InvariantCulture) : code;
            if (code == this.interval)
            {
                this.Restore_MainInterval();
                return;
            }
            this.interval = code;
            this.subIntervalMode = SubIntervalMode.None;
            this.ClearAllPoints();
            this.LoadGraphicFromCache(this.AppPath);
        }

        internal void DataReady(string text)
        {
            if (this.main == null)
            {
                this.dscdp = this.dscdp.Merge(text);
                return;
            }
            this.main = this.main.Merge(text);
            this.dscdp = this.main.Compose(this.composedLength);
        }

        // Candles of a multiple of the loaded interval, built from the loaded ones, which are kept.
        public void Compose(int factor, TimeSpan length)
        {
            this.main = this.main ?? this.dscdp;
            this.composedLength = length;
            this.dscdp = this.main.Compose(length);
        }

        public void Restore_MainInterval()
        {
            if (this.main != null)
            {
                this.dscdp = this.main;
                this.main = null;
            }
            this.subIntervalMode = SubIntervalMode.None;
        }

        public string ExportCandlesDataAsString()
        {
            return this.dscdp.Export();
        }

        public void CutFirstPackets(int count)
        {
            this.dscdp = this.dscdp.Cut(count, 0);
        }

        public void CutLastPackets(int count)
        {
            this.dscdp = this.dscdp.Cut(0, count);
        }

        private double Offset(BidAskState side)
        {
            return side == BidAskState.Ask ? this.spread : side == BidAskState.Middle ? this.spread / 2 : 0;
        }

        // Moves the candles held to the other price side, a spread apart.
        internal void Show(BidAskState side)
        {
            this.dscdp.AddToPrices(this.Offset(side) - this.Offset(this.bidAskState));
            this.bidAskState = side;
        }

        public void GotoBid()
        {
            this.Show(BidAskState.Bid);
        }

        internal void Update(double bid, double ask, DateTime time)
        {
            double price = this.bidAskState == BidAskState.Bid ? bid : this.bidAskState == BidAskState.Ask ? ask : (bid + ask) / 2;
            this.dscdp = this.dscdp.Update(price, time, this.IsTick);
        }

        private string CacheFile(string appPath)
        {
            return Path.Combine(appPath, "Chart", "Cache", this.instrumentID + "_" + this.interval + "_" + this.bidAskState + ".chd");
        }

        public void LoadGraphicFromCache(string appPath)
        {
            if (!this.NoCache && !string.IsNullOrEmpty(appPath) && File.Exists(this.CacheFile(appPath)))
            {
                this.DataReady(File.ReadAllText(this.CacheFile(appPath)));
            }
        }

        internal void SaveCache(string appPath)
        {
            if (!this.NoCache && !string.IsNullOrEmpty(appPath) && this.instrumentID != "" && !this.IsTick)
            {
                Directory.CreateDirectory(Path.GetDirectoryName(this.CacheFile(appPath)));
                File.WriteAllText(this.CacheFile(appPath), (this.main ?? this.dscdp).Export());
            }
        }
    }
}
