// Stand-in of the CAD host's API: drawing export providers; "DXF" writes a real ASCII DXF (R12) of the drawing's entities.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using Topomatic.Cad.Foundation;
using Topomatic.Dwg;
using Topomatic.Dwg.Entities;
using Topomatic.Visualization.Runtime;

namespace Topomatic.Acax.Export
{
    /// <summary>Writes a drawing to a file of one format; providers are found by their alias ("DXF", "DWG").</summary>
    public abstract class DrawingExportProvider
    {
        private static readonly DrawingExportProvider[] s_providers = { new DxfExportProvider(), new DwgExportProvider() };

        /// <summary>The provider of that alias (without case), or Nothing.</summary>
        public static DrawingExportProvider GetProvider(string alias)
        {
            var key = (alias ?? string.Empty).Trim().TrimStart('.');
            return s_providers.FirstOrDefault(p => string.Equals(p.Alias, key, StringComparison.OrdinalIgnoreCase));
        }

        public abstract string Alias { get; }

        /// <summary>The file extension, without the dot.</summary>
        public abstract string Extention { get; }

        public abstract void SaveToFile(string fileName, Drawing drawing);
    }

    /// <summary>ASCII DXF, release 12 (AC1009).</summary>
    public sealed class DxfExportProvider : DrawingExportProvider
    {
        public override string Alias
        {
            get { return "DXF"; }
        }

        public override string Extention
        {
            get { return "dxf"; }
        }

        public override void SaveToFile(string fileName, Drawing drawing)
        {
            if (fileName == null) throw new ArgumentNullException(nameof(fileName));
            if (drawing == null) throw new ArgumentNullException(nameof(drawing));
            File.WriteAllText(fileName, new DxfWriter(drawing).Write(), Encoding.ASCII);
        }
    }

    /// <summary>
    /// The DWG format cannot be had: this provider writes the same ASCII DXF (R12) content as the DXF provider into
    /// the file it is given, under the .dwg extension. CAD programs that read DXF open it; DWG-only readers do not.
    /// </summary>
    public sealed class DwgExportProvider : DrawingExportProvider
    {
        public override string Alias
        {
            get { return "DWG"; }
        }

        public override string Extention
        {
            get { return "dwg"; }
        }

        public override void SaveToFile(string fileName, Drawing drawing)
        {
            if (fileName == null) throw new ArgumentNullException(nameof(fileName));
            if (drawing == null) throw new ArgumentNullException(nameof(drawing));
            File.WriteAllText(fileName, new DxfWriter(drawing).Write(), Encoding.ASCII);
        }
    }

    /// <summary>
    /// Writes the tables (linetypes, layers) and the entities of model space, then those of each paper layout in paper
    /// space (R12 has a single paper space, so the sheets are placed side by side, 10 units apart). Lines, 2D/3D
    /// polylines, circles, arcs, texts, solids and the 3D faces of 3D models are written as such; ellipses, hatches
    /// (their boundaries), wipeouts, dimensions and leaders as their lines (with the dimension/leader text); custom
    /// entities as their layout. Non-ASCII text is written as \U+XXXX.
    /// </summary>
    internal sealed class DxfWriter
    {
        private readonly Drawing _drawing;
        private readonly StringBuilder _out = new StringBuilder();

        public DxfWriter(Drawing drawing)
        {
            _drawing = drawing;
        }

        public string Write()
        {
            Section("HEADER");
            Pair(9, "$ACADVER");
            Pair(1, "AC1009");
            Pair(9, "$INSUNITS");
            Pair(70, 6);
            Pair(9, "$EXTMIN");
            var bounds = _drawing.Blocks.ModelSpace.Bounds;
            bool empty = bounds.IsInfinity || bounds.IsNan;
            Point(10, empty ? Vector3D.Empty : new Vector3D(bounds.Min, 0));
            Pair(9, "$EXTMAX");
            Point(10, empty ? Vector3D.Empty : new Vector3D(bounds.Max, 0));
            EndSection();

            Section("TABLES");
            WriteLinetypes();
            WriteLayers();
            EndSection();

            Section("ENTITIES");
            foreach (var entity in _drawing.Blocks.ModelSpace.Entities) WriteEntity(entity, null, false);
            double shift = 0;
            foreach (var layout in _drawing.Layouts.Where(l => !l.IsModel).OrderBy(l => l.Index))
            {
                var matrix = Matrix.CreateTranslation(shift, 0, 0);
                foreach (var entity in layout.PaperSpace.Entities) WriteEntity(entity, matrix, true);
                shift += layout.PaperWidth + 10;
            }
            EndSection();
            Pair(0, "EOF");
            return _out.ToString();
        }

