// Stand-in of the CAD host's API: drawing layers and the layer table of a drawing.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Topomatic.Cad.Foundation;

namespace Topomatic.Dwg
{
    public class DwgLayer : DwgObject
    {
        internal DwgLayer(string name)
        {
            Name = name;
            Color = CadColor.White;
            Visible = true;
            Enable = true;
            Plottable = true;
            Lineweight = Lineweight.WEIGHT_DEFAULT;
            Transparency = Transparency.Opaque;
        }

        public string Name { get; set; }

        public CadColor Color { get; set; }

        public bool Visible { get; set; }

        public bool Enable { get; set; }

        public bool Plottable { get; set; }

        public Lineweight Lineweight { get; set; }

        public DwgLinetype Linetype { get; set; }

        public Transparency Transparency { get; set; }

        public override string ToString()
        {
            return Name;
        }
    }

    /// <summary>The layer table of a drawing (value of Drawing.Layers); names compare without case.</summary>
    public class DwgLayers : IEnumerable<DwgLayer>
    {
        private readonly Drawing _drawing;
        private readonly Dictionary<string, DwgLayer> _names = new Dictionary<string, DwgLayer>(StringComparer.OrdinalIgnoreCase);
        private readonly List<DwgLayer> _layers = new List<DwgLayer>();

        internal DwgLayers(Drawing drawing)
        {
            _drawing = drawing;
            Current = Add("0");
        }

        /// <summary>Layers by name (a copy; add through <see cref="Add(string)"/>).</summary>
        public Dictionary<string, DwgLayer> Names
        {
            get { return new Dictionary<string, DwgLayer>(_names, StringComparer.OrdinalIgnoreCase); }
        }

        /// <summary>The layer new entities go to.</summary>
        public DwgLayer Current { get; set; }

        public int Count
        {
            get { return _layers.Count; }
        }

        /// <summary>The layer of that name, or Nothing.</summary>
        public DwgLayer this[string name]
        {
            get
            {
                DwgLayer layer;
                return name != null && _names.TryGetValue(name, out layer) ? layer : null;
            }
        }

        /// <summary>Adds a layer; an existing layer of that name is returned as it is.</summary>
        public DwgLayer Add(string name)
        {
            if (string.IsNullOrEmpty(name)) throw new ArgumentException("A layer needs a name.", nameof(name));
            var existing = this[name];
            if (existing != null) return existing;
            var layer = new DwgLayer(name) { Linetype = _drawing.Linetypes.Continuous };
            _names.Add(name, layer);
            _layers.Add(layer);
            return layer;
        }

        public DwgLayer Add(string name, CadColor color, DwgLinetype linetype)
        {
            bool existed = this[name] != null;
            var layer = Add(name);
            if (!existed)
            {
                layer.Color = color;
                layer.Linetype = linetype ?? _drawing.Linetypes.Continuous;
            }
            return layer;
        }

        /// <summary>Removes the layers not named (layer "0" and the current layer stay).</summary>
        internal void Retain(ICollection<string> names)
        {
            foreach (var layer in _layers.ToList())
            {
                if (layer.Name == "0" || layer == Current || names.Contains(layer.Name)) continue;
                _layers.Remove(layer);
                _names.Remove(layer.Name);
            }
        }

        public IEnumerator<DwgLayer> GetEnumerator()
        {
            return _layers.ToList().GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
