using System.Drawing;
using Topomatic.Cad.Foundation;
using Topomatic.Cad.View;

namespace BridgeSectionMenu.Controls
{
    /// <summary>
    /// Elevation ruler docked at the left of a pier section view: marks and labels the view's
    /// vertical (elevation) values at the rows where the view shows them.
    /// </summary>
    public class VerticalGrid : SectionRuler
    {
        public VerticalGrid()
        {
            Width = 64;
        }

        protected override void PaintMarks(Graphics graphics, CadView view, Pen pen, Brush brush)
        {
            // Row 0 of the ruler lies this many rows below row 0 of the view.
            int shift = PointToScreen(Point.Empty).Y - view.PointToScreen(Point.Empty).Y;
            double top = view.UnProjectPoint(new Point(0, shift)).Y;
            double bottom = view.UnProjectPoint(new Point(0, shift + Height)).Y;
            foreach (var value in GridScale.Ticks(bottom, top, Height))
            {
                float y = (float)view.ProjectPoint(new Vector3D(0, value, 0)).Y - shift;
                graphics.DrawLine(pen, Width - 8, y, Width, y);
                graphics.DrawString(GridScale.Format(value), Font, brush, 2, y - Font.Height / 2f);
            }
            graphics.DrawLine(pen, Width - 1, 0, Width - 1, Height);
        }
    }
}
