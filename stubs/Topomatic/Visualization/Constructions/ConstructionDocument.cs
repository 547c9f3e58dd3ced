// Stand-in of the CAD host's API: parametric construction templates (read from the stand-in's own JSON template file) and the element built from one.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Newtonsoft.Json.Linq;
using Topomatic.Cad.Foundation;
using Topomatic.Visualization.Geometry;

namespace Topomatic.Visualization.Constructions
{
    /// <summary>
    /// A construction template. The host's template format cannot be had; the stand-in reads a JSON file:
    /// { "Properties": [ { "Name": ..., "Tag": ..., "Value": number or text } ],
    ///   "Positions": [ [x, y, z], ... ], "Triangles": [ [a, b, c], ... ] }.
    /// Its parameters are not re-evaluated: the mesh is used as it is written.
    /// </summary>
    public class ConstructionDocument
    {
        public ConstructionDocument()
        {
            Properties = new List<ImProperty>();
            Positions = new List<Vector3D>();
            Triangles = new List<int[]>();
        }

        public string FileName { get; internal set; }

        internal List<ImProperty> Properties { get; }

        internal List<Vector3D> Positions { get; }

        internal List<int[]> Triangles { get; }

        public void LoadFromFile(string fileName)
        {
            var root = JObject.Parse(File.ReadAllText(fileName));
            Properties.Clear();
            Positions.Clear();
            Triangles.Clear();
            foreach (var item in root["Properties"] as JArray ?? new JArray())
            {
                var value = item["Value"];
                object typed = value == null || value.Type == JTokenType.Null ? null
                    : value.Type == JTokenType.Integer || value.Type == JTokenType.Float ? (object)value.Value<double>() : value.ToString();
                Properties.Add(new ImProperty((string)item["Name"], (string)item["Tag"], typed));
            }
            foreach (var item in root["Positions"] as JArray ?? new JArray())
                Positions.Add(new Vector3D((double)item[0], (double)item[1], (double)item[2]));
            foreach (var item in root["Triangles"] as JArray ?? new JArray())
                Triangles.Add(new[] { (int)item[0], (int)item[1], (int)item[2] });
            FileName = fileName;
        }
    }

    /// <summary>An element built from a construction template: the template's properties (then the given ones) and its mesh.</summary>
    public class ConstructedModel3dElement : TypedObject
    {
        private readonly ConstructionDocument _document;
        private int _updateCount;

        public ConstructedModel3dElement(ConstructionDocument document, ImProperties properties)
            : base(document?.FileName == null ? "Construction" : Path.GetFileNameWithoutExtension(document.FileName), "Construction", new ImProperties(), new ImDocuments())
        {
            _document = document ?? throw new ArgumentNullException(nameof(document));
            foreach (var property in document.Properties) GetProperties().Add(new ImProperty(property.Name, property.Tag, property.Value));
            if (properties != null)
                foreach (var property in properties) GetProperties().Add(property);
        }

        /// <summary>The template the element was built from.</summary>
        internal ConstructionDocument Document
        {
            get { return _document; }
        }

        public bool IsUpdating
        {
            get { return _updateCount > 0; }
        }

        public void BeginUpdate()
        {
            _updateCount++;
        }

        public void EndUpdate()
        {
            if (_updateCount > 0) _updateCount--;
        }

        public override GeometryModel3D GetModel()
        {
            if (_document.Triangles.Count == 0) return null;
            var mesh = new MeshGeometry3D();
            foreach (var position in _document.Positions) mesh.Positions.Add(new Vector3F((float)position.X, (float)position.Y, (float)position.Z));
            foreach (var triangle in _document.Triangles) mesh.TriangleIndices.Add(new Face(triangle[0], triangle[1], triangle[2]));
            var model = new GeometryModel3D();
            model.Meshes.Add("Mesh", mesh);
            return model;
        }
    }
}
