// Stand-in of the CAD host's API: terrain surface items and their lists (points, triangles, structure lines, patches, styles, section flags).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Topomatic.Cad.Foundation;

namespace Topomatic.Sfc
{
    [Flags]
    public enum TriangleFlags
    {
        None = 0,
        Hidden = 1,
        Locked = 2,
    }

    public class SurfacePoint
    {
        public SurfacePoint(Vector3D vertex) { Vertex = vertex; }

        public Vector3D Vertex { get; set; }
        public bool IsRemoved { get; internal set; }
    }

    /// <summary>A triangle by point indices (counter-clockwise in plan when built by the surface).</summary>
    public class SurfaceTriangle
    {
        public int A { get; set; }
        public int B { get; set; }
        public int C { get; set; }
        /// <summary>Handle of the patch the triangle belongs to (0 = none).</summary>
        public int Patch { get; set; }
        public TriangleFlags Flags { get; set; }
        public bool IsRemoved { get; internal set; }
    }

    /// <summary>Base of the surface's indexed lists: every change tells the owner surface.</summary>
    public abstract class SurfaceList<T> : IEnumerable<T>
    {
        internal readonly List<T> Items = new List<T>();
        internal readonly Surface Owner;

        internal SurfaceList(Surface owner) { Owner = owner; }

        public int Count => Items.Count;

        public T this[int index]
        {
            get => Items[index];
            set { Items[index] = value; Owner.OnContentChanged(); }
        }

        public void Add(T item)
        {
            Items.Add(item);
            Owner.OnContentChanged();
        }

        public void RemoveAt(int index)
        {
            Items.RemoveAt(index);
            Owner.OnContentChanged();
        }

        public void Clear()
        {
            Items.Clear();
            Owner.OnContentChanged();
        }

        public IEnumerator<T> GetEnumerator() => Items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class SurfacePointArray : SurfaceList<SurfacePoint>
    {
        internal SurfacePointArray(Surface owner) : base(owner) { }
    }

    public class SurfaceTriangleArray : SurfaceList<SurfaceTriangle>
    {
        internal SurfaceTriangleArray(Surface owner) : base(owner) { }
    }

    public class StructureLineNode
    {
        public StructureLineNode() { }
        public StructureLineNode(int index) { Index = index; }

        /// <summary>Index of the surface point the node stands on.</summary>
        public int Index { get; set; }
    }

    /// <summary>A break line through surface points.</summary>
    public class StructureLine : IEnumerable<StructureLineNode>
    {
        private readonly List<StructureLineNode> _nodes = new List<StructureLineNode>();

        public StructureLine() { Description = string.Empty; }

        /// <summary>Unique positive id, given when the line is added to a surface.</summary>
        public int Uid { get; internal set; }
        public string Description { get; set; }
        public long Layer { get; set; }
        public int Count => _nodes.Count;
        public StructureLineNode this[int index] { get => _nodes[index]; set => _nodes[index] = value; }

        public void Add(StructureLineNode node) => _nodes.Add(node);
        public void Add(int pointIndex) => _nodes.Add(new StructureLineNode(pointIndex));
        public void RemoveAt(int index) => _nodes.RemoveAt(index);

        public IEnumerator<StructureLineNode> GetEnumerator() => _nodes.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class SurfaceStructureLines : SurfaceList<StructureLine>
    {
        private int _lastUid;

        internal SurfaceStructureLines(Surface owner) : base(owner) { }

        /// <summary>Adds the line and gives it the next Uid when it has none.</summary>
        public new void Add(StructureLine line)
        {
            if (line.Uid <= 0) line.Uid = ++_lastUid;
            else _lastUid = Math.Max(_lastUid, line.Uid);
            base.Add(line);
        }

        public StructureLine FindByUid(int uid) => Items.FirstOrDefault(l => l.Uid == uid);
    }

    public class SurfacePatch
    {
        internal SurfacePatch(Surface surface, int handle)
        {
            Surface = surface;
            Handle = handle;
        }

        public int Handle { get; set; }
        public int Code { get; set; }
        public Surface Surface { get; }
    }

