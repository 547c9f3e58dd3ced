using System.Drawing;
using System.Windows.Forms;
using BridgeSectionMenu.Layers;
using Topomatic.Cad.Foundation;

namespace BridgeSectionMenu.Controls
{
    /// <summary>
    /// Elevation ruler docked at the left of a pier section view: marks and labels the view's
    /// vertical (elevation) values at the rows where the view shows them.
    /// </summary>
    public class VerticalGrid : Control
    {
        public VerticalGrid()
        {
            Width = 64;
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
            // Row 0 of the ruler lies this many rows below row 0 of the view.
            int shift = PointToScreen(Point.Empty).Y - view.PointToScreen(Point.Empty).Y;
            double top = view.UnProjectPoint(new Point(0, shift)).Y;
            double bottom = view.UnProjectPoint(new Point(0, shift + Height)).Y;
            var color = GridScale.MarkColor(BackColor);
            using (var pen = new Pen(color))
            using (var brush = new SolidBrush(color))
            {
                foreach (var value in GridScale.Ticks(bottom, top, Height))
                {
                    float y = (float)view.ProjectPoint(new Vector3D(0, value, 0)).Y - shift;
                    e.Graphics.DrawLine(pen, Width - 8, y, Width, y);
                    e.Graphics.DrawString(GridScale.Format(value), Font, brush, 2, y - Font.Height / 2f);
                }
                e.Graphics.DrawLine(pen, Width - 1, 0, Width - 1, Height);
            }
        }
    }
}
