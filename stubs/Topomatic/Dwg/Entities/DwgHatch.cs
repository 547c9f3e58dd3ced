// Stand-in of the CAD host's API: the hatch entity and its polyline boundary loops.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Topomatic.Cad.Foundation;
using Topomatic.Stg;

namespace Topomatic.Dwg
{
    /// <summary>A boundary loop of a hatch made of polyline vertices with bulges.</summary>
    public class PolylineBoundaryPath : IEnumerable<BugleVector2D>
    {
        private readonly List<BugleVector2D> _vertices;

        /// <summary>Creates an empty loop with room for the given number of vertices.</summary>
        public PolylineBoundaryPath(int capacity)
        {
            _vertices = new List<BugleVector2D>(Math.Max(0, capacity));
            LoopType = AcLoopType.Polyline;
        }

        public bool IsClosed { get; set; }

        public AcLoopType LoopType { get; set; }

        public int Count
        {
            get { return _vertices.Count; }
        }

        public BugleVector2D this[int index]
        {
            get { return _vertices[index]; }
            set { _vertices[index] = value; }
        }

        public void Add(BugleVector2D vertex)
        {
            _vertices.Add(vertex);
        }

        public IEnumerator<BugleVector2D> GetEnumerator()
        {
            return _vertices.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    /// <summary>The boundary loops of a hatch (value of DwgHatch.BoundaryPath).</summary>
    public class HatchBoundaryPaths : IEnumerable<PolylineBoundaryPath>
    {
        private readonly List<PolylineBoundaryPath> _paths = new List<PolylineBoundaryPath>();

        public int Count
        {
            get { return _paths.Count; }
        }

        public PolylineBoundaryPath this[int index]
        {
            get { return _paths[index]; }
        }

        public void Add(PolylineBoundaryPath path)
        {
            if (path == null) throw new ArgumentNullException(nameof(path));
            _paths.Add(path);
        }

        public void Clear()
        {
            _paths.Clear();
        }

        public IEnumerator<PolylineBoundaryPath> GetEnumerator()
        {
            return _paths.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}

namespace Topomatic.Dwg.Entities
{
    public class DwgHatch : DwgEntity
    {
        private string _patternName = "SOLID";
        private AcPatternType _patternType = AcPatternType.Predefined;
        private double _patternScale = 1.0;
        private double _patternAngle;
        private bool _patternDouble;
        private AcHatchStyle _hatchStyle = AcHatchStyle.Normal;
        private double _elevation;

        public DwgHatch()
        {
            BoundaryPath = new HatchBoundaryPaths();
        }

        public override string EntityName
        {
            get { return "HATCH"; }
        }

        public string PatternName
        {
            get { return _patternName; }
            set { _patternName = value ?? string.Empty; Changed(); }
        }

        public AcPatternType PatternType
        {
            get { return _patternType; }
            set { _patternType = value; Changed(); }
        }

        public double PatternScale
        {
            get { return _patternScale; }
            set { _patternScale = value; Changed(); }
        }

        /// <summary>Pattern angle, radians.</summary>
        public double PatternAngle
        {
            get { return _patternAngle; }
            set { _patternAngle = value; Changed(); }
        }

        public bool PatternDouble
        {
            get { return _patternDouble; }
            set { _patternDouble = value; Changed(); }
        }

        public AcHatchStyle HatchStyle
        {
            get { return _hatchStyle; }
            set { _hatchStyle = value; Changed(); }
        }

        public double Elevation
        {
            get { return _elevation; }
            set { _elevation = value; Changed(); }
        }

        public HatchBoundaryPaths BoundaryPath { get; }

        /// <summary>True for a solid fill.</summary>
        public bool IsSolid
        {
            get { return string.Equals(_patternName, "SOLID", StringComparison.OrdinalIgnoreCase); }
        }

        protected override void OnAssign(DwgEntity entity)
        {
            var source = (DwgHatch)entity;
            _patternName = source._patternName;
            _patternType = source._patternType;
            _patternScale = source._patternScale;
            _patternAngle = source._patternAngle;
            _patternDouble = source._patternDouble;
            _hatchStyle = source._hatchStyle;
            _elevation = source._elevation;
            BoundaryPath.Clear();
            foreach (var path in source.BoundaryPath)
            {
                var copy = new PolylineBoundaryPath(path.Count) { IsClosed = path.IsClosed, LoopType = path.LoopType };
                foreach (var vertex in path) copy.Add(vertex);
                BoundaryPath.Add(copy);
            }
        }

        protected override void OnTransform(Matrix matrix)
        {
            foreach (var path in BoundaryPath)
                for (int i = 0; i < path.Count; i++)
                    path[i] = new BugleVector2D(Vector3D.Transform(new Vector3D(path[i].Vertex, _elevation), matrix).Pos, path[i].Bugle);
            var origin = Vector3D.Transform(new Vector3D(0, 0, _elevation), matrix);
            var ex = Vector3D.Transform(new Vector3D(1, 0, _elevation), matrix) - origin;
            _patternAngle += Math.Atan2(ex.Y, ex.X);
            _elevation = origin.Z;
        }

        protected override void OnSaveToStg(StgNode node)
        {
            node.AddString("PatternName", _patternName);
            node.AddInt32("PatternType", (int)_patternType);
            node.AddDouble("PatternScale", _patternScale);
            node.AddDouble("PatternAngle", _patternAngle);
            node.AddInt32("PatternDouble", _patternDouble ? 1 : 0);
            node.AddInt32("HatchStyle", (int)_hatchStyle);
            node.AddDouble("Elevation", _elevation);
            var paths = node.AddArray("Paths", StgType.Stg);
            foreach (var path in BoundaryPath)
            {
                var pathNode = paths.AddNode();
                pathNode.AddInt32("Closed", path.IsClosed ? 1 : 0);
                pathNode.AddInt32("LoopType", (int)path.LoopType);
                StgPoints.SaveBugles(pathNode, "Vertices", path);
            }
        }

        protected override void OnLoadFromStg(StgNode node)
        {
            _patternName = node.GetString("PatternName", "SOLID");
            _patternType = (AcPatternType)node.GetInt32("PatternType", (int)AcPatternType.Predefined);
            _patternScale = node.GetDouble("PatternScale", 1);
            _patternAngle = node.GetDouble("PatternAngle", 0);
            _patternDouble = node.GetInt32("PatternDouble", 0) != 0;
            _hatchStyle = (AcHatchStyle)node.GetInt32("HatchStyle", 0);
            _elevation = node.GetDouble("Elevation", 0);
            BoundaryPath.Clear();
            var paths = node.GetArray("Paths", StgType.Stg);
            for (int p = 0; paths != null && p < paths.Count; p++)
            {
                var pathNode = paths.GetNode(p);
                var vertices = StgPoints.LoadBugles(pathNode, "Vertices");
                var path = new PolylineBoundaryPath(vertices.Count)
                {
                    IsClosed = pathNode.GetInt32("Closed", 1) != 0,
                    LoopType = (AcLoopType)pathNode.GetInt32("LoopType", (int)AcLoopType.Polyline)
                };
                foreach (var vertex in vertices) path.Add(vertex);
                BoundaryPath.Add(path);
            }
        }

        /// <summary>The boundary loops (arcs broken into chords).</summary>
        internal override IEnumerable<IList<Vector3D>> GetOutline()
        {
            var result = new List<IList<Vector3D>>();
            foreach (var path in BoundaryPath)
            {
                var polyline = new DwgPolyline { Elevation = _elevation };
                foreach (var vertex in path) polyline.Add(vertex);
                polyline.Closed = true;
                result.AddRange(polyline.GetOutline());
            }
            return result;
        }
    }
}
