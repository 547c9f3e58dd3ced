using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;

namespace BridgeSectionMenu.Controls
{
    /// <summary>
    /// Mark spacing and labels shared by the two ruler strips of the pier section window.
    /// </summary>
    internal static class GridScale
    {
        /// <summary>
        /// Marks stand at least this many pixels apart, so the labels do not run into each other.
        /// </summary>
        private const int MinSpacing = 50;

        /// <summary>
        /// Values between a and b (in either order) at the multiples of a 1, 2 or 5 × 10^n step, the
        /// smallest step that keeps marks MinSpacing pixels apart over the given length.
        /// </summary>
        public static IEnumerable<double> Ticks(double a, double b, int pixels)
        {
            double lo = Math.Min(a, b), hi = Math.Max(a, b);
            if (pixels <= 0 || !(hi > lo) || double.IsInfinity(hi - lo)) yield break;
            double step = Step((hi - lo) * MinSpacing / pixels);
            for (double i = Math.Ceiling(lo / step); i * step <= hi; i++)
                yield return i * step;
        }

        private static double Step(double least)
        {
            double power = Math.Pow(10, Math.Floor(Math.Log10(least)));
            foreach (var m in new[] { 1.0, 2.0, 5.0 })
                if (m * power >= least) return m * power;
            return 10 * power;
        }

        public static string Format(double value)
        {
            return value.ToString("0.###", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// The strips take the view's background, so marks are drawn in white on a dark one and
        /// in black on a light one.
        /// </summary>
        public static Color MarkColor(Color back)
        {
            return back.GetBrightness() < 0.5f ? Color.White : Color.Black;
        }
    }
}
