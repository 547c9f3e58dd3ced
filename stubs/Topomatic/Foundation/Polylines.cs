// Stand-in of the CAD host's API: polyline vertices and plan polylines (Polyline3D, Polyline2D, CompoundLine) with real station/offset geometry.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Topomatic.Cad.Foundation
{
    /// <summary>A 2D polyline vertex with the bulge of the segment that starts at it.</summary>
    public struct BugleVector2D
    {
        public BugleVector2D(Vector2D vertex) : this(vertex, 0.0) { }
        public BugleVector2D(Vector2D vertex, double bugle) { Vertex = vertex; Bugle = bugle; }

        public Vector2D Vertex { get; set; }
        public double Bugle { get; set; }
    }

    /// <summary>A 3D polyline vertex with the bulge of the segment that starts at it.</summary>
    public struct BugleVector3D
    {
        public BugleVector3D(Vector3D vertex) : this(vertex, 0.0) { }
        public BugleVector3D(Vector3D vertex, double bugle) { Vertex = vertex; Bugle = bugle; }
        public BugleVector3D(Vector2D vertex, double bugle) { Vertex = new Vector3D(vertex, 0.0); Bugle = bugle; }

        public Vector3D Vertex { get; set; }
        public double Bugle { get; set; }
        public Vector2D Pos => Vertex.Pos;
    }

    /// <summary>A polyline of 3D vertices with bulges; stations are measured in plan from the first vertex.</summary>
    public class Polyline3D : IEnumerable<BugleVector3D>
    {
        private readonly List<BugleVector3D> _items = new List<BugleVector3D>();

        public Polyline3D() { }

        public Polyline3D(IEnumerable<BugleVector3D> items) { _items.AddRange(items); }

        public int Count => _items.Count;
        public bool Closed { get; set; }

        public BugleVector3D this[int index]
        {
            get => _items[index];
            set => _items[index] = value;
        }

        public void Add(BugleVector3D item) => _items.Add(item);
        public void Add(Vector3D vertex) => _items.Add(new BugleVector3D(vertex));
        public void Insert(int index, BugleVector3D item) => _items.Insert(index, item);
        public void RemoveAt(int index) => _items.RemoveAt(index);
        public void Clear() => _items.Clear();

        internal PlanCurve Curve() =>
            new PlanCurve(_items.Select(i => i.Vertex.Pos).ToList(), _items.Select(i => i.Bugle).ToList(), _items.Select(i => i.Vertex.Z).ToList(), Closed);

        /// <summary>Plan length, arcs included.</summary>
        public double Length2D => Curve().Length;

        /// <summary>3D length of the straight chords (arcs measured in plan with their rise added).</summary>
        public double Length3D
        {
            get
            {
                double l = 0;
                foreach (var s in Curve().Segments) l += Math.Sqrt(s.Length * s.Length + (s.EndZ - s.StartZ) * (s.EndZ - s.StartZ));
                return l;
            }
        }

        /// <summary>Crossings of the polyline with the segment a-b, in order along the polyline.</summary>
        public IEnumerable<Vector2D> GetIntersections(Vector2D a, Vector2D b) => Curve().Intersections(a, b).Select(p => p.Value).ToList();

        public bool PosToStaOffset(Vector2D pos, out double station, out double offset) => Curve().PosToStaOffset(pos, out station, out offset);

        public bool StaOffsetToPos(double station, double offset, out Vector2D pos) => Curve().StaOffsetToPos(station, offset, out pos);

        /// <summary>Point (with Z interpolated along the segment) at a plan station.</summary>
        public bool D0(double station, out Vector3D point)
        {
            var ok = Curve().PointAt(station, out var p, out var z);
            point = new Vector3D(p, z);
            return ok;
        }

        /// <summary>Appends the plan points of the polyline to list, dividing arcs so no chord departs more than tolerance.</summary>
        public void ConvertToPosArray(List<Vector2D> list, double tolerance)
        {
            var curve = Curve();
            if (_items.Count == 0) return;
            if (curve.Segments.Count == 0) { list.Add(_items[0].Vertex.Pos); return; }
            foreach (var station in curve.Tesselate(curve.StartStation, curve.EndStation, tolerance))
            {
                curve.PointAt(station, out var p, out _);
                list.Add(p);
            }
        }

        public IEnumerator<BugleVector3D> GetEnumerator() => _items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>A plan polyline at one elevation, as a DWG polyline gives it.</summary>
    public class Polyline2D : IEnumerable<BugleVector2D>
    {
        private readonly List<BugleVector2D> _items = new List<BugleVector2D>();

        public Polyline2D() { }

        public Polyline2D(IEnumerable<BugleVector2D> items, bool closed, double elevation)
        {
            _items.AddRange(items);
            Closed = closed;
            Elevation = elevation;
        }

        public int Count => _items.Count;
        public bool Closed { get; set; }
        public double Elevation { get; set; }
        public BugleVector2D this[int index] { get => _items[index]; set => _items[index] = value; }
        public void Add(BugleVector2D item) => _items.Add(item);

        internal PlanCurve Curve() => new PlanCurve(_items.Select(i => i.Vertex).ToList(), _items.Select(i => i.Bugle).ToList(), null, Closed);

        public double Length => Curve().Length;

        /// <summary>Stations from 'from' to 'to' with every vertex, arcs divided so no chord departs more than tolerance.</summary>
        public IEnumerable<double> Tesselate(double from, double to, double tolerance) => Curve().Tesselate(from, to, tolerance);

        /// <summary>Point at a station (Z = Elevation).</summary>
        public bool D0(double station, out Vector3D point)
        {
            var ok = Curve().PointAt(station, out var p, out _);
            point = new Vector3D(p, Elevation);
            return ok;
        }

        public bool PosToStaOffset(Vector2D pos, out double station, out double offset) => Curve().PosToStaOffset(pos, out station, out offset);

        public IEnumerator<BugleVector2D> GetEnumerator() => _items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>
    /// The plan curve of an alignment: vertices with bulges, stations from StartStation.
    /// Offsets are positive to the right of the direction of travel.
    /// </summary>
    public class CompoundLine
    {
        private readonly List<BugleVector2D> _vertices = new List<BugleVector2D>();
        private PlanCurve _curve;

        public CompoundLine() { }

        public CompoundLine(IEnumerable<BugleVector2D> vertices, double startStation = 0.0)
        {
            _vertices.AddRange(vertices);
            StartStation = startStation;
        }

        private double _startStation;
        public double StartStation
        {
            get => _startStation;
            set { _startStation = value; _curve = null; }
        }

        public IList<BugleVector2D> Vertices => _vertices.AsReadOnly();

        public void Add(BugleVector2D vertex) { _vertices.Add(vertex); _curve = null; }
        public void Clear() { _vertices.Clear(); _curve = null; }

        private PlanCurve Curve => _curve ?? (_curve = new PlanCurve(_vertices.Select(v => v.Vertex).ToList(), _vertices.Select(v => v.Bugle).ToList(), null, false, StartStation));

        public double Length => Curve.Length;
        public double EndStation => Curve.EndStation;

        public bool StaOffsetToPos(double station, double offset, out Vector2D pos) => Curve.StaOffsetToPos(station, offset, out pos);

        public bool PosToStaOffset(Vector2D pos, out double station, out double offset) => Curve.PosToStaOffset(pos, out station, out offset);

        public bool PosToStaOffset(Vector3D pos, out double station, out double offset) => Curve.PosToStaOffset(pos.Pos, out station, out offset);

        /// <summary>position = point at the station; direction = that point plus the unit tangent.</summary>
        public bool GetTangentPosition(double station, out Vector2D position, out Vector2D direction)
        {
            direction = Vector2D.Empty;
            if (!Curve.PointAt(station, out position, out _)) return false;
            if (!Curve.TangentAt(station, out var tangent)) return false;
            direction = position + tangent;
            return true;
        }

        /// <summary>Fills the polyline with the plan vertices and bulges (Z = 0); its stations start at 0.</summary>
        public void ToPolyLine(Polyline3D polyline)
        {
            polyline.Clear();
            foreach (var v in _vertices) polyline.Add(new BugleVector3D(new Vector3D(v.Vertex, 0.0), v.Bugle));
        }
    }

    public static class CompoundLineExtentions
    {
        public static void ToPolyLine(CompoundLine line, Polyline3D polyline) => line.ToPolyLine(polyline);

        public static bool GetTangentPosition(CompoundLine line, double station, out Vector2D position, out Vector2D direction) =>
            line.GetTangentPosition(station, out position, out direction);
    }

    public static class PolylineExtentions
    {
        public static IEnumerable<Vector2D> GetIntersections(Polyline3D polyline, Vector2D a, Vector2D b) => polyline.GetIntersections(a, b);
    }
}
