// Stand-in of the CAD host's API: the 2D polyline entity (vertices with bulges at an elevation) and the 3D polyline entity.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Topomatic.Cad.Foundation;
using Topomatic.Stg;

namespace Topomatic.Dwg.Entities
{
    public class DwgPolyline : DwgEntity, IEnumerable<BugleVector2D>
    {
        private readonly List<BugleVector2D> _vertices = new List<BugleVector2D>();
        private bool _closed;
        private double _elevation;
        private double _width;

        public override string EntityName
        {
            get { return "POLYLINE"; }
        }

        public int Count
        {
            get { return _vertices.Count; }
        }

        public BugleVector2D this[int index]
        {
            get { return _vertices[index]; }
            set { _vertices[index] = value; Changed(); }
        }

        public bool Closed
        {
            get { return _closed; }
            set { _closed = value; Changed(); }
        }

        public double Elevation
        {
            get { return _elevation; }
            set { _elevation = value; Changed(); }
        }

        /// <summary>Constant width of the segments.</summary>
        public double Width
        {
            get { return _width; }
            set { _width = value; Changed(); }
        }

        /// <summary>Plan length, arcs included.</summary>
        public double Length
        {
            get { return GetPolyline().Length; }
        }

        public void Add(BugleVector2D vertex)
        {
            _vertices.Add(vertex);
            Changed();
        }

        public void Clear()
        {
            _vertices.Clear();
            Changed();
        }

        /// <summary>The polyline as a plan curve with stations.</summary>
        public Polyline2D GetPolyline()
        {
            return new Polyline2D(_vertices, _closed, _elevation);
        }

        /// <summary>Fills the path with the vertices (at the elevation) and bulges.</summary>
        public void GetPolyline(Polyline3D path)
        {
            if (path == null) throw new ArgumentNullException(nameof(path));
            path.Clear();
            foreach (var vertex in _vertices) path.Add(new BugleVector3D(new Vector3D(vertex.Vertex, _elevation), vertex.Bugle));
            path.Closed = _closed;
        }

        protected override void OnAssign(DwgEntity entity)
        {
            var source = (DwgPolyline)entity;
            _vertices.Clear();
            _vertices.AddRange(source._vertices);
            _closed = source._closed;
            _elevation = source._elevation;
            _width = source._width;
        }

        /// <summary>Moves the vertices; bulges change sign when the matrix mirrors.</summary>
        protected override void OnTransform(Matrix matrix)
        {
            var origin = Vector3D.Transform(new Vector3D(0, 0, _elevation), matrix);
            var ex = Vector3D.Transform(new Vector3D(1, 0, _elevation), matrix) - origin;
            var ey = Vector3D.Transform(new Vector3D(0, 1, _elevation), matrix) - origin;
            bool mirrored = ex.X * ey.Y - ex.Y * ey.X < 0;
            for (int i = 0; i < _vertices.Count; i++)
            {
                var p = Vector3D.Transform(new Vector3D(_vertices[i].Vertex, _elevation), matrix);
                _vertices[i] = new BugleVector2D(p.Pos, mirrored ? -_vertices[i].Bugle : _vertices[i].Bugle);
            }
            _elevation = origin.Z;
        }

        protected override void OnSaveToStg(StgNode node)
        {
            node.AddInt32("Closed", _closed ? 1 : 0);
            node.AddDouble("Elevation", _elevation);
            node.AddDouble("Width", _width);
            StgPoints.SaveBugles(node, "Vertices", _vertices);
        }

        protected override void OnLoadFromStg(StgNode node)
        {
            _closed = node.GetInt32("Closed", 0) != 0;
            _elevation = node.GetDouble("Elevation", 0);
            _width = node.GetDouble("Width", 0);
            _vertices.Clear();
            _vertices.AddRange(StgPoints.LoadBugles(node, "Vertices"));
        }

        /// <summary>The vertices, with arcs broken into short chords.</summary>
        internal override IEnumerable<IList<Vector3D>> GetOutline()
        {
            if (_vertices.Count == 0) return Enumerable.Empty<IList<Vector3D>>();
            if (_vertices.All(v => v.Bugle == 0))
            {
                var points = _vertices.Select(v => new Vector3D(v.Vertex, _elevation)).ToList();
                if (_closed && points.Count > 2) points.Add(points[0]);
                return new[] { points };
            }
            var curve = GetPolyline();
            double length = curve.Length;
            var stations = new SortedSet<double>(curve.Tesselate(0.0, length, Math.Max(length, 1.0) * 1e-4)) { 0.0, length };
            var result = new List<Vector3D>();
            foreach (var station in stations)
            {
                Vector3D point;
                if (curve.D0(station, out point)) result.Add(point);
            }
            return new[] { result };
        }

        public IEnumerator<BugleVector2D> GetEnumerator()
        {
            return _vertices.ToList().GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    public class DwgPolyline3D : DwgEntity, IEnumerable<Vector3D>
    {
        private readonly List<Vector3D> _vertices = new List<Vector3D>();
        private bool _closed;

        public override string EntityName
        {
            get { return "POLYLINE3D"; }
        }

        public int Count
        {
            get { return _vertices.Count; }
        }

        public Vector3D this[int index]
        {
            get { return _vertices[index]; }
            set { _vertices[index] = value; Changed(); }
        }

        public bool Closed
        {
            get { return _closed; }
            set { _closed = value; Changed(); }
        }

        public void Add(Vector3D vertex)
        {
            _vertices.Add(vertex);
            Changed();
        }

        public void Clear()
        {
            _vertices.Clear();
            Changed();
        }

        protected override void OnAssign(DwgEntity entity)
        {
            var source = (DwgPolyline3D)entity;
            _vertices.Clear();
            _vertices.AddRange(source._vertices);
            _closed = source._closed;
        }

        protected override void OnTransform(Matrix matrix)
        {
            for (int i = 0; i < _vertices.Count; i++) _vertices[i] = Vector3D.Transform(_vertices[i], matrix);
        }

        protected override void OnSaveToStg(StgNode node)
        {
            node.AddInt32("Closed", _closed ? 1 : 0);
            StgPoints.Save(node, "Vertices", _vertices);
        }

        protected override void OnLoadFromStg(StgNode node)
        {
            _closed = node.GetInt32("Closed", 0) != 0;
            _vertices.Clear();
            _vertices.AddRange(StgPoints.Load(node, "Vertices"));
        }

        internal override IEnumerable<IList<Vector3D>> GetOutline()
        {
            var points = _vertices.ToList();
            if (_closed && points.Count > 2) points.Add(points[0]);
            return new[] { points };
        }

        public IEnumerator<Vector3D> GetEnumerator()
        {
            return _vertices.ToList().GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
