// Stand-in of the CAD host's API: blocks (named entity containers, model space among them) and the block table.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Topomatic.Cad.Foundation;
using Topomatic.Dwg.Entities;

namespace Topomatic.Dwg
{
    public class DwgBlock : DwgObject
    {
        internal DwgBlock(Drawing drawing, string name)
        {
            Drawing = drawing;
            Name = name;
            Entities = new DwgEntities(this);
        }

        public string Name { get; set; }

        internal Drawing Drawing { get; }

        public DwgEntities Entities { get; }

        /// <summary>The 2D extents of the block's entities (an empty box when it has none).</summary>
        public BoundingBox2D Bounds
        {
            get { return DwgEntity.MergeBounds(Entities); }
        }

        public override string ToString()
        {
            return Name;
        }
    }

    /// <summary>The block table of a drawing (value of Drawing.Blocks).</summary>
    public class DwgBlocks : IEnumerable<DwgBlock>
    {
        public const string ModelSpaceName = "*Model_Space";

        private readonly Drawing _drawing;
        private readonly List<DwgBlock> _blocks = new List<DwgBlock>();

        internal DwgBlocks(Drawing drawing)
        {
            _drawing = drawing;
            ModelSpace = Add(ModelSpaceName);
        }

        public DwgBlock ModelSpace { get; }

        public int Count
        {
            get { return _blocks.Count; }
        }

        /// <summary>The block of that name (without case), or Nothing.</summary>
        public DwgBlock this[string name]
        {
            get { return _blocks.FirstOrDefault(block => string.Equals(block.Name, name, StringComparison.OrdinalIgnoreCase)); }
        }

        /// <summary>Adds a block; an existing block of that name is returned as it is.</summary>
        public DwgBlock Add(string name)
        {
            var existing = this[name];
            if (existing != null) return existing;
            var block = new DwgBlock(_drawing, name);
            _blocks.Add(block);
            return block;
        }

        /// <summary>Removes a block and its entities; model space stays.</summary>
        public void Remove(DwgBlock block)
        {
            if (block == null || block == ModelSpace || !_blocks.Contains(block)) return;
            foreach (var entity in block.Entities.ToList()) block.Entities.Remove(entity);
            _blocks.Remove(block);
        }

        public IEnumerator<DwgBlock> GetEnumerator()
        {
            return _blocks.ToList().GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
