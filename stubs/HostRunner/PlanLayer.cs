// Stand-in of the CAD host's plan presentation of project models: draws alignments and surfaces simply in a CadView.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Topomatic.Cad.Foundation;
using Topomatic.Cad.View;
using Topomatic.Dwg.Entities;

namespace HostRunner
{
    /// <summary>
    /// Draws the given parts of the project: alignment plans with ticks every 20 m and surface
    /// points coloured from low (blue) to high (brown). Drawings are shown by drawing layers.
    /// </summary>
    internal sealed class PlanLayer : CadViewLayer
    {
        private static readonly Guid PlanGuid = new Guid("{6B1F8F2A-4E77-4C53-9B7B-2C1E0D7A9F10}");
        private readonly LoadedProject _project;
        private readonly Func<LoadedItem, bool> _filter;

        public PlanLayer(LoadedProject project, Func<LoadedItem, bool> filter = null)
        {
            _project = project;
            _filter = filter ?? (item => true);
        }

        public override Guid LayerGuid => PlanGuid;
        public override string Name => "План проекта";

        private IEnumerable<LoadedItem> Items => _project.Items.Where(_filter);

        protected override bool OnGetLimits(out BoundingBox2D limits)
        {
            var points = new List<Vector2D>();
            foreach (var item in Items)
            {
                if (item.Alignment != null) points.AddRange(item.Alignment.Plan.Select(p => new Vector2D(p[0], p[1])));
                if (item.Surface != null) points.AddRange(item.Surface.Points.Select(p => new Vector2D(p[0], p[1])));
            }
            limits = points.Count == 0 ? BoundingBox2D.Empty : BoundingBox2D.CreateFromPoints(points);
            return points.Count > 0;
        }

        protected override void OnPaint(CadPen pen)
        {
            foreach (var item in Items.Where(i => i.Surface != null)) PaintSurface(pen, item.Surface);
            foreach (var item in Items.Where(i => i.Alignment != null)) PaintAlignment(pen, item.Alignment);
        }

        private void PaintSurface(CadPen pen, SurfaceData surface)
        {
            if (surface.Points.Count == 0) return;
            var min = surface.Points.Min(p => p[2]);
            var max = surface.Points.Max(p => p[2]);
            var size = 1.5 / Math.Max(1e-9, CadView?.ViewScale ?? 1.0) * 2;
            var project = string.Equals(surface.Role, "project", StringComparison.OrdinalIgnoreCase);
            foreach (var p in surface.Points)
            {
                var t = max > min ? (p[2] - min) / (max - min) : 0.5;
                pen.Color = project ? Color.FromArgb(230, 90, 200) : Color.FromArgb((int)(60 + 120 * t), (int)(120 + 40 * t), (int)(220 - 160 * t));
                var c = new Vector2D(p[0], p[1]);
                pen.BeginDraw();
                pen.DrawLine(c - new Vector2D(size, 0), c + new Vector2D(size, 0));
                pen.DrawLine(c - new Vector2D(0, size), c + new Vector2D(0, size));
                pen.EndDraw();
            }
        }

        private void PaintAlignment(CadPen pen, AlignmentData alignment)
        {
            var plan = alignment.Plan.Select(p => new Vector2D(p[0], p[1])).ToList();
            if (plan.Count < 2) return;
            pen.Color = Color.Red;
            pen.Width = 2f;
            pen.BeginDraw();
            for (var i = 1; i < plan.Count; i++) pen.DrawLine(plan[i - 1], plan[i]);
            // Ticks across the axis every 20 m of station.
            var tick = 3.0;
            double station = 0.0, next = 0.0;
            for (var i = 1; i < plan.Count; i++)
            {
                var a = plan[i - 1];
                var d = plan[i] - a;
                var length = d.Length;
                if (length <= 0) continue;
                var dir = d / length;
                var normal = new Vector2D(-dir.Y, dir.X);
                while (next <= station + length + 1e-9)
                {
                    var p = a + dir * (next - station);
                    pen.DrawLine(p - normal * tick, p + normal * tick);
                    next += 20.0;
                }
                station += length;
            }
            pen.EndDraw();
            pen.Reset();
        }
    }
}
