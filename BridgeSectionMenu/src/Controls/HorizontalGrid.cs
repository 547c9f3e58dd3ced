using System.Drawing;
using Topomatic.Cad.Foundation;
using Topomatic.Cad.View;

namespace BridgeSectionMenu.Controls
{
    /// <summary>
    /// Distance ruler docked under a pier section view: marks and labels the view's horizontal
    /// values (distance along the section line) at the columns where the view shows them.
    /// </summary>
    public class HorizontalGrid : SectionRuler
    {
        public HorizontalGrid()
        {
            Height = 24;
        }

        protected override void PaintMarks(Graphics graphics, CadView view, Pen pen, Brush brush)
        {
            // Column 0 of the ruler lies this many columns right of column 0 of the view (negative
            // where the ruler also runs under the elevation ruler).
            int shift = PointToScreen(Point.Empty).X - view.PointToScreen(Point.Empty).X;
            double left = view.UnProjectPoint(new Point(shift, 0)).X;
            double right = view.UnProjectPoint(new Point(shift + Width, 0)).X;
            foreach (var value in GridScale.Ticks(left, right, Width))
            {
                float x = (float)view.ProjectPoint(new Vector3D(value, 0, 0)).X - shift;
                graphics.DrawLine(pen, x, 0, x, 8);
                graphics.DrawString(GridScale.Format(value), Font, brush, x + 2, 8);
            }
            graphics.DrawLine(pen, 0, 0, Width, 0);
        }
    }
}
