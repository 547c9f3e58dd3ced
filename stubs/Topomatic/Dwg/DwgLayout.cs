// Stand-in of the CAD host's API: paper layouts of a drawing and the layout list.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Topomatic.Cad.Foundation;

namespace Topomatic.Dwg
{
    /// <summary>A layout: the model layout, or a paper sheet with its own paper space and page settings (millimetres).</summary>
    public class DwgLayout : DwgObject
    {
        internal DwgLayout(Drawing drawing, string name, bool isModel)
        {
            Name = name;
            IsModel = isModel;
            var block = isModel ? drawing.Blocks.ModelSpace : drawing.Blocks.Add("*Paper_Space_" + name);
            PaperSpace = new DwgSpace(block);
            PaperWidth = 297f;
            PaperHeight = 210f;
        }

        public string Name { get; set; }

        public bool IsModel { get; }

        public int Index { get; set; }

        public bool DisplayMargin { get; set; }

        public float PaperWidth { get; set; }

        public float PaperHeight { get; set; }

        public float LeftMargin { get; set; }

        public float RightMargin { get; set; }

        public float TopMargin { get; set; }

        public float BottomMargin { get; set; }

        public Vector2D PaperImageOrigin { get; set; }

        public DwgSpace PaperSpace { get; }

        public override string ToString()
        {
            return Name;
        }
    }

    /// <summary>The layouts of a drawing (value of Drawing.Layouts); the model layout is first and stays.</summary>
    public class DwgLayouts : IEnumerable<DwgLayout>
    {
        private readonly Drawing _drawing;
        private readonly List<DwgLayout> _layouts = new List<DwgLayout>();

        internal DwgLayouts(Drawing drawing)
        {
            _drawing = drawing;
            Model = new DwgLayout(drawing, "Model", true);
            _layouts.Add(Model);
        }

        internal DwgLayout Model { get; }

        public int Count
        {
            get { return _layouts.Count; }
        }

        public DwgLayout this[int index]
        {
            get { return _layouts[index]; }
        }

        public DwgLayout Add(string name)
        {
            var layout = new DwgLayout(_drawing, name, false) { Index = _layouts.Count };
            _layouts.Add(layout);
            return layout;
        }

        public void RemoveAt(int index)
        {
            var layout = _layouts[index];
            if (layout.IsModel) throw new InvalidOperationException("The model layout cannot be removed.");
            _layouts.RemoveAt(index);
            _drawing.Blocks.Remove(layout.PaperSpace.Block);
            if (_drawing.ActiveLayout == layout) _drawing.ActiveLayout = Model;
        }

        public IEnumerator<DwgLayout> GetEnumerator()
        {
            return _layouts.ToList().GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
