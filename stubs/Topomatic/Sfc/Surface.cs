// Stand-in of the CAD host's API: the terrain surface as a TIN (Delaunay of its points via NetTopologySuite), with elevation, triangle search, sections and change events.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using NetTopologySuite.Geometries;
using NetTopologySuite.Triangulate;
using Topomatic.Cad.Foundation;
using Topomatic.Sfc.Sections;
using Topomatic.Sfc.Style;

namespace Topomatic.Sfc
{
    /// <summary>A node of a surface section: Vertex = (station along the section line, elevation).</summary>
    public class SurfaceSectionNode
    {
        public SurfaceSectionNode(Vector2D vertex, int triangle)
        {
            Vertex = vertex;
            Triangle = triangle;
        }

        public Vector2D Vertex { get; }
        /// <summary>Index of the triangle the node was measured on.</summary>
        public int Triangle { get; }
    }

    /// <summary>Section nodes in station order.</summary>
    public class SurfaceSection : IEnumerable<SurfaceSectionNode>
    {
        internal readonly List<SurfaceSectionNode> Nodes = new List<SurfaceSectionNode>();

        internal SurfaceSection(SectionFlags flags) { Flags = flags; }

        public SectionFlags Flags { get; }
        public int Count => Nodes.Count;
        public SurfaceSectionNode this[int index] => Nodes[index];

        public IEnumerator<SurfaceSectionNode> GetEnumerator() => Nodes.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>The continuous parts of a section, one per stretch where the line runs over the surface.</summary>
    public class SurfaceSections : IEnumerable<SurfaceSection>
    {
        internal readonly List<SurfaceSection> Items = new List<SurfaceSection>();

        public int Count => Items.Count;
        public SurfaceSection this[int index] => Items[index];

