// Stand-in of the CAD host's API: 3D elements (solids, meshes, compounds, construction elements) written to and read from Stg nodes.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Topomatic.Cad.Foundation;
using Topomatic.Cad.Foundation.Brep;
using Topomatic.Stg;
using Topomatic.Visualization.Constructions;
using Topomatic.Visualization.Geometry;
using BrepFace = Topomatic.Cad.Foundation.Brep.Face;
using MeshFace = Topomatic.Visualization.Geometry.Face;

namespace Topomatic.Visualization
{
    /// <summary>
    /// Writes an element with what it is made of (B-rep shell, meshes and materials, placed children, construction
    /// template) and reads it back as a new element of the same kind. An element of another kind is written as its mesh.
    /// </summary>
    internal static class ElementStg
    {
        public static void Save(StgNode node, ImElement element)
        {
            node.AddString("Name", element.Name ?? string.Empty);
            var typed = element as TypedObject;
            if (typed != null)
            {
                node.AddString("Kind", typed.Kind ?? string.Empty);
                SaveProperties(node, "Properties", typed.GetProperties());
            }
            if (element is StaticSolidElement solid)
            {
                node.AddString("Class", "Solid");
                node.AddInt32("Color", solid.Color.ToArgb());
                SavePoint(node, "Origin", solid.Origin);
                if (solid.GetBrep() != null) Tools.SaveToStg(solid.GetBrep(), node.AddArray("Shell", StgType.Stg).AddNode());
            }
            else if (element is Compound3DElement)
            {
                node.AddString("Class", "Compound");
            }
            else if (element is ConstructedModel3dElement constructed)
            {
                node.AddString("Class", "Construction");
                var document = constructed.Document;
                node.AddString("FileName", document.FileName ?? string.Empty);
                SaveProperties(node, "TemplateProperties", document.Properties);
                var positions = node.AddArray("Positions", StgType.Stg);
                foreach (var p in document.Positions) SavePoint(positions.AddNode(), "P", p);
                var triangles = node.AddArray("Triangles", StgType.Stg);
                foreach (var t in document.Triangles) SaveIndices(triangles.AddNode(), t);
            }
            else if (element is Static3DElement)
            {
                node.AddString("Class", "Mesh");
                SaveModel(node, element.GetModel());
            }
            else if (!(element is ImElementWrapper))
            {
                // Another kind: its own triangles as a mesh.
                node.AddString("Class", "Mesh");
                var mesh = new MeshGeometry3D();
                foreach (var t in element.OwnTriangles(Matrix.Identity))
                {
                    int first = mesh.Positions.Count;
                    foreach (var p in t) mesh.Positions.Add(new Vector3F(p));
                    mesh.TriangleIndices.Add(new MeshFace(first, first + 1, first + 2));
                }
                var model = new GeometryModel3D();
                model.Meshes.Add("Mesh", mesh);
                SaveModel(node, model);
            }
            else
            {
                node.AddString("Class", "Reference");
            }
            var references = node.AddArray("References", StgType.Stg);
            foreach (var reference in element.GetReferences())
            {
                var item = references.AddNode();
                item.AddString("Name", reference.Name ?? string.Empty);
                SaveMatrix(item, reference.Matrix);
                if (reference.Element != null) Save(item.AddArray("Element", StgType.Stg).AddNode(), reference.Element);
            }
        }

        public static ImElement Load(StgNode node)
        {
            string name = node.GetString("Name", string.Empty);
            string kind = node.GetString("Kind", string.Empty);
            var properties = LoadProperties(node, "Properties");
            ImElement element;
            switch (node.GetString("Class", "Mesh"))
            {
                case "Solid":
                    var shellNode = node.GetArray("Shell", StgType.Stg);
                    element = new StaticSolidElement(name, kind, properties, shellNode != null && shellNode.Count > 0 ? LoadShell(shellNode.GetNode(0)) : null, new ImDocuments())
                    {
                        Color = System.Drawing.Color.FromArgb(node.GetInt32("Color", System.Drawing.Color.LightGray.ToArgb())),
                        Origin = LoadPoint(node, "Origin")
                    };
                    break;
                case "Compound":
                    element = new Compound3DElement(name, kind, properties, new ImDocuments());
                    break;
                case "Construction":
                    var document = new ConstructionDocument { FileName = node.GetString("FileName", null) };
                    foreach (var p in Nodes(node, "Positions")) document.Positions.Add(LoadPoint(p, "P"));
                    foreach (var t in Nodes(node, "Triangles")) document.Triangles.Add(LoadIndices(t));
                    element = new ConstructedModel3dElement(document, properties) { Name = name };
                    document.Properties.AddRange(LoadProperties(node, "TemplateProperties"));
                    break;
                case "Reference":
                    element = null;
                    break;
                default:
                    element = new Static3DElement(name, kind, properties, LoadModel(node), new ImDocuments());
                    break;
            }
            var references = Nodes(node, "References");
            if (element == null)
            {
                // A bare reference: the child it places.
                var item = references.FirstOrDefault();
                var child = item?.GetArray("Element", StgType.Stg);
                return new ImElementWrapper(name, child != null && child.Count > 0 ? Load(child.GetNode(0)) : null, item == null ? Matrix.Identity : LoadMatrix(item));
            }
            foreach (var item in references)
            {
                var child = item.GetArray("Element", StgType.Stg);
                element.AddLoadedReference(new ImElementWrapper(item.GetString("Name", string.Empty), child != null && child.Count > 0 ? Load(child.GetNode(0)) : null, LoadMatrix(item)));
            }
            return element;
        }

