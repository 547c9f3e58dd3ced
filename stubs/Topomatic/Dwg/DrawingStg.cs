// Stand-in of the CAD host's API: the whole drawing written to and read from an Stg node (linetypes, layers, blocks, layouts, entities, extension dictionaries, object ids).
using System;
using System.Collections.Generic;
using System.Linq;
using Topomatic.Cad.Foundation;
using Topomatic.Dwg.Entities;
using Topomatic.Stg;

namespace Topomatic.Dwg
{
    public partial class Drawing : IStgSerializable
    {
        private const string PaperSpacePrefix = "*Paper_Space_";

        /// <summary>Writes the drawing's tables, blocks, layouts and entities (with their extension dictionaries and ids) to the node.</summary>
        public void SaveToStg(StgNode node)
        {
            if (node == null) throw new ArgumentNullException(nameof(node));
            var linetypes = node.AddArray("Linetypes", StgType.Stg);
            foreach (var linetype in Linetypes)
            {
                var item = linetypes.AddNode();
                SaveObject(item, linetype);
                item.AddString("Name", linetype.Name);
                item.AddString("Description", linetype.Description);
                var pattern = item.AddArray("Pattern", StgType.Stg);
                foreach (var element in linetype.LinetypePattern)
                {
                    var p = pattern.AddNode();
                    p.AddDouble("DashDotLength", element.DashDotLength);
                    p.AddInt32("ElementType", element.ElementType);
                    p.AddDouble("Height", element.Height);
                    p.AddDouble("Rotation", element.Rotation);
                    p.AddDouble("Scale", element.Scale);
                    p.AddDouble("XOffset", element.XOffset);
                    p.AddDouble("YOffset", element.YOffset);
                    p.AddString("Filename", element.Filename);
                    p.AddString("Style", element.Style);
                    p.AddString("TextString", element.TextString);
                    p.AddInt32("ShapeNumber", element.ShapeNumber);
                }
            }
            var layers = node.AddArray("Layers", StgType.Stg);
            foreach (var layer in Layers)
            {
                var item = layers.AddNode();
                SaveObject(item, layer);
                item.AddString("Name", layer.Name);
                item.AddInt32("Color", layer.Color.ToCompressValue());
                item.AddInt32("Visible", layer.Visible ? 1 : 0);
                item.AddInt32("Enable", layer.Enable ? 1 : 0);
                item.AddInt32("Plottable", layer.Plottable ? 1 : 0);
                item.AddInt32("Lineweight", (int)layer.Lineweight);
                item.AddInt32("Transparency", layer.Transparency.Value);
                if (layer.Linetype != null) item.AddString("Linetype", layer.Linetype.Name);
            }
            if (Layers.Current != null) node.AddString("CurrentLayer", Layers.Current.Name);
            var blocks = node.AddArray("Blocks", StgType.Stg);
            foreach (var block in Blocks)
            {
                if (block.Name.StartsWith(PaperSpacePrefix, StringComparison.Ordinal)) continue;
                var item = blocks.AddNode();
                item.AddString("Name", block.Name);
                SaveBlock(item, block);
            }
            var layouts = node.AddArray("Layouts", StgType.Stg);
            foreach (var layout in Layouts)
            {
                if (layout.IsModel) continue;
                var item = layouts.AddNode();
                SaveObject(item, layout);
                item.AddString("Name", layout.Name);
                item.AddInt32("Index", layout.Index);
                item.AddInt32("DisplayMargin", layout.DisplayMargin ? 1 : 0);
                item.AddDouble("PaperWidth", layout.PaperWidth);
                item.AddDouble("PaperHeight", layout.PaperHeight);
                item.AddDouble("LeftMargin", layout.LeftMargin);
                item.AddDouble("RightMargin", layout.RightMargin);
                item.AddDouble("TopMargin", layout.TopMargin);
                item.AddDouble("BottomMargin", layout.BottomMargin);
                StgPoints.SavePoint(item, "PaperImageOrigin", new Vector3D(layout.PaperImageOrigin, 0));
                if (layout == ActiveLayout) item.AddInt32("Active", 1);
                SaveBlock(item, layout.PaperSpace.Block);
            }
            node.AddInt32("DisplayWipeout", DisplayWipeout ? 1 : 0);
        }

