// Stand-in of the CAD host's API: a part of an entity (as picked in a view), with the entity that owns it.
using Topomatic.Dwg.Entities;

namespace Topomatic.Dwg
{
    public class DwgSubEntity
    {
        public DwgSubEntity(DwgEntity owner, int index)
        {
            Owner = owner;
            Index = index;
        }

        public DwgEntity Owner { get; }

        /// <summary>Which part of the owner (its index in the owner's layout).</summary>
        public int Index { get; }
    }
}