        /// <summary>Reads a shell in the form <see cref="Tools.SaveToStg"/> writes it.</summary>
        private static Shell LoadShell(StgNode node)
        {
            var shell = new Shell();
            var vertices = Nodes(node, "Vertices").Select(item => shell.Vertices.Add(new Vector3D(item.GetDouble("X", 0), item.GetDouble("Y", 0), item.GetDouble("Z", 0)))).ToList();
            var edges = new List<Edge>();
            foreach (var item in Nodes(node, "Edges"))
            {
                int start = item.GetInt32("Start", -1), end = item.GetInt32("End", -1);
                if (start < 0 || end < 0) { edges.Add(null); continue; }
                var edge = shell.Edges.Add(vertices[start], vertices[end]);
                edge.Flags = item.GetInt32("Flags", 0);
                edge.Curve = (CurveTypes)item.GetInt32("Curve", 0);
                edges.Add(edge);
            }
            foreach (var item in Nodes(node, "Faces"))
            {
                var face = new BrepFace();
                if (item.IsExists("PX"))
                {
                    var ox = LoadPoint(item, "X");
                    face.Plane = new Plane(LoadPoint(item, "P"), Vector3D.Cross(ox, LoadPoint(item, "Y")), ox);
                }
                foreach (var loopNode in Nodes(item, "Loops"))
                {
                    var loop = face.Loops.Add();
                    foreach (var use in Nodes(loopNode, "Edges"))
                    {
                        int index = use.GetInt32("Edge", -1);
                        if (index >= 0 && index < edges.Count && edges[index] != null) loop.Add(edges[index], use.GetInt32("Inverted", 0) != 0);
                    }
                }
                shell.Faces.Add(face);
            }
            return shell;
        }

        private static void SaveModel(StgNode node, GeometryModel3D model)
        {
            if (model == null) return;
            var meshes = node.AddArray("Meshes", StgType.Stg);
            foreach (var entry in model.Meshes)
            {
                var item = meshes.AddNode();
                item.AddString("Name", entry.Key ?? string.Empty);
                var mesh = entry.Value;
                if (mesh == null) continue;
                item.AddInt32("Present", 1);
                SaveFloats(item, "Positions", mesh.Positions.SelectMany(p => new[] { p.X, p.Y, p.Z }));
                SaveFloats(item, "Normals", mesh.Normals.SelectMany(p => new[] { p.X, p.Y, p.Z }));
                SaveFloats(item, "TextureCoordinates", mesh.TextureCoordinates.SelectMany(p => new[] { p.X, p.Y }));
                var faces = item.AddArray("Triangles", StgType.Stg);
                foreach (var f in mesh.TriangleIndices) SaveIndices(faces.AddNode(), new[] { f.A, f.B, f.C });
                var groups = item.AddArray("Groups", StgType.Stg);
                foreach (var g in mesh.Groups)
                {
                    var groupNode = groups.AddNode();
                    if (g.Material != null) groupNode.AddString("Material", g.Material);
                    SaveIndices(groupNode, g.Indices.Select(i => (int)i).ToArray());
                }
                SaveMatrix(item, mesh.Matrix);
            }
            var materials = node.AddArray("Materials", StgType.Stg);
            foreach (var entry in model.Materials)
            {
                var item = materials.AddNode();
                item.AddString("Name", entry.Key ?? string.Empty);
                var m = entry.Value;
                if (m == null) continue;
                item.AddInt32("Present", 1);
                SaveFloats(item, "Colors", new[] { m.Ambient.X, m.Ambient.Y, m.Ambient.Z, m.Diffuse.X, m.Diffuse.Y, m.Diffuse.Z, m.Specular.X, m.Specular.Y, m.Specular.Z,
                    m.SpecularLevel, m.Shininess, m.Transparency, m.IlluminationPercentage });
                item.AddInt32("Shading", (int)m.Shading);
                if (m.TextureMap != null) SaveTexture(item.AddArray("TextureMap", StgType.Stg).AddNode(), m.TextureMap);
                if (m.SelfIlluminationMap != null) SaveTexture(item.AddArray("SelfIlluminationMap", StgType.Stg).AddNode(), m.SelfIlluminationMap);
            }
            var textures = node.AddArray("Textures", StgType.Stg);
            foreach (var entry in model.Textures)
            {
                var item = textures.AddNode();
                item.AddString("Name", entry.Key ?? string.Empty);
                if (entry.Value != null) item.AddString("Bytes", Convert.ToBase64String(entry.Value));
            }
        }