        /// <summary>
        /// Replaces this drawing's content by what <see cref="SaveToStg"/> wrote: tables are brought to the saved
        /// ones (layer and linetype objects of a saved name are kept), and every entity is read anew.
        /// </summary>
        public void LoadFromStg(StgNode node)
        {
            if (node == null) throw new ArgumentNullException(nameof(node));
            BeginUpdate();
            try
            {
                ClearContent();

                var linetypes = Nodes(node, "Linetypes");
                Linetypes.Retain(new HashSet<string>(linetypes.Select(item => item.GetString("Name", string.Empty)), StringComparer.OrdinalIgnoreCase));
                foreach (var item in linetypes)
                {
                    var pattern = new LinetypePattern();
                    foreach (var p in Nodes(item, "Pattern"))
                    {
                        var element = pattern.Add();
                        int type = p.GetInt32("ElementType", 0);
                        element.DashDotLength = p.GetDouble("DashDotLength", 0);
                        element.IsAbsoluteRotation = (type & 1) != 0;
                        element.IsTextString = (type & 2) != 0;
                        element.IsShape = (type & 4) != 0;
                        element.Height = p.GetDouble("Height", 0);
                        element.Rotation = p.GetDouble("Rotation", 0);
                        element.Scale = p.GetDouble("Scale", 1);
                        element.XOffset = p.GetDouble("XOffset", 0);
                        element.YOffset = p.GetDouble("YOffset", 0);
                        element.Filename = p.GetString("Filename", string.Empty);
                        element.Style = p.GetString("Style", string.Empty);
                        element.TextString = p.GetString("TextString", string.Empty);
                        element.ShapeNumber = p.GetInt32("ShapeNumber", 0);
                    }
                    string name = item.GetString("Name", string.Empty);
                    var linetype = Linetypes[name];
                    if (linetype == null) linetype = Linetypes.Add(name, item.GetString("Description", string.Empty), pattern);
                    else if (linetype != Linetypes.ByLayer && linetype != Linetypes.ByBlock && linetype != Linetypes.Continuous)
                    {
                        linetype.Description = item.GetString("Description", string.Empty);
                        linetype.LinetypePattern.Clear();
                        foreach (var element in pattern) CopyPatternItem(element, linetype.LinetypePattern.Add());
                    }
                    LoadObject(item, linetype);
                }

                var layers = Nodes(node, "Layers");
                Layers.Current = Layers["0"];
                Layers.Retain(new HashSet<string>(layers.Select(item => item.GetString("Name", string.Empty)), StringComparer.OrdinalIgnoreCase));
                foreach (var item in layers)
                {
                    var layer = Layers.Add(item.GetString("Name", "0"));
                    layer.Color = CadColor.FromCompressValue(item.GetInt32("Color", CadColor.White.ToCompressValue()));
                    layer.Visible = item.GetInt32("Visible", 1) != 0;
                    layer.Enable = item.GetInt32("Enable", 1) != 0;
                    layer.Plottable = item.GetInt32("Plottable", 1) != 0;
                    layer.Lineweight = (Lineweight)item.GetInt32("Lineweight", (int)Lineweight.WEIGHT_DEFAULT);
                    layer.Transparency = new Transparency(item.GetInt32("Transparency", Transparency.Opaque.Value));
                    layer.Linetype = Linetypes[item.GetString("Linetype", null)] ?? Linetypes.Continuous;
                    LoadObject(item, layer);
                }
                Layers.Current = Layers[node.GetString("CurrentLayer", "0")] ?? Layers["0"];

                foreach (var item in Nodes(node, "Blocks"))
                {
                    string name = item.GetString("Name", DwgBlocks.ModelSpaceName);
                    LoadBlock(item, string.Equals(name, DwgBlocks.ModelSpaceName, StringComparison.OrdinalIgnoreCase) ? Blocks.ModelSpace : Blocks.Add(name));
                }
                DwgLayout active = null;
                foreach (var item in Nodes(node, "Layouts"))
                {
                    var layout = Layouts.Add(item.GetString("Name", "Layout"));
                    layout.Index = item.GetInt32("Index", layout.Index);
                    layout.DisplayMargin = item.GetInt32("DisplayMargin", 0) != 0;
                    layout.PaperWidth = (float)item.GetDouble("PaperWidth", 297);
                    layout.PaperHeight = (float)item.GetDouble("PaperHeight", 210);
                    layout.LeftMargin = (float)item.GetDouble("LeftMargin", 0);
                    layout.RightMargin = (float)item.GetDouble("RightMargin", 0);
                    layout.TopMargin = (float)item.GetDouble("TopMargin", 0);
                    layout.BottomMargin = (float)item.GetDouble("BottomMargin", 0);
                    layout.PaperImageOrigin = StgPoints.LoadPoint(item, "PaperImageOrigin").Pos;
                    LoadObject(item, layout);
                    LoadBlock(item, layout.PaperSpace.Block);
                    if (item.GetInt32("Active", 0) != 0) active = layout;
                }
                ActiveLayout = active;
                DisplayWipeout = node.GetInt32("DisplayWipeout", 1) != 0;
            }
            finally
            {
                EndUpdate();
            }
        }

