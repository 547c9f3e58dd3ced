// Stand-in of the CAD host's API: B-rep data model (Shell, Vertex, Edge, Face, Loop, LoopEdge, Plane) with shared edges and face counts.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Topomatic.Cad.Foundation.Brep
{
    /// <summary>Kind of curve an edge carries; Empty is a straight edge.</summary>
    public enum CurveTypes
    {
        Empty = 0,
        Arc = 1,
        Spline = 2,
    }

    /// <summary>Kind of an edge's geometry; Linear is a straight edge (same value as CurveTypes.Empty).</summary>
    public enum EdgeCurveType
    {
        Linear = 0,
        Arc = 1,
        Spline = 2,
    }

    public class Vertex
    {
        public Vertex(Vector3D position) { Position = position; }

        public Vector3D Position { get; set; }

        public override string ToString() => Position.ToString();
    }

    public class Edge
    {
        internal readonly List<LoopEdge> Uses = new List<LoopEdge>();

        public Edge(Vertex start, Vertex end)
        {
            Start = start ?? throw new ArgumentNullException(nameof(start));
            End = end ?? throw new ArgumentNullException(nameof(end));
        }

        public Vertex Start { get; internal set; }
        public Vertex End { get; internal set; }
        /// <summary>Free bit flags (the code uses 16 and others for smooth/hidden edges).</summary>
        public int Flags { get; set; }
        public CurveTypes Curve { get; set; }

        /// <summary>The distinct faces whose loops use this edge.</summary>
        public IEnumerable<Face> Faces => Uses.Where(u => u.Loop.Face != null).Select(u => u.Loop.Face).Distinct().ToList();

        public int FacesCount => Faces.Count();

        public double Length => (End.Position - Start.Position).Length;
    }

    /// <summary>An edge used by a loop, forward or reversed.</summary>
    public class LoopEdge
    {
        internal LoopEdge(Loop owner, Edge edge, bool inverted)
        {
            Loop = owner;
            Edge = edge;
            Inverted = inverted;
        }

        public Loop Loop { get; }
        public Edge Edge { get; }
        public bool Inverted { get; internal set; }
        public Vertex Start => Inverted ? Edge.End : Edge.Start;
        public Vertex End => Inverted ? Edge.Start : Edge.End;
    }

    /// <summary>A closed chain of edges bounding a face.</summary>
    public class Loop : IEnumerable<LoopEdge>
    {
        internal readonly List<LoopEdge> Items = new List<LoopEdge>();

        internal Loop(Face face) { Face = face; }

        public Face Face { get; internal set; }
        public int Count => Items.Count;
        public LoopEdge this[int index] => Items[index];

        /// <summary>Appends the edge; inverted = the loop runs it from End to Start.</summary>
        public LoopEdge Add(Edge edge, bool inverted)
        {
            var item = new LoopEdge(this, edge, inverted);
            Items.Add(item);
            edge.Uses.Add(item);
            return item;
        }

        /// <summary>True when the loop has at least three edges and each ends where the next starts, the last at the first.</summary>
        public bool IsValid()
        {
            if (Items.Count < 3) return false;
            for (int i = 0; i < Items.Count; i++)
            {
                var next = Items[(i + 1) % Items.Count];
                if (!ReferenceEquals(Items[i].End, next.Start)) return false;
            }
            return true;
        }

        /// <summary>The loop's vertices in order (the start of each edge).</summary>
        public List<Vertex> Vertices() => Items.Select(i => i.Start).ToList();

        internal void Reverse()
        {
            Items.Reverse();
            foreach (var i in Items) i.Inverted = !i.Inverted;
        }

        public IEnumerator<LoopEdge> GetEnumerator() => Items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>A plane with its own frame: Position, axes Ox, Oy and normal Oz = Ox x Oy.</summary>
    public class Plane
    {
        /// <summary>Plane through position with the given normal and x axis (the callers pass origin, normal, tangent).</summary>
        public Plane(Vector3D position, Vector3D normal, Vector3D ox)
        {
            Position = position;
            Oz = Vector3D.Normalize(normal);
            Ox = Vector3D.Normalize(ox - Oz * Vector3D.Dot(ox, Oz));
            Oy = Vector3D.Cross(Oz, Ox);
        }

        /// <summary>Plane with the given normal through position; Ox is chosen perpendicular to the normal.</summary>
        public Plane(Vector3D normal, Vector3D position)
        {
            Position = position;
            Oz = Vector3D.Normalize(normal);
            var helper = Math.Abs(Oz.Z) < 0.9 ? Vector3D.UnitZ : Vector3D.UnitX;
            Ox = Vector3D.Normalize(Vector3D.Cross(helper, Oz));
            Oy = Vector3D.Cross(Oz, Ox);
        }

        public Vector3D Position { get; private set; }
        public Vector3D Ox { get; private set; }
        public Vector3D Oy { get; private set; }
        public Vector3D Oz { get; private set; }

        /// <summary>Signed distance of p from the plane along Oz.</summary>
        public double Distance(Vector3D p) => Vector3D.Dot(p - Position, Oz);

        /// <summary>Plane coordinates (x along Ox, y along Oy) of p.</summary>
        public Vector2D ToLocal(Vector3D p)
        {
            var d = p - Position;
            return new Vector2D(Vector3D.Dot(d, Ox), Vector3D.Dot(d, Oy));
        }

        public Vector3D ToWorld(Vector2D p) => Position + Ox * p.X + Oy * p.Y;

        internal Plane Flipped() => new Plane(Position, -Oz, Ox);

        internal Plane Transformed(Matrix m)
        {
            var p = Vector3D.Transform(Position, m);
            var x = Vector3D.Transform(Position + Ox, m) - p;
            var y = Vector3D.Transform(Position + Oy, m) - p;
            return new Plane(p, Vector3D.Cross(x, y), x);
        }
    }

    public class Face
    {
        public Face()
        {
            Loops = new FaceLoops(this);
        }

        public Plane Plane { get; set; }
        public FaceLoops Loops { get; }
        public Shell Shell { get; internal set; }

        /// <summary>Newell normal of the first loop (unnormalised: its length is twice the loop's area).</summary>
        public Vector3D LoopNormal()
        {
            var loop = Loops.FirstOrDefault();
            var n = Vector3D.Empty;
            if (loop == null) return n;
            var pts = loop.Vertices().Select(v => v.Position).ToList();
            for (int i = 0; i < pts.Count; i++)
            {
                var a = pts[i];
                var b = pts[(i + 1) % pts.Count];
                n += new Vector3D((a.Y - b.Y) * (a.Z + b.Z), (a.Z - b.Z) * (a.X + b.X), (a.X - b.X) * (a.Y + b.Y));
            }
            return n;
        }
    }

    public class FaceLoops : IEnumerable<Loop>
    {
        private readonly Face _face;
        private readonly List<Loop> _items = new List<Loop>();

        internal FaceLoops(Face face) { _face = face; }

        public int Count => _items.Count;
        public Loop this[int index] => _items[index];

        /// <summary>Adds a new empty loop (the first is the outer boundary, later ones holes).</summary>
        public Loop Add()
        {
            var loop = new Loop(_face);
            _items.Add(loop);
            return loop;
        }

        public IEnumerator<Loop> GetEnumerator() => _items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class Shell
    {
        public Shell()
        {
            Vertices = new ShellVertices(this);
            Edges = new ShellEdges(this);
            Faces = new ShellFaces(this);
        }

        public ShellVertices Vertices { get; }
        public ShellEdges Edges { get; }
        public ShellFaces Faces { get; }

        internal void Clear()
        {
            Vertices.Items.Clear();
            Vertices.Grid.Clear();
            Edges.Items.Clear();
            Edges.ByPair.Clear();
            Faces.Items.Clear();
        }
    }

    public class ShellVertices : IEnumerable<Vertex>
    {
        internal const double MergeTolerance = 1e-9;
        internal readonly List<Vertex> Items = new List<Vertex>();
        internal readonly Dictionary<(long, long, long), List<Vertex>> Grid = new Dictionary<(long, long, long), List<Vertex>>();
        private readonly Shell _shell;

        internal ShellVertices(Shell shell) { _shell = shell; }

        public int Count => Items.Count;
        public Vertex this[int index] => Items[index];

        /// <summary>Adds a new vertex at the position (always a new one).</summary>
        public Vertex Add(Vector3D position)
        {
            var v = new Vertex(position);
            Items.Add(v);
            var key = Key(position);
            if (!Grid.TryGetValue(key, out var list)) Grid[key] = list = new List<Vertex>();
            list.Add(v);
            return v;
        }

        /// <summary>Rebuilds the position lookup after vertices moved or were removed.</summary>
        internal void Reindex()
        {
            Grid.Clear();
            foreach (var v in Items)
            {
                var key = Key(v.Position);
                if (!Grid.TryGetValue(key, out var list)) Grid[key] = list = new List<Vertex>();
                list.Add(v);
            }
        }

        private static (long, long, long) Key(Vector3D p)
        {
            const double cell = 1e-6;
            return ((long)Math.Floor(p.X / cell), (long)Math.Floor(p.Y / cell), (long)Math.Floor(p.Z / cell));
        }

        /// <summary>An existing vertex within MergeTolerance of the position, or a new one.</summary>
        internal Vertex FindOrAdd(Vector3D position)
        {
            var k = Key(position);
            for (long dx = -1; dx <= 1; dx++)
                for (long dy = -1; dy <= 1; dy++)
                    for (long dz = -1; dz <= 1; dz++)
                        if (Grid.TryGetValue((k.Item1 + dx, k.Item2 + dy, k.Item3 + dz), out var list))
                            foreach (var v in list)
                                if ((v.Position - position).Length <= MergeTolerance) return v;
            return Add(position);
        }

        public IEnumerator<Vertex> GetEnumerator() => Items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class ShellEdges : IEnumerable<Edge>
    {
        internal readonly List<Edge> Items = new List<Edge>();
        internal readonly Dictionary<(Vertex, Vertex), Edge> ByPair = new Dictionary<(Vertex, Vertex), Edge>();
        private readonly Shell _shell;

        internal ShellEdges(Shell shell) { _shell = shell; }

        public int Count => Items.Count;
        public Edge this[int index] => Items[index];

        public Edge Add(Vertex start, Vertex end)
        {
            var e = new Edge(start, end);
            Items.Add(e);
            if (!ByPair.ContainsKey((start, end)) && !ByPair.ContainsKey((end, start))) ByPair[(start, end)] = e;
            return e;
        }

        /// <summary>The edge joining the two vertices in either direction, or null.</summary>
        internal Edge Find(Vertex a, Vertex b, out bool inverted)
        {
            inverted = false;
            if (ByPair.TryGetValue((a, b), out var e)) return e;
            inverted = true;
            if (ByPair.TryGetValue((b, a), out e)) return e;
            return null;
        }

        internal void Remove(Edge e)
        {
            Items.Remove(e);
            if (ByPair.TryGetValue((e.Start, e.End), out var x) && ReferenceEquals(x, e)) ByPair.Remove((e.Start, e.End));
        }

        public IEnumerator<Edge> GetEnumerator() => Items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class ShellFaces : IEnumerable<Face>
    {
        internal readonly List<Face> Items = new List<Face>();
        private readonly Shell _shell;

        internal ShellFaces(Shell shell) { _shell = shell; }

        public Shell Shell => _shell;
        public int Count => Items.Count;
        public Face this[int index] => Items[index];

        public void Add(Face face)
        {
            face.Shell = _shell;
            Items.Add(face);
        }

        public IEnumerator<Face> GetEnumerator() => Items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