        private void WriteLinetypes()
        {
            var linetypes = _drawing.Linetypes.Where(l => !IsByName(l)).ToList();
            Pair(0, "TABLE");
            Pair(2, "LTYPE");
            Pair(70, linetypes.Count);
            foreach (var linetype in linetypes)
            {
                var pattern = linetype.LinetypePattern;
                Pair(0, "LTYPE");
                Pair(2, Name(linetype.Name));
                Pair(70, 0);
                Pair(3, Text(linetype.Description));
                Pair(72, 65);
                Pair(73, pattern.Count);
                Pair(40, pattern.TotalLength);
                foreach (var item in pattern) Pair(49, item.DashDotLength);
            }
            Pair(0, "ENDTAB");
        }

        private void WriteLayers()
        {
            var layers = _drawing.Layers.ToList();
            Pair(0, "TABLE");
            Pair(2, "LAYER");
            Pair(70, layers.Count);
            foreach (var layer in layers)
            {
                int color = ColorIndex(layer.Color, 7);
                Pair(0, "LAYER");
                Pair(2, Name(layer.Name));
                Pair(70, layer.Enable ? 0 : 4);
                Pair(62, layer.Visible ? color : -color);
                Pair(6, Name(layer.Linetype == null || IsByName(layer.Linetype) ? "CONTINUOUS" : layer.Linetype.Name));
            }
            Pair(0, "ENDTAB");
        }

        private void WriteEntity(DwgEntity entity, Matrix matrix, bool paperSpace)
        {
            if (matrix != null)
            {
                entity = entity.Clone();
                entity.Transform(matrix);
            }
            switch (entity)
            {
                case DwgLine line:
                    Common("LINE", entity, paperSpace);
                    Point(10, line.StartPoint);
                    Point(11, line.EndPoint);
                    return;
                case DwgPolyline polyline:
                    Common("POLYLINE", entity, paperSpace);
                    Pair(66, 1);
                    Point(10, new Vector3D(0, 0, polyline.Elevation));
                    Pair(70, polyline.Closed ? 1 : 0);
                    if (polyline.Width != 0) { Pair(40, polyline.Width); Pair(41, polyline.Width); }
                    foreach (var vertex in polyline)
                    {
                        Common("VERTEX", entity, paperSpace);
                        Point(10, new Vector3D(vertex.Vertex, polyline.Elevation));
                        if (vertex.Bugle != 0) Pair(42, vertex.Bugle);
                    }
                    Common("SEQEND", entity, paperSpace);
                    return;
                case DwgPolyline3D polyline3D:
                    Common("POLYLINE", entity, paperSpace);
                    Pair(66, 1);
                    Point(10, Vector3D.Empty);
                    Pair(70, 8 | (polyline3D.Closed ? 1 : 0));
                    foreach (var vertex in polyline3D)
                    {
                        Common("VERTEX", entity, paperSpace);
                        Point(10, vertex);
                        Pair(70, 32);
                    }
                    Common("SEQEND", entity, paperSpace);
                    return;
                case DwgArc arc:
                    Common("ARC", entity, paperSpace);
                    Point(10, arc.Center);
                    Pair(40, arc.Radius);
                    Pair(50, arc.StartAngle * 180 / Math.PI);
                    Pair(51, (arc.StartAngle + arc.FullAngle) * 180 / Math.PI);
                    return;
                case DwgCircle circle:
                    Common("CIRCLE", entity, paperSpace);
                    Point(10, circle.Center);
                    Pair(40, circle.Radius);
                    return;
                case DwgText text:
                    WriteText(entity, paperSpace, text.Position, text.Height, text.Rotation, text.Content);
                    return;
                case DwgSolid solid:
                    Common("SOLID", entity, paperSpace);
                    Point(10, solid.First);
                    Point(11, solid.Second);
                    Point(12, solid.Third);
                    Point(13, solid.Fourth);
                    return;
                case DwgModel3DElement model:
                    foreach (var triangle in model.WorldTriangles())
                    {
                        Common("3DFACE", entity, paperSpace);
                        Point(10, triangle[0]);
                        Point(11, triangle[1]);
                        Point(12, triangle[2]);
                        Point(13, triangle[2]);
                    }
                    return;
                case DwgDimensionRotated dimension:
                    WriteOutline(entity, paperSpace);
                    var middle = dimension.TextDefinitionPoint;
                    var direction = dimension.UpperPoint2 - dimension.UpperPoint1;
                    WriteText(entity, paperSpace, new Vector3D(middle, 0), dimension.TextHeight, Math.Atan2(direction.Y, direction.X), dimension.DisplayText);
                    return;
                case DwgLeader leader:
                    WriteOutline(entity, paperSpace);
                    WriteText(entity, paperSpace, new Vector3D(leader.Position.X, leader.Position.Y + leader.Height * 0.25, 0), leader.Height, 0, leader.Content);
                    return;
                case DwgEllipse _:
                case DwgHatch _:
                case DwgWipeout _:
                    WriteOutline(entity, paperSpace);
                    return;
                default:
                    var parts = new List<DwgEntity>();
                    entity.Layout(parts, new LayoutEntityEventArgs(1.0, 0.0));
                    foreach (var part in parts)
                    {
                        if (part.Layer == null) part.Layer = entity.Layer;
                        WriteEntity(part, null, paperSpace);
                    }
                    return;
            }
        }

