// Stand-in of the CAD host's API: the DWG drawing document (tables, blocks, layouts, active space, change events, entity activators).
using System;
using System.Collections.Generic;
using System.Linq;
using Topomatic.Cad.Foundation;
using Topomatic.Dwg.Entities;

namespace Topomatic.Dwg
{
    /// <summary>
    /// An in-memory drawing. Entities live in blocks (model space first); adding, changing and removing them raise
    /// AfterAddEntity, ModifyEntity and BeforeRemoveEntity with the entity as sender; BeginUpdate/EndUpdate raise
    /// BeforeUpdate/AfterUpdate around a batch.
    /// </summary>
    public partial class Drawing : IDisposable
    {
        private static readonly Dictionary<string, Func<DwgEntity>> s_activators = new Dictionary<string, Func<DwgEntity>>(StringComparer.OrdinalIgnoreCase);

        private DwgLayout _activeLayout;
        private int _updateCount;

        public Drawing()
        {
            Linetypes = new DwgLinetypes();
            Layers = new DwgLayers(this);
            Blocks = new DwgBlocks(this);
            Layouts = new DwgLayouts(this);
            Layouts.Add("Layout1");
            _activeLayout = Layouts.Model;
            DisplayWipeout = true;
            Bounds = BoundingBox2D.Empty;
        }

        public event EventHandler AfterAddEntity;

        public event EventHandler ModifyEntity;

        public event EventHandler BeforeRemoveEntity;

        public event EventHandler BeforeUpdate;

        public event EventHandler AfterUpdate;

        public DwgLayers Layers { get; }

        public DwgLinetypes Linetypes { get; }

        public DwgBlocks Blocks { get; }

        public DwgLayouts Layouts { get; }

        /// <summary>The layout shown; Nothing or the model layout make model space active.</summary>
        public DwgLayout ActiveLayout
        {
            get { return _activeLayout; }
            set { _activeLayout = value ?? Layouts.Model; }
        }

        /// <summary>The space of the active layout: model space, or the active sheet's paper space.</summary>
        public DwgSpace ActiveSpace
        {
            get { return _activeLayout.PaperSpace; }
        }

        public bool DisplayWipeout { get; set; }

        /// <summary>Extents of model space as of the last <see cref="UpdateBounds"/>.</summary>
        public BoundingBox2D Bounds { get; private set; }

        public bool IsUpdating
        {
            get { return _updateCount > 0; }
        }

        /// <summary>Registers the factory that creates a custom entity of the given alias when a drawing is read.</summary>
        public static void RegisterActivator(string alias, Func<DwgEntity> activator)
        {
            if (string.IsNullOrEmpty(alias)) throw new ArgumentException("An activator needs an alias.", nameof(alias));
            if (activator == null) throw new ArgumentNullException(nameof(activator));
            lock (s_activators) s_activators[alias] = activator;
        }

        /// <summary>Creates an entity by its alias (a registered custom entity or a built-in one), or Nothing.</summary>
        public static DwgEntity CreateEntity(string alias)
        {
            Func<DwgEntity> activator;
            lock (s_activators)
            {
                if (alias != null && s_activators.TryGetValue(alias, out activator)) return activator();
            }
            return DwgEntity.CreateBuiltIn(alias);
        }

        public void BeginUpdate()
        {
            BeginUpdate(null);
        }

        /// <summary>Starts a batch of changes (the caption names it for undo); batches nest.</summary>
        public void BeginUpdate(string caption)
        {
            if (_updateCount++ == 0) BeforeUpdate?.Invoke(this, EventArgs.Empty);
        }

        public void EndUpdate()
        {
            if (_updateCount == 0) return;
            if (--_updateCount == 0) AfterUpdate?.Invoke(this, EventArgs.Empty);
        }

        public void UpdateBounds()
        {
            Bounds = Blocks.ModelSpace.Bounds;
        }

