// Stand-in of the CAD host's API: drawing colour (index colour, true colour, ByLayer/ByBlock/Background) and transparency.
using System;
using System.Drawing;

namespace Topomatic.Cad.Foundation
{
    /// <summary>
    /// A DWG colour. Compressed value: 0..256 is the colour index (0 ByBlock, 256 ByLayer),
    /// 0x01000000 | RGB a true colour, 0x02000000 the background colour.
    /// </summary>
    public struct CadColor : IEquatable<CadColor>
    {
        private const int TrueColorFlag = 0x01000000;
        private const int BackgroundValue = 0x02000000;
        private const int ByBlockIndex = 0;
        private const int ByLayerIndex = 256;

        private readonly int _value;

        private CadColor(int compressed, bool raw) { _value = compressed; }

        public CadColor(int colorIndex)
        {
            if (colorIndex < 0 || colorIndex > 256) throw new ArgumentOutOfRangeException(nameof(colorIndex));
            _value = colorIndex;
        }

        public CadColor(Color color)
        {
            _value = TrueColorFlag | (color.R << 16) | (color.G << 8) | color.B;
        }

        public static CadColor ByLayer => new CadColor(ByLayerIndex);
        public static CadColor ByBlock => new CadColor(ByBlockIndex);
        public static CadColor Background => new CadColor(BackgroundValue, true);
        public static CadColor White => new CadColor(7);

        public bool IsByLayer => _value == ByLayerIndex;
        public bool IsByBlock => _value == ByBlockIndex;
        public bool IsBackground => _value == BackgroundValue;
        public bool IsTrueColor => (_value & TrueColorFlag) != 0 && _value != BackgroundValue;
        /// <summary>The colour index, or -1 for a true or background colour.</summary>
        public int ColorIndex => _value <= 256 ? _value : -1;

        public int ToCompressValue() => _value;

        public static CadColor FromCompressValue(int value)
        {
            if (value == BackgroundValue || (value >= 0 && value <= 256) || (value & ~0xFFFFFF) == TrueColorFlag)
                return new CadColor(value, true);
            throw new ArgumentOutOfRangeException(nameof(value));
        }

        /// <summary>The colour as shown: colour index 7 (and ByLayer/ByBlock/Background where asked) follows the background.</summary>
        public static Color VisualColor(CadColor color, bool darkBackground, bool resolveByLayer, bool resolveByBlock)
        {
            var foreground = darkBackground ? Color.White : Color.Black;
            if (color.IsTrueColor) return Color.FromArgb((color._value >> 16) & 0xFF, (color._value >> 8) & 0xFF, color._value & 0xFF);
            if (color.IsBackground) return darkBackground ? Color.Black : Color.White;
            if (color.IsByLayer) return resolveByLayer ? foreground : Color.Empty;
            if (color.IsByBlock) return resolveByBlock ? foreground : Color.Empty;
            if (color._value == 7) return foreground;
            return IndexToRgb(color._value);
        }

        /// <summary>Colour of an index 1..255: 1-9 fixed, 10-249 hue rings of 15 degrees with five shades and a pale variant, 250-255 greys.</summary>
        public static Color IndexToRgb(int index)
        {
            switch (index)
            {
                case 1: return Color.FromArgb(255, 0, 0);
                case 2: return Color.FromArgb(255, 255, 0);
                case 3: return Color.FromArgb(0, 255, 0);
                case 4: return Color.FromArgb(0, 255, 255);
                case 5: return Color.FromArgb(0, 0, 255);
                case 6: return Color.FromArgb(255, 0, 255);
                case 7: return Color.FromArgb(255, 255, 255);
                case 8: return Color.FromArgb(128, 128, 128);
                case 9: return Color.FromArgb(192, 192, 192);
            }
            if (index >= 250 && index <= 255)
            {
                int g = (int)Math.Round(51 + (index - 250) * 40.8);
                return Color.FromArgb(g, g, g);
            }
            if (index < 10 || index > 249) return Color.Black;
            double hue = (index / 10 - 1) * 15.0;
            int shade = (index % 10) / 2;
            bool pale = index % 2 == 1;
            double[] values = { 1.0, 0.65, 0.5, 0.3, 0.15 };
            double v = values[shade];
            double s = pale ? 0.5 : 1.0;
            return FromHsv(hue, s, v);
        }

        private static Color FromHsv(double h, double s, double v)
        {
            double c = v * s;
            double x = c * (1 - Math.Abs(h / 60.0 % 2 - 1));
            double m = v - c;
            double r, g, b;
            if (h < 60) { r = c; g = x; b = 0; }
            else if (h < 120) { r = x; g = c; b = 0; }
            else if (h < 180) { r = 0; g = c; b = x; }
            else if (h < 240) { r = 0; g = x; b = c; }
            else if (h < 300) { r = x; g = 0; b = c; }
            else { r = c; g = 0; b = x; }
            return Color.FromArgb((int)Math.Round((r + m) * 255), (int)Math.Round((g + m) * 255), (int)Math.Round((b + m) * 255));
        }

        public static bool operator ==(CadColor a, CadColor b) => a._value == b._value;
        public static bool operator !=(CadColor a, CadColor b) => a._value != b._value;
        public bool Equals(CadColor other) => _value == other._value;
        public override bool Equals(object obj) => obj is CadColor c && c._value == _value;
        public override int GetHashCode() => _value;

        public override string ToString()
        {
            if (IsByLayer) return "ByLayer";
            if (IsByBlock) return "ByBlock";
            if (IsBackground) return "Background";
            if (IsTrueColor) return string.Format("{0},{1},{2}", (_value >> 16) & 0xFF, (_value >> 8) & 0xFF, _value & 0xFF);
            return _value.ToString();
        }
    }

    /// <summary>Transparency as an alpha value, 255 = opaque.</summary>
    public struct Transparency : IEquatable<Transparency>
    {
        public Transparency(int value) { Value = value; }

        public int Value { get; }

        public static Transparency Opaque => new Transparency(255);

        public static bool operator ==(Transparency a, Transparency b) => a.Value == b.Value;
        public static bool operator !=(Transparency a, Transparency b) => a.Value != b.Value;
        public bool Equals(Transparency other) => Value == other.Value;
        public override bool Equals(object obj) => obj is Transparency t && t.Value == Value;
        public override int GetHashCode() => Value;
    }
}