        private void WriteOutline(DwgEntity entity, bool paperSpace)
        {
            foreach (var line in entity.GetOutline())
            {
                if (line.Count < 2) continue;
                Common("POLYLINE", entity, paperSpace);
                Pair(66, 1);
                Point(10, Vector3D.Empty);
                Pair(70, 8);
                foreach (var vertex in line)
                {
                    Common("VERTEX", entity, paperSpace);
                    Point(10, vertex);
                    Pair(70, 32);
                }
                Common("SEQEND", entity, paperSpace);
            }
        }

        private void WriteText(DwgEntity entity, bool paperSpace, Vector3D position, double height, double rotation, string content)
        {
            if (string.IsNullOrEmpty(content)) return;
            Common("TEXT", entity, paperSpace);
            Point(10, position);
            Pair(40, height);
            Pair(1, Text(content));
            if (rotation != 0) Pair(50, rotation * 180 / Math.PI);
        }

        private void Common(string type, DwgEntity entity, bool paperSpace)
        {
            Pair(0, type);
            Pair(8, Name(entity.Layer?.Name ?? "0"));
            if (paperSpace) Pair(67, 1);
            if (entity.Linetype != null && !string.Equals(entity.Linetype.Name, "ByLayer", StringComparison.OrdinalIgnoreCase))
                Pair(6, Name(entity.Linetype.Name));
            if (entity.Color != CadColor.ByLayer) Pair(62, ColorIndex(entity.Color, 7));
        }

        private static bool IsByName(DwgLinetype linetype)
        {
            return string.Equals(linetype.Name, "ByLayer", StringComparison.OrdinalIgnoreCase) || string.Equals(linetype.Name, "ByBlock", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>The colour index (0 ByBlock, 256 ByLayer); true and background colours, which R12 lacks, become the fallback.</summary>
        private static int ColorIndex(CadColor color, int fallback)
        {
            int index = color.ColorIndex;
            return index >= 0 ? index : fallback;
        }

        private static string Name(string name)
        {
            return Text(string.IsNullOrEmpty(name) ? "0" : name);
        }

        private static string Text(string value)
        {
            if (string.IsNullOrEmpty(value)) return string.Empty;
            var builder = new StringBuilder(value.Length);
            foreach (char c in value)
            {
                if (c == '\r' || c == '\n') builder.Append(' ');
                else if (c < 128) builder.Append(c);
                else builder.Append("\\U+").Append(((int)c).ToString("X4", CultureInfo.InvariantCulture));
            }
            return builder.ToString();
        }

        private void Section(string name)
        {
            Pair(0, "SECTION");
            Pair(2, name);
        }

        private void EndSection()
        {
            Pair(0, "ENDSEC");
        }

        private void Point(int code, Vector3D point)
        {
            Pair(code, point.X);
            Pair(code + 10, point.Y);
            Pair(code + 20, point.Z);
        }

        private void Pair(int code, string value)
        {
            _out.Append(code.ToString(CultureInfo.InvariantCulture).PadLeft(3)).Append("\r\n").Append(value).Append("\r\n");
        }

        private void Pair(int code, int value)
        {
            Pair(code, value.ToString(CultureInfo.InvariantCulture).PadLeft(6));
        }

        private void Pair(int code, double value)
        {
            if (double.IsNaN(value) || double.IsInfinity(value)) value = 0;
            Pair(code, value.ToString("0.0##########", CultureInfo.InvariantCulture));
        }
    }
}
