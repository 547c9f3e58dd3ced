// Stand-in of the CAD host's API: the 3D visual element family (solids, meshes, compounds, references) and element properties.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Topomatic.Cad.Foundation;
using Topomatic.Cad.Foundation.Brep;
using Topomatic.Dwg;
using Topomatic.Dwg.Entities;
using Topomatic.Visualization.Geometry;

namespace Topomatic.Visualization
{
    /// <summary>A named property of an element; the value is a number or a text.</summary>
    public class ImProperty
    {
        public ImProperty()
        {
        }

        public ImProperty(string name, string tag, object value)
        {
            Name = name;
            Tag = tag;
            Value = value;
        }

        public string Name { get; set; }

        public string Tag { get; set; }

        public object Value { get; set; }
    }

    /// <summary>The properties of an element, in order.</summary>
    public class ImProperties : IEnumerable<ImProperty>
    {
        private readonly List<ImProperty> _items = new List<ImProperty>();

        public int Count
        {
            get { return _items.Count; }
        }

        public ImProperty this[int index]
        {
            get { return _items[index]; }
        }

        public void Add(ImProperty property)
        {
            if (property == null) throw new ArgumentNullException(nameof(property));
            _items.Add(property);
        }

        public IEnumerator<ImProperty> GetEnumerator()
        {
            return _items.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    /// <summary>Documents attached to an element (none are used by the stand-in).</summary>
    public class ImDocuments
    {
    }

    /// <summary>The references of an element to placed child elements.</summary>
    public class ImReferences : IEnumerable<ImElementWrapper>
    {
        private readonly List<ImElementWrapper> _items = new List<ImElementWrapper>();

        public int Count
        {
            get { return _items.Count; }
        }

        public ImElementWrapper this[int index]
        {
            get { return _items[index]; }
        }

        internal void Add(ImElementWrapper item)
        {
            _items.Add(item);
        }

        public IEnumerator<ImElementWrapper> GetEnumerator()
        {
            return _items.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    /// <summary>Base of the 3D elements: a mesh model, a B-rep, references to placed children.</summary>
    public class ImElement
    {
        private readonly ImReferences _references = new ImReferences();

        protected ImElement(string name)
        {
            Name = name;
        }

        public string Name { get; set; }

        public virtual GeometryModel3D GetModel()
        {
            return null;
        }

        public virtual Shell GetBrep()
        {
            return null;
        }

        public ImReferences GetReferences()
        {
            return _references;
        }

        protected void AddReference(ImElementWrapper reference)
        {
            _references.Add(reference);
        }

        /// <summary>Puts back a reference of an element read from storage.</summary>
        internal void AddLoadedReference(ImElementWrapper reference)
        {
            _references.Add(reference);
        }

        /// <summary>The element's own triangles placed by the matrix (children not included).</summary>
        internal virtual IEnumerable<Vector3D[]> OwnTriangles(Matrix placement)
        {
            var model = GetModel();
            return model == null ? Enumerable.Empty<Vector3D[]>() : model.Triangles(placement);
        }

        /// <summary>All triangles of the element and its referenced children, placed by the matrix.</summary>
        internal List<Vector3D[]> Triangles(Matrix placement)
        {
            var result = new List<Vector3D[]>();
            Collect(this, placement, new HashSet<ImElement>(), result);
            return result;
        }

        private static void Collect(ImElement element, Matrix placement, HashSet<ImElement> path, List<Vector3D[]> result)
        {
            if (element == null || !path.Add(element)) return;
            result.AddRange(element.OwnTriangles(placement));
            foreach (var reference in element._references)
                Collect(reference.Element, reference.GetMatrix() * placement, path, result);
            path.Remove(element);
        }
    }

    /// <summary>A placed reference to another element (the matrix places the child in its parent).</summary>
    public class ImElementWrapper : ImElement
    {
        public ImElementWrapper(string name, ImElement element, Matrix matrix) : base(name)
        {
            Element = element;
            Matrix = matrix ?? Matrix.Identity;
        }

        public ImElement Element { get; }

        public Matrix Matrix { get; }

        public Matrix GetMatrix()
        {
            return Matrix;
        }

        internal override IEnumerable<Vector3D[]> OwnTriangles(Matrix placement)
        {
            return Element == null ? Enumerable.Empty<Vector3D[]>() : Element.Triangles(placement);
        }
    }

    public static class ImElementExtentions
    {
        public static Matrix GetMatrix(this ImElementWrapper wrapper)
        {
            if (wrapper == null) throw new ArgumentNullException(nameof(wrapper));
            return wrapper.Matrix;
        }
    }

    /// <summary>An element that can be drawn as a 2D view (its triangle edges projected).</summary>
    public class ImViewElement : ImElement
    {
        protected ImViewElement(string name) : base(name)
        {
        }

        /// <summary>
        /// Adds the element's projected wireframe to the block as lines (Top: X,Y; Front: X,Z), placed by the matrix and
        /// scaled; returns False when there is nothing to draw.
        /// </summary>
        public bool GetView(Model3DView view, DwgBlock block, Matrix matrix, double scale)
        {
            if (block == null) throw new ArgumentNullException(nameof(block));
            var edges = new HashSet<Tuple<long, long, long, long>>();
            bool any = false;
            foreach (var triangle in Triangles(matrix ?? Matrix.Identity))
            {
                for (int i = 0; i < 3; i++)
                {
                    var a = Project(triangle[i], view) * scale;
                    var b = Project(triangle[(i + 1) % 3], view) * scale;
                    if ((a - b).Length < 1e-9) continue;
                    var key = EdgeKey(a, b);
                    if (!edges.Add(key)) continue;
                    block.Entities.Add(new DwgLine { StartPoint = new Vector3D(a, 0), EndPoint = new Vector3D(b, 0) });
                    any = true;
                }
            }
            return any;
        }

        private static Vector2D Project(Vector3D point, Model3DView view)
        {
            return view == Model3DView.Front ? new Vector2D(point.X, point.Z) : point.Pos;
        }

        private static Tuple<long, long, long, long> EdgeKey(Vector2D a, Vector2D b)
        {
            long ax = (long)Math.Round(a.X * 1e6), ay = (long)Math.Round(a.Y * 1e6), bx = (long)Math.Round(b.X * 1e6), by = (long)Math.Round(b.Y * 1e6);
            return ax < bx || (ax == bx && ay <= by) ? Tuple.Create(ax, ay, bx, by) : Tuple.Create(bx, by, ax, ay);
        }
    }

    /// <summary>An element with a kind and a property list.</summary>
    public class TypedObject : ImViewElement
    {
        private readonly ImProperties _properties;

        protected TypedObject(string name, string kind, ImProperties properties, ImDocuments documents) : base(name)
        {
            Kind = kind;
            _properties = properties ?? new ImProperties();
            Documents = documents ?? new ImDocuments();
        }

        public string Kind { get; }

        public ImDocuments Documents { get; }

        public ImProperties GetProperties()
        {
            return _properties;
        }
    }

    /// <summary>A solid given as a B-rep shell; its vertices are placed relative to <see cref="Origin"/>.</summary>
    public class StaticSolidElement : TypedObject
    {
        private readonly Shell _shell;

        public StaticSolidElement(string name, string kind, ImProperties properties, Shell shell, ImDocuments documents)
            : base(name, kind, properties, documents)
        {
            _shell = shell;
            Color = System.Drawing.Color.LightGray;
        }

        /// <summary>The shell point that lands on the element's insertion point.</summary>
        public Vector3D Origin { get; set; }

        public System.Drawing.Color Color { get; set; }

        public override Shell GetBrep()
        {
            return _shell;
        }

        internal override IEnumerable<Vector3D[]> OwnTriangles(Matrix placement)
        {
            if (_shell == null) yield break;
            var positions = new List<Vector3F>();
            var normals = new List<Vector3F>();
            var indices = new List<int>();
            Tools.FaceTriangulation(_shell.Faces, Origin, positions, normals, indices);
            for (int i = 0; i + 2 < indices.Count; i += 3)
            {
                yield return new[]
                {
                    Vector3D.Transform(positions[indices[i]].Vector, placement),
                    Vector3D.Transform(positions[indices[i + 1]].Vector, placement),
                    Vector3D.Transform(positions[indices[i + 2]].Vector, placement)
                };
            }
        }
    }

    /// <summary>An element given as a mesh model.</summary>
    public class Static3DElement : TypedObject
    {
        private readonly GeometryModel3D _model;

        public Static3DElement(string name, string kind, ImProperties properties, GeometryModel3D model, ImDocuments documents)
            : base(name, kind, properties, documents)
        {
            _model = model;
        }

        public override GeometryModel3D GetModel()
        {
            return _model;
        }
    }

    /// <summary>An element made of placed solids.</summary>
    public class Compound3DElement : TypedObject
    {
        public Compound3DElement(string name, string kind, ImProperties properties, ImDocuments documents)
            : base(name, kind, properties, documents)
        {
        }

        /// <summary>Places a child, shifted by the offset.</summary>
        public void Add(string name, ImElement element, Vector3D offset)
        {
            if (element == null) throw new ArgumentNullException(nameof(element));
            AddReference(new ImElementWrapper(name, element, Matrix.CreateTranslation(offset.X, offset.Y, offset.Z)));
        }
    }
}