        private static GeometryModel3D LoadModel(StgNode node)
        {
            if (!node.IsExists("Meshes")) return null;
            var model = new GeometryModel3D();
            foreach (var item in Nodes(node, "Meshes"))
            {
                if (item.GetInt32("Present", 0) == 0) { model.Meshes.Add(item.GetString("Name", string.Empty), null); continue; }
                var mesh = new MeshGeometry3D();
                var positions = LoadFloats(item, "Positions");
                for (int i = 0; i + 2 < positions.Count; i += 3) mesh.Positions.Add(new Vector3F(positions[i], positions[i + 1], positions[i + 2]));
                var normals = LoadFloats(item, "Normals");
                for (int i = 0; i + 2 < normals.Count; i += 3) mesh.Normals.Add(new Vector3F(normals[i], normals[i + 1], normals[i + 2]));
                var uv = LoadFloats(item, "TextureCoordinates");
                for (int i = 0; i + 1 < uv.Count; i += 2) mesh.TextureCoordinates.Add(new Vector2F(uv[i], uv[i + 1]));
                foreach (var f in Nodes(item, "Triangles"))
                {
                    var t = LoadIndices(f);
                    if (t.Length == 3) mesh.TriangleIndices.Add(new MeshFace(t[0], t[1], t[2]));
                }
                foreach (var g in Nodes(item, "Groups"))
                {
                    var group = new MaterialGroup { Material = g.GetString("Material", null) };
                    foreach (var i in LoadIndices(g)) group.AddIndex((ushort)i);
                    mesh.Groups.Add(group);
                }
                mesh.Matrix = LoadMatrix(item);
                model.Meshes.Add(item.GetString("Name", string.Empty), mesh);
            }
            foreach (var item in Nodes(node, "Materials"))
            {
                if (item.GetInt32("Present", 0) == 0) { model.Materials.Add(item.GetString("Name", string.Empty), null); continue; }
                var c = LoadFloats(item, "Colors");
                var m = new PhongMaterial();
                if (c.Count == 13)
                {
                    m.Ambient = new Vector3F(c[0], c[1], c[2]);
                    m.Diffuse = new Vector3F(c[3], c[4], c[5]);
                    m.Specular = new Vector3F(c[6], c[7], c[8]);
                    m.SpecularLevel = c[9];
                    m.Shininess = c[10];
                    m.Transparency = c[11];
                    m.IlluminationPercentage = c[12];
                }
                m.Shading = (ShadeType)item.GetInt32("Shading", 0);
                m.TextureMap = LoadTexture(item, "TextureMap");
                m.SelfIlluminationMap = LoadTexture(item, "SelfIlluminationMap");
                model.Materials.Add(item.GetString("Name", string.Empty), m);
            }
            foreach (var item in Nodes(node, "Textures"))
                model.Textures.Add(item.GetString("Name", string.Empty), item.IsExists("Bytes") ? Convert.FromBase64String(item.GetString("Bytes", string.Empty)) : null);
            return model;
        }

        private static void SaveTexture(StgNode node, BitmapTexture texture)
        {
            node.AddString("Name", texture.Name ?? string.Empty);
            if (texture.Bitmap != null) node.AddString("Bitmap", Convert.ToBase64String(texture.Bitmap));
            node.AddDouble("UScale", texture.UScale);
            node.AddDouble("VScale", texture.VScale);
            node.AddInt32("IgnoreAlpha", texture.IgnoreAlpha ? 1 : 0);
            node.AddInt32("Tiling", (int)texture.Tiling);
            node.AddInt32("Filter", (int)texture.Filter);
        }

        private static BitmapTexture LoadTexture(StgNode node, string name)
        {
            var array = node.GetArray(name, StgType.Stg);
            if (array == null || array.Count == 0) return null;
            var item = array.GetNode(0);
            return new BitmapTexture
            {
                Name = item.GetString("Name", string.Empty),
                Bitmap = item.IsExists("Bitmap") ? Convert.FromBase64String(item.GetString("Bitmap", string.Empty)) : null,
                UScale = (float)item.GetDouble("UScale", 1),
                VScale = (float)item.GetDouble("VScale", 1),
                IgnoreAlpha = item.GetInt32("IgnoreAlpha", 0) != 0,
                Tiling = (TileType)item.GetInt32("Tiling", 0),
                Filter = (FilterType)item.GetInt32("Filter", 0)
            };
        }

