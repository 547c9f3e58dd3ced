// Stand-in of the CAD host's API: the drawing's generic object collection and the entity collection of a block.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Topomatic.Dwg.Entities;

namespace Topomatic.Dwg
{
    public class DwgCollection<T> : IEnumerable<T> where T : class
    {
        protected readonly List<T> Items = new List<T>();

        public int Count
        {
            get { return Items.Count; }
        }

        public T this[int index]
        {
            get { return Items[index]; }
        }

        public bool Contains(T item)
        {
            return Items.Contains(item);
        }

        public virtual void Add(T item)
        {
            Items.Add(item);
        }

        public virtual bool Remove(T item)
        {
            return Items.Remove(item);
        }

        public IEnumerator<T> GetEnumerator()
        {
            return Items.ToArray().AsEnumerable().GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    /// <summary>Entities of a block; adding and removing raise the owning drawing's events.</summary>
    public class DwgEntities : DwgCollection<DwgEntity>
    {
        internal DwgEntities(DwgBlock owner)
        {
            Owner = owner;
        }

        internal DwgBlock Owner { get; }

        public override void Add(DwgEntity entity)
        {
            if (entity == null) throw new System.ArgumentNullException(nameof(entity));
            if (Items.Contains(entity)) return;
            if (entity.Owner != null && entity.Owner != this) entity.Owner.Remove(entity);
            if (entity.Layer == null && Owner.Drawing != null) entity.Layer = Owner.Drawing.Layers.Current;
            Items.Add(entity);
            entity.Owner = this;
            entity.Drawing = Owner.Drawing;
            Owner.Drawing?.RaiseAfterAddEntity(entity);
        }

        public override bool Remove(DwgEntity entity)
        {
            if (entity == null || !Items.Contains(entity)) return false;
            Owner.Drawing?.RaiseBeforeRemoveEntity(entity);
            Items.Remove(entity);
            entity.Owner = null;
            entity.Drawing = null;
            return true;
        }
    }
}
