// Stand-in of the CAD host's API: 3D visual meshes (positions, normals, texture coordinates, triangles, material groups) and their materials.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Topomatic.Cad.Foundation;

namespace Topomatic.Visualization.Geometry
{
    /// <summary>A triangle of a mesh as three position indices.</summary>
    public class Face
    {
        public Face(int a, int b, int c)
        {
            A = a;
            B = b;
            C = c;
        }

        public int A { get; }

        public int B { get; }

        public int C { get; }
    }

    /// <summary>A list that is only added to and read (the value type of a mesh's collections).</summary>
    public class MeshList<T> : IEnumerable<T>
    {
        private readonly List<T> _items = new List<T>();

        public int Count
        {
            get { return _items.Count; }
        }

        public T this[int index]
        {
            get { return _items[index]; }
            set { _items[index] = value; }
        }

        public void Add(T item)
        {
            _items.Add(item);
        }

        public void Clear()
        {
            _items.Clear();
        }

        public IEnumerator<T> GetEnumerator()
        {
            return _items.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    public class Vector3FList : MeshList<Vector3F>
    {
    }

    public class Vector2FList : MeshList<Vector2F>
    {
    }

    public class TriangleIndexList : MeshList<Face>
    {
    }

    public class MeshGroups : MeshList<MaterialGroup>
    {
    }

    /// <summary>The triangles of a mesh drawn with one material (indices into the mesh's triangle list).</summary>
    public class MaterialGroup
    {
        private readonly List<ushort> _indices = new List<ushort>();

        public string Material { get; set; }

        public IList<ushort> Indices
        {
            get { return _indices.AsReadOnly(); }
        }

        public void AddIndex(ushort index)
        {
            _indices.Add(index);
        }
    }

    /// <summary>A triangle mesh in its own coordinates, placed by <see cref="Matrix"/>.</summary>
    public class MeshGeometry3D
    {
        public MeshGeometry3D()
        {
            Positions = new Vector3FList();
            Normals = new Vector3FList();
            TextureCoordinates = new Vector2FList();
            TriangleIndices = new TriangleIndexList();
            Groups = new MeshGroups();
            Matrix = Matrix.Identity;
        }

        public Vector3FList Positions { get; }

        public Vector3FList Normals { get; }

        public Vector2FList TextureCoordinates { get; }

        public TriangleIndexList TriangleIndices { get; }

        public MeshGroups Groups { get; }

        public Matrix Matrix { get; set; }

        /// <summary>The triangles placed by the mesh matrix and then by the given one (out-of-range indices skipped).</summary>
        internal IEnumerable<Vector3D[]> Triangles(Matrix placement)
        {
            var matrix = placement == null ? Matrix : Matrix * placement;
            foreach (var face in TriangleIndices)
            {
                if (face == null || face.A < 0 || face.B < 0 || face.C < 0 || face.A >= Positions.Count || face.B >= Positions.Count || face.C >= Positions.Count) continue;
                yield return new[]
                {
                    Vector3D.Transform(Positions[face.A].Vector, matrix),
                    Vector3D.Transform(Positions[face.B].Vector, matrix),
                    Vector3D.Transform(Positions[face.C].Vector, matrix)
                };
            }
        }
    }

    /// <summary>Name-keyed items in insertion order (meshes, materials, textures of a model).</summary>
    public class NamedItems<T> : IEnumerable<KeyValuePair<string, T>>
    {
        private readonly List<KeyValuePair<string, T>> _items = new List<KeyValuePair<string, T>>();

        public int Count
        {
            get { return _items.Count; }
        }

        public IEnumerable<T> Values
        {
            get { return _items.Select(item => item.Value).ToList(); }
        }

        public IEnumerable<string> Keys
        {
            get { return _items.Select(item => item.Key).ToList(); }
        }

        /// <summary>The item of that name, or the default.</summary>
        public T this[string name]
        {
            get { return _items.FirstOrDefault(item => item.Key == name).Value; }
        }

        /// <summary>Adds an item; one of the same name is replaced.</summary>
        public void Add(string name, T value)
        {
            int index = _items.FindIndex(item => item.Key == name);
            var entry = new KeyValuePair<string, T>(name, value);
            if (index >= 0) _items[index] = entry; else _items.Add(entry);
        }

        public bool ContainsKey(string name)
        {
            return _items.Any(item => item.Key == name);
        }

        public IEnumerator<KeyValuePair<string, T>> GetEnumerator()
        {
            return _items.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    public class NamedMeshes : NamedItems<MeshGeometry3D>
    {
    }

    public class NamedMaterials : NamedItems<PhongMaterial>
    {
    }

    /// <summary>Texture images by name (the encoded image bytes).</summary>
    public class NamedTextures : NamedItems<byte[]>
    {
    }

    /// <summary>A model: meshes with their materials and textures.</summary>
    public class GeometryModel3D
    {
        public GeometryModel3D()
        {
            Meshes = new NamedMeshes();
            Materials = new NamedMaterials();
            Textures = new NamedTextures();
        }

        public NamedMeshes Meshes { get; }

        public NamedMaterials Materials { get; }

        public NamedTextures Textures { get; }

        internal IEnumerable<Vector3D[]> Triangles(Matrix placement)
        {
            return Meshes.Values.Where(mesh => mesh != null).SelectMany(mesh => mesh.Triangles(placement));
        }
    }

    /// <summary>A Phong material (colours as RGB 0..1).</summary>
    public class PhongMaterial
    {
        public Vector3F Ambient { get; set; }

        public Vector3F Diffuse { get; set; }

        public Vector3F Specular { get; set; }

        public float SpecularLevel { get; set; }

        public float Shininess { get; set; }

        public float Transparency { get; set; }

        public float IlluminationPercentage { get; set; }

        public ShadeType Shading { get; set; }

        public BitmapTexture TextureMap { get; set; }

        public BitmapTexture SelfIlluminationMap { get; set; }
    }
}
