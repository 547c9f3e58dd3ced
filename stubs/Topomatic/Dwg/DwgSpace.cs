// Stand-in of the CAD host's API: a drawing space (model or paper space; value of Drawing.ActiveSpace and DwgLayout.PaperSpace).
using System;
using System.Collections.Generic;
using Topomatic.Cad.Foundation;
using Topomatic.Dwg.Entities;

namespace Topomatic.Dwg
{
    /// <summary>The entities of one block, with factories that create an entity, add it here and return it.</summary>
    public class DwgSpace
    {
        internal DwgSpace(DwgBlock block)
        {
            Block = block;
        }

        internal DwgBlock Block { get; }

        public DwgEntities Entities
        {
            get { return Block.Entities; }
        }

        public void Add(DwgEntity entity)
        {
            Entities.Add(entity);
        }

        /// <summary>Adds an open 2D polyline through the points.</summary>
        public DwgEntity AddPolyline(IList<Vector2D> points)
        {
            var polyline = new DwgPolyline();
            if (points != null)
                foreach (var point in points) polyline.Add(new BugleVector2D(point, 0.0));
            Add(polyline);
            return polyline;
        }

        /// <summary>Adds a linear dimension between two points, measured along the angle, with its line through the given point.</summary>
        public DwgDimensionRotated AddDimRotated(Vector2D first, Vector2D second, Vector2D linePoint, double rotation)
        {
            var dimension = new DwgDimensionRotated
            {
                BasePoint1 = first,
                BasePoint2 = second,
                DefinitionPoint = linePoint,
                Rotation = rotation
            };
            Add(dimension);
            return dimension;
        }

        /// <summary>Adds a dimension measured along the line between the two points, with its line through the given point.</summary>
        public DwgDimensionRotated AddDimAligned(Vector2D first, Vector2D second, Vector2D linePoint)
        {
            var dimension = new DwgDimensionAligned
            {
                BasePoint1 = first,
                BasePoint2 = second,
                DefinitionPoint = linePoint
            };
            Add(dimension);
            return dimension;
        }
    }
}
