// Stand-in of the CAD host's API: the view layer that shows a drawing's active space in a CadView and selects its entities.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Topomatic.Cad.Foundation;
using Topomatic.Cad.View;
using Topomatic.Cad.View.Hints;
using Topomatic.Dwg.Entities;

namespace Topomatic.Dwg.Layer
{
    /// <summary>Paints the entities of <see cref="Drawing"/>'s active space and selects them by point and frame.</summary>
    public class DrawingLayer : CadViewLayer
    {
        private readonly string _name;
        private readonly DrawingSelectionSet _selectionSet;

        public DrawingLayer(string name)
        {
            _name = name ?? string.Empty;
            _selectionSet = new DrawingSelectionSet(this);
        }

        public override string Name
        {
            get { return _name; }
        }

        /// <summary>The drawing shown.</summary>
        public Drawing Drawing { get; set; }

        public override SelectionSet SelectionSet
        {
            get { return _selectionSet; }
        }

        /// <summary>The topmost (last added) drawing layer of the view, or Nothing.</summary>
        public static DrawingLayer GetDrawingLayer(CadView view)
        {
            return view?.Layers.OfType<DrawingLayer>().LastOrDefault();
        }

        internal IEnumerable<DwgEntity> Entities
        {
            get { return Drawing == null ? Enumerable.Empty<DwgEntity>() : Drawing.ActiveSpace.Entities.Where(e => e.IsVisible); }
        }

        protected override bool OnGetLimits(out BoundingBox2D limits)
        {
            limits = DwgEntity.MergeBounds(Entities);
            return !limits.IsInfinity && !limits.IsNan;
        }

        protected override void OnPaint(CadPen pen)
        {
            foreach (var entity in Entities.OrderByDescending(e => e.IsBackgroud))
            {
                pen.Color = DrawingConsts.EntityColor(entity.Color, entity.Transparency, entity.Layer, System.Drawing.Color.White,
                    entity.Layer == null ? System.Drawing.Color.White : CadColor.VisualColor(entity.Layer.Color, true, true, true), true, true, true);
                DwgEntityController.For(entity).PaintEntity(entity, new PaintEntityEventArgs(false, pen));
            }
        }

        protected override void OnHilightObject(CadPen pen, object obj)
        {
            var entity = obj as DwgEntity ?? (obj as DwgSubEntity)?.Owner;
            if (entity != null) DwgEntityController.For(entity).PaintEntity(entity, new PaintEntityEventArgs(true, pen));
        }

        /// <summary>The selection of a drawing layer: its objects are the visible entities of the active space.</summary>
        private sealed class DrawingSelectionSet : SelectionSet
        {
            private readonly DrawingLayer _owner;

            public DrawingSelectionSet(DrawingLayer owner) : base(owner)
            {
                _owner = owner;
            }

            public override IEnumerable GetSelectable()
            {
                return _owner.Entities.ToList();
            }

            public override bool IsEnable(object obj)
            {
                var entity = obj as DwgEntity;
                return entity != null && entity.IsEnable && _owner.Enable;
            }

            /// <summary>Entities within a unit of the point (plan), nearest first.</summary>
            public override IEnumerable<KeyValuePair<double, object>> GetObjectsAtPoint(Vector3D point, Predicate<object> match, int waitTimeOut)
            {
                var box = new BoundingBox2D(new Vector2D(point.X - 1, point.Y - 1), new Vector2D(point.X + 1, point.Y + 1));
                return _owner.Entities
                    .Where(e => (match == null || match(e)) && e.IntersectWith(box, 1.0))
                    .Select(e => new KeyValuePair<double, object>(Distance(e, point.Pos), e))
                    .OrderBy(pair => pair.Key)
                    .ToList();
            }

            /// <summary>Window mode takes entities wholly inside the frame; other modes take those touching it.</summary>
            public override void GetObjectsByFrame(FrameSelectType mode, RectangleD rect, Predicate<object> match, Action<object> action)
            {
                var frame = rect.ToBoundingBox();
                foreach (var entity in _owner.Entities.ToList())
                {
                    if (match != null && !match(entity)) continue;
                    bool take = mode == FrameSelectType.Window ? frame.Contains(entity.Bounds) == ContainmentType.Contains : entity.IntersectWith(frame, 1.0);
                    if (take) action(entity);
                }
            }

            /// <summary>Removes the selected entities from the drawing.</summary>
            public override void Erase()
            {
                foreach (var entity in this.Cast<object>().OfType<DwgEntity>().ToList())
                    entity.Owner?.Remove(entity);
                Clear();
            }

            private static double Distance(DwgEntity entity, Vector2D point)
            {
                double best = double.MaxValue;
                foreach (var line in entity.GetOutline())
                    for (int i = 0; i < line.Count; i++)
                    {
                        var a = line[i].Pos;
                        best = Math.Min(best, (a - point).Length);
                        if (i == 0) continue;
                        var b = line[i - 1].Pos;
                        var d = b - a;
                        double len2 = d.X * d.X + d.Y * d.Y;
                        if (len2 <= 0) continue;
                        double t = Math.Max(0, Math.Min(1, ((point.X - a.X) * d.X + (point.Y - a.Y) * d.Y) / len2));
                        best = Math.Min(best, (a + d * t - point).Length);
                    }
                return best;
            }
        }
    }
}
