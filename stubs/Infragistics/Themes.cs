// Stand-in for the Infragistics WPF resource washer, which no registry serves: only the members the
// client's skin manager calls. WashResources recolours every brush of SourceDictionary with
// WashColor, always starting from the brush first found under each key.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;

namespace Infragistics.Windows.Themes
{
    public enum WashMode { SoftLightBlend, HueSaturationReplacement }

    public class ResourceWasher
    {
        private readonly Dictionary<object, Brush> originals = new Dictionary<object, Brush>();
        private ResourceDictionary sourceDictionary;

        public ResourceDictionary SourceDictionary
        {
            get { return sourceDictionary; }
            set { sourceDictionary = value; originals.Clear(); }
        }

        public Color WashColor { get; set; }
        public WashMode WashMode { get; set; }

        public void WashResources()
        {
            if (SourceDictionary == null) return;
            foreach (object key in SourceDictionary.Keys.Cast<object>().ToList())
            {
                if (!(SourceDictionary[key] is Brush brush)) continue;
                if (!originals.TryGetValue(key, out Brush original)) originals[key] = original = brush;
                SourceDictionary[key] = Wash(original);
            }
        }

        private Brush Wash(Brush brush)
        {
            if (brush is SolidColorBrush solid) return new SolidColorBrush(Wash(solid.Color));
            if (!(brush is GradientBrush gradient)) return brush;
            GradientBrush washed = gradient.Clone();
            foreach (GradientStop stop in washed.GradientStops) stop.Color = Wash(stop.Color);
            return washed;
        }

        // Soft light: each channel c of the colour is lit by the wash channel w as
        // (1 - 2w)c² + 2wc. Hue/saturation replacement: the wash colour's hue and saturation with
        // the colour's own lightness. The colour's alpha is kept.
        private Color Wash(Color color)
        {
            if (WashMode == WashMode.SoftLightBlend)
                return Color.FromArgb(color.A, SoftLight(color.R, WashColor.R), SoftLight(color.G, WashColor.G), SoftLight(color.B, WashColor.B));
            ToHsl(WashColor, out double hue, out double saturation, out _);
            ToHsl(color, out _, out _, out double lightness);
            return FromHsl(color.A, hue, saturation, lightness);
        }

        private static byte SoftLight(byte channel, byte wash)
        {
            double c = channel / 255.0, w = wash / 255.0;
            return (byte)Math.Round(255 * ((1 - 2 * w) * c * c + 2 * w * c));
        }

        private static void ToHsl(Color color, out double hue, out double saturation, out double lightness)
        {
            double r = color.R / 255.0, g = color.G / 255.0, b = color.B / 255.0;
            double max = Math.Max(r, Math.Max(g, b)), min = Math.Min(r, Math.Min(g, b)), delta = max - min;
            lightness = (max + min) / 2;
            saturation = delta == 0 ? 0 : delta / (1 - Math.Abs(2 * lightness - 1));
            if (delta == 0) hue = 0;
            else if (max == r) hue = 60 * (((g - b) / delta + 6) % 6);
            else if (max == g) hue = 60 * ((b - r) / delta + 2);
            else hue = 60 * ((r - g) / delta + 4);
        }

        private static Color FromHsl(byte alpha, double hue, double saturation, double lightness)
        {
            double chroma = (1 - Math.Abs(2 * lightness - 1)) * saturation;
            double x = chroma * (1 - Math.Abs(hue / 60 % 2 - 1)), m = lightness - chroma / 2;
            double r = 0, g = 0, b = 0;
            switch ((int)(hue / 60) % 6)
            {
                case 0: r = chroma; g = x; break;
                case 1: r = x; g = chroma; break;
                case 2: g = chroma; b = x; break;
                case 3: g = x; b = chroma; break;
                case 4: r = x; b = chroma; break;
                default: r = chroma; b = x; break;
            }
            return Color.FromArgb(alpha, Channel(r + m), Channel(g + m), Channel(b + m));
        }

        private static byte Channel(double value) => (byte)Math.Round(255 * Math.Max(0, Math.Min(1, value)));
    }
}
