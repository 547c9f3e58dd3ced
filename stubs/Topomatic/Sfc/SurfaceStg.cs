// Stand-in of the CAD host's API: the surface's points, triangles, structure lines and patches written to and read from an Stg node.
using System.Collections.Generic;
using System.Linq;
using Topomatic.Cad.Foundation;
using Topomatic.Stg;

namespace Topomatic.Sfc
{
    public partial class Surface : IStgSerializable
    {
        /// <summary>Writes the points, triangles, structure lines (with their ids) and patches (with the handle counter) to the node.</summary>
        public void SaveToStg(StgNode node)
        {
            if (node == null) throw new System.ArgumentNullException(nameof(node));
            var points = node.AddArray("Points", StgType.Stg);
            foreach (var p in Points.Items)
            {
                var item = points.AddNode();
                item.AddDouble("X", p.Vertex.X);
                item.AddDouble("Y", p.Vertex.Y);
                item.AddDouble("Z", p.Vertex.Z);
                if (p.IsRemoved) item.AddInt32("Removed", 1);
            }
            var triangles = node.AddArray("Triangles", StgType.Stg);
            foreach (var t in Triangles.Items)
            {
                var item = triangles.AddNode();
                item.AddInt32("A", t.A);
                item.AddInt32("B", t.B);
                item.AddInt32("C", t.C);
                item.AddInt32("Patch", t.Patch);
                item.AddInt32("Flags", (int)t.Flags);
                if (t.IsRemoved) item.AddInt32("Removed", 1);
            }
            var lines = node.AddArray("StructureLines", StgType.Stg);
            foreach (var line in StructureLines.Items)
            {
                var item = lines.AddNode();
                item.AddInt32("Uid", line.Uid);
                item.AddString("Description", line.Description);
                item.AddString("Layer", line.Layer.ToString(System.Globalization.CultureInfo.InvariantCulture));
                item.AddString("Nodes", string.Join(" ", line.Select(n => n.Index.ToString(System.Globalization.CultureInfo.InvariantCulture))));
            }
            var patches = node.AddArray("Patches", StgType.Stg);
            foreach (var patch in Patchs)
            {
                var item = patches.AddNode();
                item.AddInt32("Handle", patch.Handle);
                item.AddInt32("Code", patch.Code);
            }
            node.AddInt32("LastPatchHandle", Patchs.LastHandle);
        }

        /// <summary>Replaces the points, triangles, structure lines and patches by what <see cref="SaveToStg"/> wrote.</summary>
        public void LoadFromStg(StgNode node)
        {
            if (node == null) throw new System.ArgumentNullException(nameof(node));
            Points.Items.Clear();
            foreach (var item in Nodes(node, "Points"))
                Points.Items.Add(new SurfacePoint(new Vector3D(item.GetDouble("X", 0), item.GetDouble("Y", 0), item.GetDouble("Z", 0))) { IsRemoved = item.GetInt32("Removed", 0) != 0 });
            Triangles.Items.Clear();
            foreach (var item in Nodes(node, "Triangles"))
                Triangles.Items.Add(new SurfaceTriangle
                {
                    A = item.GetInt32("A", 0),
                    B = item.GetInt32("B", 0),
                    C = item.GetInt32("C", 0),
                    Patch = item.GetInt32("Patch", 0),
                    Flags = (TriangleFlags)item.GetInt32("Flags", 0),
                    IsRemoved = item.GetInt32("Removed", 0) != 0
                });
            StructureLines.Items.Clear();
            foreach (var item in Nodes(node, "StructureLines"))
            {
                long layer;
                long.TryParse(item.GetString("Layer", "0"), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, out layer);
                var line = new StructureLine { Description = item.GetString("Description", string.Empty), Layer = layer };
                foreach (var index in item.GetString("Nodes", string.Empty).Split(new[] { ' ' }, System.StringSplitOptions.RemoveEmptyEntries))
                    line.Add(int.Parse(index, System.Globalization.CultureInfo.InvariantCulture));
                line.Uid = item.GetInt32("Uid", 0);
                StructureLines.Add(line);
            }
            Patchs.Reset(Nodes(node, "Patches").Select(item => new KeyValuePair<int, int>(item.GetInt32("Handle", 0), item.GetInt32("Code", 0))).ToList(),
                node.GetInt32("LastPatchHandle", 0));
            OnContentChanged();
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
