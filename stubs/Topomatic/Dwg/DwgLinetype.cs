// Stand-in of the CAD host's API: linetypes, their dash patterns and the linetype table of a drawing.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Topomatic.Dwg
{
    /// <summary>One element of a linetype pattern: a dash (positive), gap (negative) or dot (zero), optionally with a shape or text.</summary>
    public class LinetypePatternItem
    {
        public double DashDotLength { get; set; }

        /// <summary>DXF group 74 flags: 1 absolute rotation, 2 text string, 4 shape.</summary>
        public int ElementType
        {
            get { return (IsAbsoluteRotation ? 1 : 0) | (IsTextString ? 2 : 0) | (IsShape ? 4 : 0); }
        }

        public bool IsAbsoluteRotation { get; set; }

        public bool IsShape { get; set; }

        public bool IsTextString { get; set; }

        public bool IsSimpleDashDot
        {
            get { return !IsShape && !IsTextString; }
        }

        public double Height { get; set; }

        public double Rotation { get; set; }

        public double Scale { get; set; } = 1.0;

        public double XOffset { get; set; }

        public double YOffset { get; set; }

        public string Filename { get; set; } = string.Empty;

        public string Style { get; set; } = string.Empty;

        public string TextString { get; set; } = string.Empty;

        public int ShapeNumber { get; set; }

        internal bool SameAs(LinetypePatternItem other)
        {
            return DashDotLength.Equals(other.DashDotLength) && ElementType == other.ElementType && Height.Equals(other.Height)
                && Rotation.Equals(other.Rotation) && Scale.Equals(other.Scale) && XOffset.Equals(other.XOffset)
                && YOffset.Equals(other.YOffset) && Filename == other.Filename && Style == other.Style
                && TextString == other.TextString && ShapeNumber == other.ShapeNumber;
        }
    }

    public class LinetypePattern : IEnumerable<LinetypePatternItem>
    {
        private readonly List<LinetypePatternItem> _items = new List<LinetypePatternItem>();

        public int Count
        {
            get { return _items.Count; }
        }

        public LinetypePatternItem this[int index]
        {
            get { return _items[index]; }
        }

        public LinetypePatternItem Add()
        {
            var item = new LinetypePatternItem();
            _items.Add(item);
            return item;
        }

        /// <summary>Sum of the absolute element lengths (DXF group 40).</summary>
        public double TotalLength
        {
            get { return _items.Sum(item => Math.Abs(item.DashDotLength)); }
        }

        internal void Clear()
        {
            _items.Clear();
        }

        internal bool SameAs(LinetypePattern other)
        {
            if (other == null) return Count == 0;
            if (other.Count != Count) return false;
            for (int i = 0; i < Count; i++)
                if (!_items[i].SameAs(other._items[i])) return false;
            return true;
        }

        public IEnumerator<LinetypePatternItem> GetEnumerator()
        {
            return _items.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    public class DwgLinetype : DwgObject
    {
        internal DwgLinetype(string name, string description, LinetypePattern pattern)
        {
            Name = name;
            Description = description ?? string.Empty;
            LinetypePattern = pattern ?? new LinetypePattern();
        }

        public string Name { get; set; }

        public string Description { get; set; }

        public LinetypePattern LinetypePattern { get; }

        public override string ToString()
        {
            return Name;
        }
    }

    /// <summary>The linetype table of a drawing (value of Drawing.Linetypes); names compare without case.</summary>
    public class DwgLinetypes : IEnumerable<DwgLinetype>
    {
        private readonly Dictionary<string, DwgLinetype> _names = new Dictionary<string, DwgLinetype>(StringComparer.OrdinalIgnoreCase);
        private readonly List<DwgLinetype> _linetypes = new List<DwgLinetype>();

        internal DwgLinetypes()
        {
            ByLayer = Add("ByLayer", string.Empty, null);
            ByBlock = Add("ByBlock", string.Empty, null);
            Continuous = Add("Continuous", "Solid line", null);
        }

        public DwgLinetype ByLayer { get; }

        public DwgLinetype ByBlock { get; }

        public DwgLinetype Continuous { get; }

        public Dictionary<string, DwgLinetype> Names
        {
            get { return new Dictionary<string, DwgLinetype>(_names, StringComparer.OrdinalIgnoreCase); }
        }

        public int Count
        {
            get { return _linetypes.Count; }
        }

        /// <summary>The linetype of that name, or Nothing.</summary>
        public DwgLinetype this[string name]
        {
            get
            {
                DwgLinetype linetype;
                return name != null && _names.TryGetValue(name, out linetype) ? linetype : null;
            }
        }

        /// <summary>Adds a linetype; an existing linetype of that name is returned as it is.</summary>
        public DwgLinetype Add(string name, string description, LinetypePattern pattern)
        {
            if (string.IsNullOrEmpty(name)) throw new ArgumentException("A linetype needs a name.", nameof(name));
            var existing = this[name];
            if (existing != null) return existing;
            var linetype = new DwgLinetype(name, description, pattern);
            _names.Add(name, linetype);
            _linetypes.Add(linetype);
            return linetype;
        }

        /// <summary>
        /// Returns a linetype with an equal pattern (the one named so first, then any other), or adds one under the
        /// name; a name taken by a different pattern gets a numbered suffix.
        /// </summary>
        public DwgLinetype FindEqualityOrCreate(LinetypePattern pattern, string name, string description)
        {
            pattern = pattern ?? new LinetypePattern();
            var named = this[name];
            if (named != null && named.LinetypePattern.SameAs(pattern)) return named;
            var equal = _linetypes.FirstOrDefault(item => item != ByLayer && item != ByBlock && item.LinetypePattern.SameAs(pattern));
            if (equal != null) return equal;
            string freeName = name;
            for (int n = 1; this[freeName] != null; n++) freeName = name + "_" + n;
            return Add(freeName, description, pattern);
        }

        /// <summary>Removes the linetypes not named (ByLayer, ByBlock and Continuous stay).</summary>
        internal void Retain(ICollection<string> names)
        {
            foreach (var linetype in _linetypes.ToList())
            {
                if (linetype == ByLayer || linetype == ByBlock || linetype == Continuous || names.Contains(linetype.Name)) continue;
                _linetypes.Remove(linetype);
                _names.Remove(linetype.Name);
            }
        }

        public IEnumerator<DwgLinetype> GetEnumerator()
        {
            return _linetypes.ToList().GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