        private static void SaveBlock(StgNode node, DwgBlock block)
        {
            SaveObject(node, block);
            var entities = node.AddArray("Entities", StgType.Stg);
            foreach (var entity in block.Entities)
            {
                var item = entities.AddNode();
                item.AddString("Type", entity.EntityName);
                item.AddString("ClrType", entity.GetType().AssemblyQualifiedName);
                SaveObject(item, entity);
                entity.SaveToStg(item);
            }
        }

        private void LoadBlock(StgNode node, DwgBlock block)
        {
            LoadObject(node, block);
            foreach (var item in Nodes(node, "Entities"))
            {
                var entity = CreateEntity(item.GetString("Type", null));
                if (entity == null)
                {
                    // An entity type with no alias registered is made by its own type, as it was saved.
                    var type = Type.GetType(item.GetString("ClrType", string.Empty), false);
                    if (type == null || !typeof(DwgEntity).IsAssignableFrom(type))
                        throw new InvalidOperationException("Unknown drawing entity type " + item.GetString("Type", "?") + ".");
                    entity = (DwgEntity)Activator.CreateInstance(type, true);
                }
                entity.LoadFromStg(item, this);
                LoadObject(item, entity);
                block.Entities.Add(entity);
            }
        }

        private static void SaveObject(StgNode node, DwgObject item)
        {
            node.AddString("ObjectID", item.ObjectID.ToString(System.Globalization.CultureInfo.InvariantCulture));
            if (item.HasExtensionDictionary) SaveDictionary(node.AddArray("ExtensionDictionary", StgType.Stg).AddNode(), item.GetExtensionDictionary());
        }

        private static void LoadObject(StgNode node, DwgObject item)
        {
            long id;
            if (long.TryParse(node.GetString("ObjectID", string.Empty), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, out id))
                item.RestoreObjectID(id);
            var dictionary = node.GetArray("ExtensionDictionary", StgType.Stg);
            if (dictionary == null || dictionary.Count == 0)
            {
                if (item.HasExtensionDictionary) foreach (var key in item.GetExtensionDictionary().Keys) item.GetExtensionDictionary().Remove(key);
                return;
            }
            item.CreateExtensionDictionary();
            var target = item.GetExtensionDictionary();
            foreach (var key in target.Keys) target.Remove(key);
            LoadDictionary(dictionary.GetNode(0), target);
        }

        private static void SaveDictionary(StgNode node, DwgDictionary dictionary)
        {
            var items = node.AddArray("Items", StgType.Stg);
            foreach (var entry in dictionary)
            {
                var item = items.AddNode();
                item.AddString("Key", entry.Key);
                if (entry.Value is DwgDictionary d) SaveDictionary(item.AddArray("Dictionary", StgType.Stg).AddNode(), d);
                else if (entry.Value is int i) item.AddInt32("Integer", i);
                else item.AddString("String", entry.Value as string);
            }
        }

        private static void LoadDictionary(StgNode node, DwgDictionary dictionary)
        {
            foreach (var item in Nodes(node, "Items"))
            {
                string key = item.GetString("Key", string.Empty);
                var sub = item.GetArray("Dictionary", StgType.Stg);
                if (sub != null && sub.Count > 0) LoadDictionary(sub.GetNode(0), dictionary.AddDictionary(key));
                else if (item.IsExists("Integer")) dictionary.SetInteger(key, item.GetInt32("Integer", 0));
                else dictionary.SetString(key, item.GetString("String", string.Empty));
            }
        }

        private static void CopyPatternItem(LinetypePatternItem from, LinetypePatternItem to)
        {
            to.DashDotLength = from.DashDotLength;
            to.IsAbsoluteRotation = from.IsAbsoluteRotation;
            to.IsShape = from.IsShape;
            to.IsTextString = from.IsTextString;
            to.Height = from.Height;
            to.Rotation = from.Rotation;
            to.Scale = from.Scale;
            to.XOffset = from.XOffset;
            to.YOffset = from.YOffset;
            to.Filename = from.Filename;
            to.Style = from.Style;
            to.TextString = from.TextString;
            to.ShapeNumber = from.ShapeNumber;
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