    /// <summary>The surface's patches by handle; handles start at 1.</summary>
    public class SurfacePatchs : IEnumerable<SurfacePatch>
    {
        private readonly Surface _owner;
        private readonly SortedDictionary<int, SurfacePatch> _items = new SortedDictionary<int, SurfacePatch>();
        private int _lastHandle;

        internal SurfacePatchs(Surface owner) { _owner = owner; }

        public int Count => _items.Count;
        public SurfacePatch this[int handle] => _items[handle];

        public SurfacePatch Add()
        {
            var patch = new SurfacePatch(_owner, ++_lastHandle);
            _items.Add(patch.Handle, patch);
            _owner.OnContentChanged();
            return patch;
        }

        public bool ContainsKey(int handle) => _items.ContainsKey(handle);

        /// <summary>The last handle given out (the next patch gets the one after it).</summary>
        internal int LastHandle => _lastHandle;

        /// <summary>Replaces the patches by the given handles and codes, and the handle counter by the given value.</summary>
        internal void Reset(IEnumerable<KeyValuePair<int, int>> handlesAndCodes, int lastHandle)
        {
            _items.Clear();
            foreach (var item in handlesAndCodes) _items[item.Key] = new SurfacePatch(_owner, item.Key) { Code = item.Value };
            _lastHandle = Math.Max(lastHandle, _items.Count == 0 ? 0 : _items.Keys.Max());
            _owner.OnContentChanged();
        }

        public bool TryGetValue(int handle, out SurfacePatch patch) => _items.TryGetValue(handle, out patch);

        /// <summary>Removes the patch; its triangles stay and keep the handle.</summary>
        public void Remove(int handle)
        {
            if (_items.Remove(handle)) _owner.OnContentChanged();
        }

        public IEnumerator<SurfacePatch> GetEnumerator() => _items.Values.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>Removes surface points.</summary>
    public class PointEditor
    {
        private readonly Surface _surface;

        public PointEditor(Surface surface) { _surface = surface ?? throw new ArgumentNullException(nameof(surface)); }

        /// <summary>Marks the point removed (indices stay), and with it every triangle that uses it.</summary>
        public void Remove(int index)
        {
            if (index < 0 || index >= _surface.Points.Count) return;
            _surface.Points[index].IsRemoved = true;
            foreach (var t in _surface.Triangles)
                if (t.A == index || t.B == index || t.C == index) t.IsRemoved = true;
            _surface.OnContentChanged();
        }
    }
}

namespace Topomatic.Sfc.Style
{
    /// <summary>Contour lines display.</summary>
    public class HorizontalsStyle
    {
        public bool Visible { get; set; } = true;
        public bool Enable { get; set; } = true;
        public bool ThickVisible { get; set; } = true;
        public bool ThinVisible { get; set; } = true;
        public double Step { get; set; } = 1.0;
        public int ThickDivider { get; set; } = 5;
    }

    /// <summary>Triangles and ribs display.</summary>
    public class TrianglesStyle
    {
        public bool TrianglesVisible { get; set; } = true;
        public bool TrianglesEnable { get; set; } = true;
        public bool RibsVisible { get; set; } = true;
        public bool RibsEnable { get; set; } = true;
        public int Transparency { get; set; }
    }

    /// <summary>Surface points display.</summary>
    public class PointsStyle
    {
        public bool Visible { get; set; } = true;
        public bool ElevationVisible { get; set; }
    }

    public class SurfaceStyle
    {
        public HorizontalsStyle HorizontalsStyle { get; } = new HorizontalsStyle();
        public TrianglesStyle TrianglesStyle { get; } = new TrianglesStyle();
        public PointsStyle PointsStyle { get; } = new PointsStyle();
    }
}

namespace Topomatic.Sfc.Sections
{
    /// <summary>Section options. The nodes always carry (station, elevation); the flags are kept on the section.</summary>
    [Flags]
    public enum SectionFlags
    {
        Default = 0,
        Sta = 1,
        Offset = 2,
        Nodes = 4,
        elevation = 8,
    }
}
