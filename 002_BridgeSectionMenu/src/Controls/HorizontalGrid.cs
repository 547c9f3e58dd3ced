using System.Drawing;
using System.Windows.Forms;
using BridgeSectionMenu.Layers;
using Topomatic.Cad.Foundation;

namespace BridgeSectionMenu.Controls
{
    /// <summary>
    /// Distance ruler docked under a pier section view: marks and labels the view's horizontal
    /// values (distance along the section line) at the columns where the view shows them.
    /// </summary>
    public class HorizontalGrid : Control
    {
        public HorizontalGrid()
        {
            Height = 24;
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
            // Column 0 of the ruler lies this many columns right of column 0 of the view (negative
            // where the ruler also runs under the elevation ruler).
            int shift = PointToScreen(Point.Empty).X - view.PointToScreen(Point.Empty).X;
            double left = view.UnProjectPoint(new Point(shift, 0)).X;
            double right = view.UnProjectPoint(new Point(shift + Width, 0)).X;
            var color = GridScale.MarkColor(BackColor);
            using (var pen = new Pen(color))
            using (var brush = new SolidBrush(color))
            {
                foreach (var value in GridScale.Ticks(left, right, Width))
                {
                    float x = (float)view.ProjectPoint(new Vector3D(value, 0, 0)).X - shift;
                    e.Graphics.DrawLine(pen, x, 0, x, 8);
                    e.Graphics.DrawString(GridScale.Format(value), Font, brush, x + 2, 8);
                }
                e.Graphics.DrawLine(pen, 0, 0, Width, 0);
            }
        }
    }
}