        public IEnumerator<SurfaceSection> GetEnumerator() => Items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public partial class Surface : Topomatic.FoundationClasses.UndoObject
    {
        private const double Eps = 1e-9;
        private TriangleGrid _grid;
        private Snapshot _undoSnapshot;
        private readonly Stack<Snapshot> _undo = new Stack<Snapshot>();

        public Surface()
        {
            Points = new SurfacePointArray(this);
            Triangles = new SurfaceTriangleArray(this);
            StructureLines = new SurfaceStructureLines(this);
            Patchs = new SurfacePatchs(this);
            Style = new SurfaceStyle();
        }

        /// <summary>A surface of the given points, triangulated.</summary>
        public static Surface FromPoints(IEnumerable<Vector3D> points)
        {
            var s = new Surface();
            foreach (var p in points) s.Points.Items.Add(new SurfacePoint(p));
            s.Triangulate();
            return s;
        }

        public SurfacePointArray Points { get; }
        public SurfaceTriangleArray Triangles { get; }
        public SurfaceStructureLines StructureLines { get; }
        public SurfacePatchs Patchs { get; }
        public SurfaceStyle Style { get; }
        /// <summary>The drawing the surface belongs to.</summary>
        public Topomatic.Dwg.Drawing Situation { get; set; }
        public string Name { get; set; }

        /// <summary>Raised after a change: at the end of the outermost update, on Invalidate, or on a direct edit outside an update.</summary>
        public event EventHandler Changed;
        /// <summary>Raised after an update was undone.</summary>
        public event EventHandler Undo;

        internal void OnContentChanged()
        {
            _grid = null;
            if (!IsUpdating) Changed?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>Drops the cached search index and raises Changed.</summary>
        public void Invalidate()
        {
            _grid = null;
            Changed?.Invoke(this, EventArgs.Empty);
        }

        public override void BeginUpdate(string caption)
        {
            if (!IsUpdating) _undoSnapshot = new Snapshot(this);
            base.BeginUpdate(caption);
        }

        protected override void OnUpdated()
        {
            if (_undoSnapshot != null) _undo.Push(_undoSnapshot);
            _undoSnapshot = null;
            _grid = null;
            base.OnUpdated();
            Changed?.Invoke(this, EventArgs.Empty);
        }

        public bool CanUndo => _undo.Count > 0;

        /// <summary>Restores the content from before the last completed update and raises Undo.</summary>
        public void UndoLastUpdate()
        {
            if (_undo.Count == 0) return;
            _undo.Pop().Restore(this);
            _grid = null;
            Undo?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>Replaces the triangles by the Delaunay triangulation of the live points (counter-clockwise, patch 0).</summary>
        public void Triangulate()
        {
            var lookup = new Dictionary<Coordinate, int>();
            var coords = new List<Coordinate>();
            for (int i = 0; i < Points.Count; i++)
            {
                var p = Points[i];
                if (p.IsRemoved) continue;
                var c = new Coordinate(p.Vertex.X, p.Vertex.Y);
                if (lookup.ContainsKey(c)) continue;
                lookup[c] = i;
                coords.Add(c);
            }
            Triangles.Items.Clear();
            if (coords.Count >= 3)
            {
                var builder = new DelaunayTriangulationBuilder();
                builder.SetSites(coords);
                var triangles = builder.GetTriangles(new GeometryFactory());
                for (int i = 0; i < triangles.NumGeometries; i++)
                {
                    var cs = triangles.GetGeometryN(i).Coordinates;
                    if (cs.Length < 3) continue;
                    if (!lookup.TryGetValue(cs[0], out var a) || !lookup.TryGetValue(cs[1], out var b) || !lookup.TryGetValue(cs[2], out var c)) continue;
                    double cross = (cs[1].X - cs[0].X) * (cs[2].Y - cs[0].Y) - (cs[1].Y - cs[0].Y) * (cs[2].X - cs[0].X);
                    if (Math.Abs(cross) <= 0) continue;
                    Triangles.Items.Add(cross > 0 ? new SurfaceTriangle { A = a, B = b, C = c } : new SurfaceTriangle { A = a, B = c, C = b });
                }
            }
            OnContentChanged();
        }

        private bool TryTriangle(int index, out Vector3D a, out Vector3D b, out Vector3D c)
        {
            a = b = c = Vector3D.Empty;
            var t = Triangles.Items[index];
            if (t.IsRemoved) return false;
            int n = Points.Items.Count;
            if (t.A < 0 || t.B < 0 || t.C < 0 || t.A >= n || t.B >= n || t.C >= n) return false;
            var pa = Points.Items[t.A];
            var pb = Points.Items[t.B];
            var pc = Points.Items[t.C];
            if (pa.IsRemoved || pb.IsRemoved || pc.IsRemoved) return false;
            a = pa.Vertex; b = pb.Vertex; c = pc.Vertex;
            return true;
        }

        private TriangleGrid Grid
        {
            get
            {
                if (_grid == null || !_grid.Matches(this)) _grid = new TriangleGrid(this);
                return _grid;
            }
        }

        /// <summary>Elevation at a plan point, interpolated in the triangle that holds it; null outside the surface.</summary>
        public double? GetElevation(Vector2D point)
        {
            foreach (var i in Grid.Candidates(point))
            {
                if (!TryTriangle(i, out var a, out var b, out var c)) continue;
                if (Barycentric(point, a, b, c, out var u, out var v, out var w) && u >= -Eps && v >= -Eps && w >= -Eps)
                    return u * a.Z + v * b.Z + w * c.Z;
            }
            return null;
        }

        /// <summary>Index of the live triangle holding the plan point, or -1.</summary>
        public int FindTriangle(Vector2D point)
        {
            foreach (var i in Grid.Candidates(point))
            {
                if (!TryTriangle(i, out var a, out var b, out var c)) continue;
                if (Barycentric(point, a, b, c, out var u, out var v, out var w) && u >= -Eps && v >= -Eps && w >= -Eps) return i;
            }
            return -1;
        }

        private static bool Barycentric(Vector2D p, Vector3D a, Vector3D b, Vector3D c, out double u, out double v, out double w)
        {
            double det = (b.X - a.X) * (c.Y - a.Y) - (c.X - a.X) * (b.Y - a.Y);
            u = v = w = 0;
            if (Math.Abs(det) < 1e-18) return false;
            v = ((p.X - a.X) * (c.Y - a.Y) - (c.X - a.X) * (p.Y - a.Y)) / det;
            w = ((b.X - a.X) * (p.Y - a.Y) - (p.X - a.X) * (b.Y - a.Y)) / det;
            u = 1.0 - v - w;
            return true;
        }

        /// <summary>Adds to result the indices of the live triangles whose plan box meets the box.</summary>
        public void FindTriangles(BoundingBox2D box, List<int> result)
        {
            foreach (var i in Grid.Candidates(box))
            {
                if (!TryTriangle(i, out var a, out var b, out var c)) continue;
                double minX = Math.Min(a.X, Math.Min(b.X, c.X)), maxX = Math.Max(a.X, Math.Max(b.X, c.X));
                double minY = Math.Min(a.Y, Math.Min(b.Y, c.Y)), maxY = Math.Max(a.Y, Math.Max(b.Y, c.Y));
                if (maxX < box.Left || minX > box.Right || maxY < box.Bottom || minY > box.Top) continue;
                result.Add(i);
            }
        }

        /// <summary>The section along the polyline: nodes where it crosses triangle edges and at its own vertices and ends over the surface.</summary>
        public SurfaceSection CreateSection(IList<Vector2D> polyline, SectionFlags flags)
        {
            var section = new SurfaceSection(flags);
            foreach (var part in Fragments(polyline))
                foreach (var node in part)
                    if (section.Nodes.Count == 0 || Math.Abs(section.Nodes[section.Nodes.Count - 1].Vertex.X - node.Vertex.X) > Eps)
                        section.Nodes.Add(node);
            return section;
        }

        public SurfaceSection CreateSection(List<Vector2D> polyline, SectionFlags flags) => CreateSection((IList<Vector2D>)polyline, flags);

        /// <summary>The section split into the stretches where the polyline runs over the surface.</summary>
        public SurfaceSections CreateSections(IList<Vector2D> polyline, SectionFlags flags)
        {
            var result = new SurfaceSections();
            foreach (var part in Fragments(polyline))
            {
                var s = new SurfaceSection(flags);
                s.Nodes.AddRange(part);
                result.Items.Add(s);
            }
            return result;
        }

        public SurfaceSections CreateSections(List<Vector2D> polyline, SectionFlags flags) => CreateSections((IList<Vector2D>)polyline, flags);

        private List<List<SurfaceSectionNode>> Fragments(IList<Vector2D> polyline)
        {
            var fragments = new List<List<SurfaceSectionNode>>();
            if (polyline == null || polyline.Count < 2) return fragments;
            List<SurfaceSectionNode> current = null;
            double lastCovered = double.NaN;
            double station = 0;
            for (int k = 0; k + 1 < polyline.Count; k++)
            {
                var p = polyline[k];
                var q = polyline[k + 1];
                var d = q - p;
                double len = d.Length;
                if (len <= Eps) continue;
                var box = BoundingBox2D.CreateFromPoints(new[] { p, q });
                var intervals = new List<(double t0, double t1, int tri, Vector3D a, Vector3D b, Vector3D c)>();
                foreach (var i in Grid.Candidates(box))
                {
                    if (!TryTriangle(i, out var a, out var b, out var c)) continue;
                    if (ClipToTriangle(p, d, a, b, c, out var t0, out var t1)) intervals.Add((t0, t1, i, a, b, c));
                }
                intervals.Sort((x, y) => x.t0 != y.t0 ? x.t0.CompareTo(y.t0) : x.t1.CompareTo(y.t1));
                foreach (var iv in intervals)
                {
                    double s0 = station + iv.t0 * len;
                    double s1 = station + iv.t1 * len;
                    if (current == null || double.IsNaN(lastCovered) || s0 > lastCovered + 1e-7)
                    {
                        current = new List<SurfaceSectionNode>();
                        fragments.Add(current);
                        lastCovered = s0;
                    }
                    AddNode(current, s0, Elevation(p + d * iv.t0, iv.a, iv.b, iv.c), iv.tri);
                    AddNode(current, s1, Elevation(p + d * iv.t1, iv.a, iv.b, iv.c), iv.tri);
                    lastCovered = Math.Max(lastCovered, s1);
                }
                station += len;
            }
            foreach (var f in fragments) f.Sort((x, y) => x.Vertex.X.CompareTo(y.Vertex.X));
            return fragments;
        }

        private static void AddNode(List<SurfaceSectionNode> list, double station, double z, int tri)
        {
            foreach (var n in list) if (Math.Abs(n.Vertex.X - station) <= 1e-9) return;
            list.Add(new SurfaceSectionNode(new Vector2D(station, z), tri));
        }

        private static double Elevation(Vector2D p, Vector3D a, Vector3D b, Vector3D c)
        {
            Barycentric(p, a, b, c, out var u, out var v, out var w);
            return u * a.Z + v * b.Z + w * c.Z;
        }

        /// <summary>Part [t0, t1] of the segment p + d·t, t in [0, 1], that lies in the plan triangle.</summary>
        private static bool ClipToTriangle(Vector2D p, Vector2D d, Vector3D a, Vector3D b, Vector3D c, out double t0, out double t1)
        {
            t0 = 0; t1 = 1;
            var pts = new[] { a.Pos, b.Pos, c.Pos };
            double orient = Vector2D.Cross(pts[1] - pts[0], pts[2] - pts[0]);
            if (Math.Abs(orient) < 1e-18) return false;
            double sign = Math.Sign(orient);
            for (int i = 0; i < 3; i++)
            {
                var e0 = pts[i];
                var e1 = pts[(i + 1) % 3];
                var e = e1 - e0;
                // inside: sign * cross(e, x - e0) >= 0
                double f0 = sign * Vector2D.Cross(e, p - e0);
                double fd = sign * Vector2D.Cross(e, d);
                double tolerance = 1e-12 * Math.Max(1.0, e.Length);
                if (Math.Abs(fd) < 1e-18)
                {
                    if (f0 < -tolerance) return false;
                    continue;
                }
                double t = -f0 / fd;
                if (fd > 0) t0 = Math.Max(t0, t); else t1 = Math.Min(t1, t);
                if (t0 > t1 + 1e-12) return false;
            }
            return t1 - t0 > 1e-12;
        }

        /// <summary>Uniform grid over the triangles' plan boxes.</summary>
        private sealed class TriangleGrid
        {
            private readonly int _points, _triangles;
            private readonly double _x0, _y0, _cell;
            private readonly int _nx, _ny;
            private readonly List<int>[] _cells;

            public TriangleGrid(Surface s)
            {
                _points = s.Points.Items.Count;
                _triangles = s.Triangles.Items.Count;
                var boxes = new List<(int, double, double, double, double)>();
                double minX = double.MaxValue, minY = double.MaxValue, maxX = double.MinValue, maxY = double.MinValue;
                for (int i = 0; i < _triangles; i++)
                {
                    if (!s.TryTriangle(i, out var a, out var b, out var c)) continue;
                    double x0 = Math.Min(a.X, Math.Min(b.X, c.X)), x1 = Math.Max(a.X, Math.Max(b.X, c.X));
                    double y0 = Math.Min(a.Y, Math.Min(b.Y, c.Y)), y1 = Math.Max(a.Y, Math.Max(b.Y, c.Y));
                    boxes.Add((i, x0, y0, x1, y1));
                    minX = Math.Min(minX, x0); minY = Math.Min(minY, y0); maxX = Math.Max(maxX, x1); maxY = Math.Max(maxY, y1);
                }
                if (boxes.Count == 0) { _cells = new List<int>[0]; _cell = 1; return; }
                double w = Math.Max(maxX - minX, 1e-6), h = Math.Max(maxY - minY, 1e-6);
                _cell = Math.Max(Math.Sqrt(w * h / boxes.Count) * 2.0, 1e-6);
                _nx = Math.Min(2048, (int)(w / _cell) + 1);
                _ny = Math.Min(2048, (int)(h / _cell) + 1);
                _cell = Math.Max(w / _nx, h / _ny) * 1.000001;
                _x0 = minX; _y0 = minY;
                _cells = new List<int>[_nx * _ny];
                foreach (var (i, x0, y0, x1, y1) in boxes)
                {
                    int cx0 = Cx(x0), cx1 = Cx(x1), cy0 = Cy(y0), cy1 = Cy(y1);
                    for (int cx = cx0; cx <= cx1; cx++)
                        for (int cy = cy0; cy <= cy1; cy++)
                        {
                            ref var list = ref _cells[cy * _nx + cx];
                            if (list == null) list = new List<int>();
                            list.Add(i);
                        }
                }
            }

            private int Cx(double x) => Math.Max(0, Math.Min(_nx - 1, (int)Math.Floor((x - _x0) / _cell)));
            private int Cy(double y) => Math.Max(0, Math.Min(_ny - 1, (int)Math.Floor((y - _y0) / _cell)));

            public bool Matches(Surface s) => s.Points.Items.Count == _points && s.Triangles.Items.Count == _triangles;

            public IEnumerable<int> Candidates(Vector2D p)
            {
                if (_cells.Length == 0) return Enumerable.Empty<int>();
                if (p.X < _x0 - _cell || p.Y < _y0 - _cell || p.X > _x0 + _nx * _cell + _cell || p.Y > _y0 + _ny * _cell + _cell) return Enumerable.Empty<int>();
                return (IEnumerable<int>)_cells[Cy(p.Y) * _nx + Cx(p.X)] ?? Enumerable.Empty<int>();
            }

            public IEnumerable<int> Candidates(BoundingBox2D box)
            {
                var seen = new HashSet<int>();
                if (_cells.Length == 0 || box.IsNan) return seen;
                int cx0 = Cx(box.Left), cx1 = Cx(box.Right), cy0 = Cy(box.Bottom), cy1 = Cy(box.Top);
                var result = new List<int>();
                for (int cx = cx0; cx <= cx1; cx++)
                    for (int cy = cy0; cy <= cy1; cy++)
                    {
                        var list = _cells[cy * _nx + cx];
                        if (list == null) continue;
                        foreach (var i in list) if (seen.Add(i)) result.Add(i);
                    }
                result.Sort();
                return result;
            }
        }

        /// <summary>Copy of the content for undo.</summary>
        private sealed class Snapshot
        {
            private readonly List<(Vector3D, bool)> _points;
            private readonly List<(int, int, int, int, TriangleFlags, bool)> _triangles;
            private readonly List<StructureLine> _lines;

            public Snapshot(Surface s)
            {
                _points = s.Points.Items.Select(p => (p.Vertex, p.IsRemoved)).ToList();
                _triangles = s.Triangles.Items.Select(t => (t.A, t.B, t.C, t.Patch, t.Flags, t.IsRemoved)).ToList();
                _lines = s.StructureLines.Items.Select(l =>
                {
                    var c = new StructureLine { Uid = l.Uid, Description = l.Description, Layer = l.Layer };
                    foreach (var n in l) c.Add(n.Index);
                    return c;
                }).ToList();
            }

            public void Restore(Surface s)
            {
                s.Points.Items.Clear();
                s.Points.Items.AddRange(_points.Select(p => new SurfacePoint(p.Item1) { IsRemoved = p.Item2 }));
                s.Triangles.Items.Clear();
                s.Triangles.Items.AddRange(_triangles.Select(t => new SurfaceTriangle { A = t.Item1, B = t.Item2, C = t.Item3, Patch = t.Item4, Flags = t.Item5, IsRemoved = t.Item6 }));
                s.StructureLines.Items.Clear();
                s.StructureLines.Items.AddRange(_lines);
            }
        }
    }
}
