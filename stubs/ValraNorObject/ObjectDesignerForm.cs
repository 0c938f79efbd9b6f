// Stand-in for the chart designer (a renderer, not to be had here): a plain WinForms Form with
// the members the client calls only. It keeps the candles the client hands it (ChartData.cs),
// hands them to the formula engine as price bars, keeps skins and drawing objects, and raises
// its order and menu events from a context menu. It draws no chart.
namespace ValraNorObject
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Drawing.Imaging;
    using System.Drawing.Printing;
    using System.Globalization;
    using System.IO;
    using System.Linq;
    using System.Windows.Forms;
    using System.Xml.Serialization;
    using ValraNor.Finance;
    using ValraNor.Finance.DataProvider;
    using ValraNor.Finance.Objects;
    using ValraNor.Finance.Win;

    public enum LanguageFlug
    {
        ENGLISH
    }

    public delegate void ChartOrderEventHandler(bool isStop, bool isSell, double clickPrice, string instrCode);

    public delegate void ChartCommonEventHandler(string instrID, string strTip, string data);

    public delegate void ChartMarketEventHandler(bool isSell, string instrumentID);

    public class ObjectDesignerForm : Form
    {
        public readonly ChartDesigner Designer;
        public readonly ChartDataManager ddm = new ChartDataManager();
        public readonly ObjectManager Manager = new ObjectManager();
        public readonly ObjectToolPanel ToolPanel = new ObjectToolPanel();
        public bool LoadLanguages;
        public string AppPath = "";
        private string instrumentID = "";
        private int round = 2;
        private double clickPrice;

        public event ChartOrderEventHandler Order;
        public event ChartCommonEventHandler CommonEvent;
        public event ChartMarketEventHandler Market;

        public bool GridYVisible { get; private set; } = true;

        public bool ScaleYLeft { get; private set; }

        // Neither the candle cache nor the drawings are read or written.
        public bool dontSaveCache
        {
            get { return this.ddm.NoCache; }
            set { this.ddm.NoCache = value; }
        }

        public ObjectDesignerForm()
        {
            this.Designer = new ChartDesigner(this);
            this.FormBorderStyle = FormBorderStyle.None;
            this.ContextMenuStrip = new ContextMenuStrip();
            this.ContextMenuStrip.Opening += (s, e) => this.clickPrice = this.PriceAt(this.PointToClient(Cursor.Position).Y);
            this.AddMenu("Buy", () => this.Market?.Invoke(false, this.instrumentID));
            this.AddMenu("Sell", () => this.Market?.Invoke(true, this.instrumentID));
            this.AddMenu("Buy Limit", () => this.Order?.Invoke(false, false, this.clickPrice, this.instrumentID));
            this.AddMenu("Sell Limit", () => this.Order?.Invoke(false, true, this.clickPrice, this.instrumentID));
            this.AddMenu("Buy Stop", () => this.Order?.Invoke(true, false, this.clickPrice, this.instrumentID));
            this.AddMenu("Sell Stop", () => this.Order?.Invoke(true, true, this.clickPrice, this.instrumentID));
            // The codes the client's CommonEvent handler takes; 9 and 10 carry the clicked price.
            string[] common = { "3 Price window", "4 Price activity", "5 Position history", "6 Signals", "7 Remove limit", "8 Remove stop", "9 Limit here", "10 Stop here", "11 Instrument info", "12 Statistics" };
            foreach (string item in common)
            {
                string code = item.Split(' ')[0];
                this.AddMenu(item.Substring(code.Length + 1), () => this.CommonEvent?.Invoke(this.instrumentID, code, this.clickPrice.ToString(CultureInfo.CurrentCulture)));
            }
            this.AddMenu("Close info panel", this.Designer.StatisticControl.Close);
        }

        private void AddMenu(string text, Action action)
        {
            this.ContextMenuStrip.Items.Add(text, null, (s, e) => action());
        }

        // The price at a height of the form, between the highest high and the lowest low held.
        private double PriceAt(int y)
        {
            CandleColumns c = this.ddm.dscdp;
            double high = c.Count == 0 ? this.Designer.PriceLineBid.Value : c["High"].Max();
            double low = c.Count == 0 ? high : c["Low"].Min();
            return Math.Round(high - (high - low) * y / Math.Max(1, this.ClientSize.Height), this.round);
        }

        // A click with a drawing tool chosen places an object of that tool.
        protected override void OnMouseClick(MouseEventArgs e)
        {
            base.OnMouseClick(e);
            ObjectInit tool = this.ToolPanel.CurrentTool;
            if (e.Button == MouseButtons.Left && tool != null)
            {
                BaseObject item = (BaseObject) Activator.CreateInstance(tool.ObjectType);
                item.InitMethod = tool.InitMethod;
                this.Manager.Objects.Add(item);
                this.ToolPanel.CurrentTool = null;
            }
        }

        public void SetLang(LanguageFlug language)
        {
        }

        public void SetAppPath(string path)
        {
            this.AppPath = path;
            this.ddm.AppPath = path;
        }

        // The designer fetches nothing itself: the client fetches and calls DataReady.
        public void SetNetAddress(string address) { }
        public void SetWebPath(string home, string help, string news) { }

        // Panels of the renderer; there are none to show here.
        public void SetVisibility(bool visible) { }
        public void SetGraphicVisibility(bool visible) { }
        public void SetObjectTreeVisibility(bool visible) { }
        public void SetPropertyGridVisibility(bool visible) { }
        public void SetSizeToolboxVisibility(bool visible) { }
        public void SetShowXAxisInLastArea(bool value) { }
        public void SetCursorCross(bool value) { }

        public void SetInfoPanelVisibility(bool visible)
        {
            this.Designer.StatisticControl.Visible = visible;
        }

        public void ShowPriceLineBid(bool visible)
        {
            this.Designer.PriceLineBid.Visible = visible;
        }

        public void ShowPriceLineAsk(bool visible)
        {
            this.Designer.PriceLineAsk.Visible = visible;
        }

        public void SetAutoscale(bool value)
        {
            this.Designer.Chart.MainArea.AxisY.AutoScale = value;
        }

        public void SetScaleYLeft(bool value)
        {
            this.ScaleYLeft = value;
        }

        public void ShowGridX(bool value)
        {
            this.Designer.QuararaSkin.AxisX.MinorTick.Visible = value;
        }

        public void ShowGridY(bool value)
        {
            this.GridYVisible = value;
        }

        public void SetGraphic(string id, string interval, string dispCode, double spread, string kind, int round)
        {
            this.instrumentID = id;
            this.round = round;
            this.Text = dispCode;
            this.ddm.SetGraphic(id, spread, interval);
            this.Manager.Objects.Clear();
            this.OpenDrawing(this.DrawingFile);
        }

        public void SetInterval(string interval)
        {
            this.ddm.SetInterval(interval);
        }

        public void SetTickGraph()
        {
            this.ddm.SetInterval("0");
        }

        public void DataReady(string data)
        {
            this.ddm.DataReady(data);
            this.Designer.NeedRebind();
        }

        public void SetBidAsk(double bid, double ask, DateTime serverTime, bool update)
        {
            this.Designer.PriceLineBid.Value = bid;
            this.Designer.PriceLineAsk.Value = ask;
            if (update)
            {
                this.ddm.Update(bid, ask, serverTime);
            }
        }

        public void updateChartData(double bid, double ask)
        {
            this.ddm.Update(bid, ask, DateTime.MinValue);
        }

        public void setBidChart()
        {
            this.ddm.Show(BidAskState.Bid);
        }

        public void setAskChart()
        {
            this.ddm.Show(BidAskState.Ask);
        }

        // The position's levels and their refusals, which the renderer draws; nothing drawn here.
        public void SetLSP(double limit, double stop, double averPrice, bool hasPosition) { }
        public void SetLSfailed(byte limit, byte stop) { }

        public void SetSaveCache()
        {
            this.ddm.SaveCache(this.AppPath);
        }

        private string DrawingFile
        {
            get { return this.AppPath == "" || this.instrumentID == "" || this.dontSaveCache ? "" : Path.Combine(this.AppPath, "Chart", "Cache", this.instrumentID + ".chw"); }
        }

        public void SetSaveDrawing()
        {
            this.UserSaveDrawing(this.DrawingFile);
        }

        private static bool IsFile(string fileName)
        {
            return Path.GetExtension(fileName ?? "") != "";
        }

        // A drawing file: one object a line, as type,init method,colour (ARGB).
        public void UserSaveDrawing(string fileName)
        {
            if (IsFile(fileName))
            {
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(fileName)));
                File.WriteAllLines(fileName, this.Manager.Objects.Select(o => o.GetType().FullName + "," + o.InitMethod + "," + o.LinePen.Color.ToArgb()));
            }
        }

        public void UserOpenDrawing(string fileName)
        {
            if (IsFile(fileName) && File.Exists(fileName))
            {
                this.Manager.Objects.Clear();
                this.OpenDrawing(fileName);
            }
        }

        private void OpenDrawing(string fileName)
        {
            if (!IsFile(fileName) || !File.Exists(fileName))
            {
                return;
            }
            foreach (string[] f in File.ReadAllLines(fileName).Select(l => l.Split(',')).Where(f => f.Length == 3))
            {
                Type type = typeof(BaseObject).Assembly.GetType(f[0]);
                if (type != null && typeof(BaseObject).IsAssignableFrom(type))
                {
                    BaseObject item = (BaseObject) Activator.CreateInstance(type);
                    item.InitMethod = f[1];
                    item.LinePen.Color = Color.FromArgb(int.Parse(f[2], CultureInfo.InvariantCulture));
                    this.Manager.Objects.Add(item);
                }
            }
        }

        // With no selection, the object placed last.
        public void DeleteObject()
        {
            if (this.Manager.Objects.Count > 0)
            {
                this.Manager.Objects.RemoveAt(this.Manager.Objects.Count - 1);
            }
        }

        public void SaveScreenshot(string fileName)
        {
            if (!IsFile(fileName) || this.Width == 0 || this.Height == 0)
            {
                return;
            }
            ImageFormat format;
            switch (Path.GetExtension(fileName).ToLowerInvariant())
            {
                case ".bmp": format = ImageFormat.Bmp; break;
                case ".gif": format = ImageFormat.Gif; break;
                case ".jpg": case ".jpeg": format = ImageFormat.Jpeg; break;
                case ".tif": case ".tiff": format = ImageFormat.Tiff; break;
                default: format = ImageFormat.Png; break;
            }
            using (Bitmap image = this.Designer.Image())
            {
                image.Save(fileName, format);
            }
        }

        public void RunFormulaEditor()
        {
            this.Designer.DefaultFormulas = this.Designer.EditFormulas(this.Designer.DefaultFormulas);
        }

        // The label colour of the chart's skin.
        public void ShowColors()
        {
            using (ColorDialog dialog = new ColorDialog { Color = this.Designer.QuararaSkin.AxisX.LabelBrush.Color })
            {
                if (dialog.ShowDialog() == DialogResult.OK)
                {
                    this.Designer.QuararaSkin.AxisX.LabelBrush.Color = dialog.Color;
                    this.Designer.SkinModified();
                }
            }
        }

        public void Skin_saveToFile()
        {
            if (this.AppPath != "")
            {
                this.Skin_saveToUserFile(Path.Combine(this.AppPath, "Chart", "ChartSkin.chs"));
            }
        }

        public void Skin_saveToUserFile(string fileName)
        {
            if (IsFile(fileName))
            {
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(fileName)));
                using (StreamWriter writer = new StreamWriter(fileName))
                {
                    new XmlSerializer(typeof(Skin_HolderClass)).Serialize(writer, new Skin_HolderClass(this.Designer.QuararaSkin));
                }
            }
        }

        public void OpenSkinFromFile(string fileName)
        {
            if (IsFile(fileName) && File.Exists(fileName))
            {
                using (StreamReader reader = new StreamReader(fileName))
                {
                    ApplyLoadedSkin((Skin_HolderClass) new XmlSerializer(typeof(Skin_HolderClass)).Deserialize(reader), this.Designer.QuararaSkin);
                }
                this.Designer.SkinModified();
            }
        }

        public static void ApplyLoadedSkin(Skin_HolderClass holder, FormulaSkin skin)
        {
            skin.RowBrush1.Color = Color.FromArgb(holder.RowBrush1);
            skin.RowBrush2.Color = Color.FromArgb(holder.RowBrush2);
            skin.RowBrush3.Color = Color.FromArgb(holder.RowBrush3);
            skin.AxisX.LabelBrush.Color = Color.FromArgb(holder.LabelColor);
            skin.AxisX.MajorTick.LinePen.Color = Color.FromArgb(holder.MajorTickColor);
            skin.AxisX.MinorTick.Visible = holder.MinorTickVisible;
        }

        /// <summary>
        /// A skin's colours as ARGB numbers, as skin files hold them.
        /// </summary>
        public class Skin_HolderClass
        {
            public int RowBrush1, RowBrush2, RowBrush3, LabelColor, MajorTickColor;
            public bool MinorTickVisible;

            public Skin_HolderClass()
            {
            }

            public Skin_HolderClass(FormulaSkin skin)
            {
                this.RowBrush1 = skin.RowBrush1.Color.ToArgb();
                this.RowBrush2 = skin.RowBrush2.Color.ToArgb();
                this.RowBrush3 = skin.RowBrush3.Color.ToArgb();
                this.LabelColor = skin.AxisX.LabelBrush.Color.ToArgb();
                this.MajorTickColor = skin.AxisX.MajorTick.LinePen.Color.ToArgb();
                this.MinorTickVisible = skin.AxisX.MinorTick.Visible;
            }
        }
    }

    public class ObjectManager
    {
        public readonly List<BaseObject> Objects = new List<BaseObject>();
    }

    public class ObjectToolPanel
    {
        public ObjectInit CurrentTool;

        // The tool the next click on the chart places.
        public void WPF_SetButton(ObjectInit tool)
        {
            this.CurrentTool = tool;
        }
    }

    public class PriceLine
    {
        public string Label = "";
        public double Value;
        public bool Visible;
    }

    /// <summary>
    /// The statistics table of the chart: its colours.
    /// </summary>
    public class StatisticPanel
    {
        public SkinBrush[] RowBrushs = { new SkinBrush(), new SkinBrush(), new SkinBrush() };
        public Color ForeColor;
        public Color FrameColor;
        public bool Visible;

        public event EventHandler OnClose;

        internal void Close()
        {
            this.Visible = false;
            this.OnClose?.Invoke(this, EventArgs.Empty);
        }
    }

    /// <summary>
    /// The chart inside the form: its settings, and its main area's price bars from the data
    /// manager's candles.
    /// </summary>
    public class ChartDesigner
    {
        private readonly ObjectDesignerForm form;
        public int StockBars;
        public readonly PriceLine PriceLineBid = new PriceLine();
        public readonly PriceLine PriceLineAsk = new PriceLine();
        public ScaleType ScaleType;
        public StockRenderType StockRenderType;
        public int AreaCount = 1;
        public string OverlayFormulas = "";
        public string DefaultFormulas = "";
        public LatestValueType LatestValueType;
        public bool LimitStopPositionVisible;
        public FormulaSkin QuararaSkin = FormulaSkin.BlueRed;
        public readonly StatisticPanel StatisticControl = new StatisticPanel();
        public DateTime EndTime;
        public readonly ChartView Chart;

        public event EventHandler FormulaSkinModified;

        internal ChartDesigner(ObjectDesignerForm form)
        {
            this.form = form;
            this.Chart = new ChartView(form.ddm);
        }

        internal void SkinModified()
        {
            this.FormulaSkinModified?.Invoke(this, EventArgs.Empty);
        }

        public void NeedRebind()
        {
            this.form.Invalidate();
        }

        public void NeedRefresh()
        {
            this.form.Invalidate();
        }

        public void EditOverlay()
        {
            this.OverlayFormulas = this.EditFormulas(this.OverlayFormulas);
        }

        // The formula list ("#" between formulas) as the library's formula manager edits it.
        internal string EditFormulas(string formulas)
        {
            using (FormulaManager manager = new FormulaManager { CurrentFormulas = formulas })
            {
                return manager.ShowForm() == DialogResult.OK ? manager.CurrentFormulas : formulas;
            }
        }

        internal Bitmap Image()
        {
            Bitmap image = new Bitmap(Math.Max(1, this.form.Width), Math.Max(1, this.form.Height));
            this.form.DrawToBitmap(image, new Rectangle(Point.Empty, image.Size));
            return image;
        }

        private PrintDocument Document()
        {
            PrintDocument document = new PrintDocument();
            document.PrintPage += (s, e) =>
            {
                using (Bitmap image = this.Image())
                {
                    e.Graphics.DrawImage(image, e.MarginBounds.Location);
                }
            };
            return document;
        }

        public void PrintPreview()
        {
            using (PrintPreviewDialog dialog = new PrintPreviewDialog { Document = this.Document() })
            {
                dialog.ShowDialog();
            }
        }

        public void Print()
        {
            this.Document().Print();
        }
    }

    public class ChartView
    {
        public readonly ChartArea MainArea;
        private readonly ChartDataManager ddm;

        internal ChartView(ChartDataManager ddm)
        {
            this.ddm = ddm;
            this.MainArea = new ChartArea(this);
        }

        // The engine's provider over the candles held now.
        public IDataProvider DataProvider
        {
            get { return new StockDataProvider("", this.ddm.dscdp.ProviderColumns()); }
        }
    }

    public class ChartAxisY
    {
        public bool AutoScale = true;
    }

    public class ChartAxisX
    {
        private readonly ChartView chart;

        internal ChartAxisX(ChartView chart)
        {
            this.chart = chart;
        }

        // Every bar is in view: from the first candle to the last.
        public DateTime StartTime
        {
            get { return this.Bound(d => d.First()); }
        }

        public DateTime EndTime
        {
            get { return this.Bound(d => d.Last()); }
        }

        private DateTime Bound(Func<double[], double> pick)
        {
            double[] dates = this.chart.DataProvider["DATE"];
            return dates.Length == 0 ? DateTime.MinValue : DateTime.FromOADate(pick(dates));
        }
    }

    public class ChartArea
    {
        private readonly ChartView chart;
        public readonly ChartAxisX AxisX;
        public readonly ChartAxisY AxisY = new ChartAxisY();

        internal ChartArea(ChartView chart)
        {
            this.chart = chart;
            this.AxisX = new ChartAxisX(chart);
        }

        // The main area's series: the price bars.
        public FormulaData[] FormulaDataArray
        {
            get { return new PriceBars().Run(this.chart.DataProvider).Data; }
        }

        private class PriceBars : FormulaBase
        {
            public override string LongName
            {
                get { return "Price bars of the chart"; }
            }

            public override string Description
            {
                get { return ""; }
            }

            public override FormulaPackage Run(IDataProvider DP)
            {
                this.DataProvider = DP;
                return new FormulaPackage(new[] { this.STOCK }, "");
            }
        }
    }
}