        /// <summary>Replaces this drawing's content by a copy of the other drawing's tables, entities and layouts.</summary>
        public void Assign(Drawing source)
        {
            if (source == null) throw new ArgumentNullException(nameof(source));
            if (ReferenceEquals(source, this)) return;
            BeginUpdate();
            try
            {
                ClearContent();

                foreach (var linetype in source.Linetypes)
                {
                    var pattern = new LinetypePattern();
                    foreach (var item in linetype.LinetypePattern)
                    {
                        var copy = pattern.Add();
                        copy.DashDotLength = item.DashDotLength;
                        copy.IsAbsoluteRotation = item.IsAbsoluteRotation;
                        copy.IsShape = item.IsShape;
                        copy.IsTextString = item.IsTextString;
                        copy.Height = item.Height;
                        copy.Rotation = item.Rotation;
                        copy.Scale = item.Scale;
                        copy.XOffset = item.XOffset;
                        copy.YOffset = item.YOffset;
                        copy.Filename = item.Filename;
                        copy.Style = item.Style;
                        copy.TextString = item.TextString;
                        copy.ShapeNumber = item.ShapeNumber;
                    }
                    Linetypes.Add(linetype.Name, linetype.Description, pattern);
                }
                foreach (var layer in source.Layers)
                {
                    var copy = Layers.Add(layer.Name);
                    copy.Color = layer.Color;
                    copy.Visible = layer.Visible;
                    copy.Enable = layer.Enable;
                    copy.Plottable = layer.Plottable;
                    copy.Lineweight = layer.Lineweight;
                    copy.Transparency = layer.Transparency;
                    copy.Linetype = MapLinetype(layer.Linetype);
                }
                if (source.Layers.Current != null) Layers.Current = Layers[source.Layers.Current.Name];

                CopyEntities(source.Blocks.ModelSpace, Blocks.ModelSpace);
                foreach (var block in source.Blocks)
                {
                    if (block == source.Blocks.ModelSpace || block.Name.StartsWith("*Paper_Space_", StringComparison.Ordinal)) continue;
                    CopyEntities(block, Blocks.Add(block.Name));
                }
                DwgLayout active = null;
                foreach (var layout in source.Layouts)
                {
                    if (layout.IsModel) continue;
                    var copy = Layouts.Add(layout.Name);
                    copy.Index = layout.Index;
                    copy.DisplayMargin = layout.DisplayMargin;
                    copy.PaperWidth = layout.PaperWidth;
                    copy.PaperHeight = layout.PaperHeight;
                    copy.LeftMargin = layout.LeftMargin;
                    copy.RightMargin = layout.RightMargin;
                    copy.TopMargin = layout.TopMargin;
                    copy.BottomMargin = layout.BottomMargin;
                    copy.PaperImageOrigin = layout.PaperImageOrigin;
                    CopyEntities(layout.PaperSpace.Block, copy.PaperSpace.Block);
                    if (layout == source.ActiveLayout) active = copy;
                }
                ActiveLayout = active;
                DisplayWipeout = source.DisplayWipeout;
                CopyDictionary(source.Blocks.ModelSpace, Blocks.ModelSpace);
            }
            finally
            {
                EndUpdate();
            }
        }

        /// <summary>Removes every entity, paper layout and block but model space.</summary>
        private void ClearContent()
        {
            foreach (var block in Blocks)
                foreach (var entity in block.Entities.ToList()) block.Entities.Remove(entity);
            for (int i = Layouts.Count - 1; i >= 0; i--)
                if (!Layouts[i].IsModel) Layouts.RemoveAt(i);
            foreach (var block in Blocks.ToList())
                if (block != Blocks.ModelSpace) Blocks.Remove(block);
        }

        private void CopyEntities(DwgBlock from, DwgBlock to)
        {
            CopyDictionary(from, to);
            foreach (var entity in from.Entities)
            {
                var copy = entity.Clone();
                CopyDictionary(entity, copy);
                copy.Layer = entity.Layer == null ? null : Layers[entity.Layer.Name];
                copy.Linetype = MapLinetype(entity.Linetype);
                to.Entities.Add(copy);
            }
        }

        private static void CopyDictionary(DwgObject from, DwgObject to)
        {
            if (!from.HasExtensionDictionary) return;
            to.CreateExtensionDictionary();
            var target = to.GetExtensionDictionary();
            foreach (var item in from.GetExtensionDictionary())
            {
                if (item.Value is DwgDictionary d) target.AddDictionary(item.Key).AssignFrom(d);
                else if (item.Value is int i) target.SetInteger(item.Key, i);
                else target.SetString(item.Key, item.Value as string);
            }
        }

        private DwgLinetype MapLinetype(DwgLinetype linetype)
        {
            return linetype == null ? null : Linetypes[linetype.Name];
        }

        internal void RaiseAfterAddEntity(DwgEntity entity)
        {
            AfterAddEntity?.Invoke(entity, EventArgs.Empty);
        }

        internal void RaiseModifyEntity(DwgEntity entity)
        {
            ModifyEntity?.Invoke(entity, EventArgs.Empty);
        }

        internal void RaiseBeforeRemoveEntity(DwgEntity entity)
        {
            BeforeRemoveEntity?.Invoke(entity, EventArgs.Empty);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposing) return;
            foreach (var block in Blocks)
                foreach (var entity in block.Entities) entity.Dispose();
        }
    }

    /// <summary>The drawing of the host's working model (the plan), which also carries the project's arrangement.</summary>
    public class DwgModelSpace : Drawing
    {
        /// <summary>The project's arrangement (its alignments and surfaces), set by the host when it opens the project.</summary>
        public Topomatic.Alg.Arrangement Arrangement { get; set; }
    }
}
