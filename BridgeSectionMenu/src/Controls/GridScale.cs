using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;
using BridgeSectionMenu.Layers;
using Topomatic.Cad.View;

namespace BridgeSectionMenu.Controls
{
    /// <summary>
    /// A ruler strip docked beside a pier section view: redrawn with the view, it marks and labels
    /// the view's values where the view shows them.
    /// </summary>
    public abstract class SectionRuler : Control
    {
        protected SectionRuler()
        {
            DoubleBuffered = true;
        }

        /// <summary>
        /// The layer whose view the ruler follows; nothing is drawn until it is set.
        /// </summary>
        public SectionLayer SectionLayer { get; set; }

        /// <summary>
        /// Attached to the view's Paint, so the ruler is redrawn with every pan or zoom of the view.
        /// </summary>
        public void DoPaint(object sender, PaintEventArgs e)
        {
            Invalidate();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            var view = SectionLayer?.CadView;
            if (view == null || view.IsDisposed) return;
            var color = GridScale.MarkColor(BackColor);
            using (var pen = new Pen(color))
            using (var brush = new SolidBrush(color))
                PaintMarks(e.Graphics, view, pen, brush);
        }

        /// <summary>
        /// Draws the marks, their labels and the edge line facing the view.
        /// </summary>
        protected abstract void PaintMarks(Graphics graphics, CadView view, Pen pen, Brush brush);
    }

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