        private static void SaveProperties(StgNode node, string name, IEnumerable<ImProperty> properties)
        {
            var array = node.AddArray(name, StgType.Stg);
            foreach (var property in properties)
            {
                var item = array.AddNode();
                if (property.Name != null) item.AddString("Name", property.Name);
                if (property.Tag != null) item.AddString("Tag", property.Tag);
                var value = property.Value;
                if (value == null) continue;
                item.AddString("Type", value.GetType().AssemblyQualifiedName);
                if (value is double || value is float || value is decimal) item.AddDouble("Number", Convert.ToDouble(value, CultureInfo.InvariantCulture));
                else if (value is int || value is short || value is byte || value is bool || value is Enum) item.AddInt32("Integer", Convert.ToInt32(value, CultureInfo.InvariantCulture));
                else item.AddString("Text", Convert.ToString(value, CultureInfo.InvariantCulture));
            }
        }

        private static ImProperties LoadProperties(StgNode node, string name)
        {
            var result = new ImProperties();
            foreach (var item in Nodes(node, name))
            {
                object value = item.IsExists("Number") ? item.GetDouble("Number", 0)
                    : item.IsExists("Integer") ? item.GetInt32("Integer", 0)
                    : (object)item.GetString("Text", null);
                var clr = Type.GetType(item.GetString("Type", string.Empty), false);
                if (value != null && clr != null && clr != value.GetType())
                    value = clr.IsEnum ? Enum.ToObject(clr, value) : Convert.ChangeType(value, clr, CultureInfo.InvariantCulture);
                result.Add(new ImProperty(item.GetString("Name", null), item.GetString("Tag", null), value));
            }
            return result;
        }

        private static void SaveFloats(StgNode node, string name, IEnumerable<float> values)
        {
            var bytes = values.SelectMany(BitConverter.GetBytes).ToArray();
            node.AddString(name, Convert.ToBase64String(bytes));
        }

        private static List<float> LoadFloats(StgNode node, string name)
        {
            var bytes = Convert.FromBase64String(node.GetString(name, string.Empty));
            var result = new List<float>(bytes.Length / 4);
            for (int i = 0; i + 3 < bytes.Length; i += 4) result.Add(BitConverter.ToSingle(bytes, i));
            return result;
        }

        private static void SaveIndices(StgNode node, int[] indices)
        {
            node.AddString("Indices", string.Join(" ", indices.Select(i => i.ToString(CultureInfo.InvariantCulture))));
        }

        private static int[] LoadIndices(StgNode node)
        {
            return node.GetString("Indices", string.Empty).Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries)
                .Select(s => int.Parse(s, CultureInfo.InvariantCulture)).ToArray();
        }

        private static void SaveMatrix(StgNode node, Matrix m)
        {
            m = m ?? Matrix.Identity;
            var values = new[] { m.M11, m.M12, m.M13, m.M14, m.M21, m.M22, m.M23, m.M24, m.M31, m.M32, m.M33, m.M34, m.M41, m.M42, m.M43, m.M44 };
            node.AddString("Matrix", string.Join(" ", values.Select(v => v.ToString("R", CultureInfo.InvariantCulture))));
        }

        private static Matrix LoadMatrix(StgNode node)
        {
            var v = node.GetString("Matrix", string.Empty).Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries)
                .Select(s => double.Parse(s, CultureInfo.InvariantCulture)).ToArray();
            if (v.Length != 16) return Matrix.Identity;
            return new Matrix
            {
                M11 = v[0], M12 = v[1], M13 = v[2], M14 = v[3],
                M21 = v[4], M22 = v[5], M23 = v[6], M24 = v[7],
                M31 = v[8], M32 = v[9], M33 = v[10], M34 = v[11],
                M41 = v[12], M42 = v[13], M43 = v[14], M44 = v[15]
            };
        }

        private static void SavePoint(StgNode node, string name, Vector3D p)
        {
            node.AddDouble(name + "X", p.X);
            node.AddDouble(name + "Y", p.Y);
            node.AddDouble(name + "Z", p.Z);
        }

        private static Vector3D LoadPoint(StgNode node, string name)
        {
            return new Vector3D(node.GetDouble(name + "X", 0), node.GetDouble(name + "Y", 0), node.GetDouble(name + "Z", 0));
        }

        private static List<StgNode> Nodes(StgNode node, string name)
        {
            var array = node.GetArray(name, StgType.Stg);
            var result = new List<StgNode>();
            for (int i = 0; array != null && i < array.Count; i++) result.Add(array.GetNode(i));
            return result;
        }
    }
}
