// Stand-in for the chart designer's skins and chart enums (the designer is a renderer, not to be
// had here): members the client calls only. A skin is the colours the client reads and sets.
namespace ValraNor.Finance
{
    using System.Drawing;

    public enum StockRenderType
    {
        Classical,
        Candles,
        Close,
        Bars
    }

    public enum ScaleType
    {
        None,
        Normal,
        Log,
        Square
    }

    public enum LatestValueType
    {
        Absolute,
        Relative
    }

    // The values are those of the client's own ChartIntervals, which it converts these to.
    public enum ChartIntervals
    {
        Tick = 0,
        min5 = 5,
        hour1 = 21,
        day1 = 31,
        week = 41
    }

    public class SkinBrush
    {
        public Color Color;
    }

    public class SkinPen
    {
        public Color Color;
    }

    public class SkinFont
    {
        public SkinBrush TextBrush = new SkinBrush();
    }

    public class SkinTick
    {
        public bool Visible = true;
        public SkinPen LinePen = new SkinPen();
    }

    public class SkinAxis
    {
        public SkinBrush LabelBrush = new SkinBrush();
        public SkinTick MajorTick = new SkinTick();
        public SkinTick MinorTick = new SkinTick();
    }

    public class FormulaSkin
    {
        public SkinBrush RowBrush1 = new SkinBrush();
        public SkinBrush RowBrush2 = new SkinBrush();
        public SkinBrush RowBrush3 = new SkinBrush();
        public SkinAxis AxisX = new SkinAxis();

        public static Color DefaultDrawingObjectsColor { get; set; } = Color.RoyalBlue;

        // Rows: table, data and name back colours; then the label and frame (major tick) colours.
        private static FormulaSkin Of(Color row1, Color row2, Color row3, Color label, Color frame)
        {
            FormulaSkin skin = new FormulaSkin();
            skin.RowBrush1.Color = row1;
            skin.RowBrush2.Color = row2;
            skin.RowBrush3.Color = row3;
            skin.AxisX.LabelBrush.Color = label;
            skin.AxisX.MajorTick.LinePen.Color = frame;
            skin.AxisX.MinorTick.LinePen.Color = frame;
            return skin;
        }

        public static FormulaSkin Classic
        {
            get { return Of(Color.White, Color.WhiteSmoke, Color.Gainsboro, Color.Black, Color.Gray); }
        }

        public static FormulaSkin GreenWhite
        {
            get { return Of(Color.White, Color.Honeydew, Color.PaleGreen, Color.DarkGreen, Color.ForestGreen); }
        }

        public static FormulaSkin CyanGreen
        {
            get { return Of(Color.Black, Color.DarkSlateGray, Color.Teal, Color.Cyan, Color.Green); }
        }

        public static FormulaSkin OceanBlue
        {
            get { return Of(Color.AliceBlue, Color.LightSteelBlue, Color.SteelBlue, Color.Navy, Color.SteelBlue); }
        }

        public static FormulaSkin RedBlack
        {
            get { return Of(Color.Black, Color.FromArgb(40, 0, 0), Color.DarkRed, Color.White, Color.Red); }
        }

        public static FormulaSkin BlueRed
        {
            get { return Of(Color.White, Color.Lavender, Color.LightSteelBlue, Color.MidnightBlue, Color.IndianRed); }
        }

        public static FormulaSkin DarkGreen
        {
            get { return Of(Color.FromArgb(20, 30, 20), Color.FromArgb(30, 45, 30), Color.DarkOliveGreen, Color.PaleGreen, Color.SeaGreen); }
        }

        public static FormulaSkin DarkBlue
        {
            get { return Of(Color.FromArgb(15, 20, 35), Color.FromArgb(25, 35, 60), Color.MidnightBlue, Color.LightSkyBlue, Color.SteelBlue); }
        }
    }
}

namespace DTLightObjects
{
    // A limit or stop the market refused: which of the two failed.
    public enum CloseMarket : byte
    {
        Undefined = 0,
        OpenMarket = 3
    }
}
