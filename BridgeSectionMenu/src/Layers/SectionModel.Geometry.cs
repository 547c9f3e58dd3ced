using System;
using System.Collections.Generic;
using Topomatic.Cad.Foundation;

namespace BridgeSectionMenu.Layers
{
    /// <summary>
    /// The plane-cut helpers SectionGeometryHelper takes from SectionModel: the cutter segments, the
    /// plan line of a cutter, the cut of a mesh triangle and the joiner of the cut pieces.
    /// </summary>
    public partial class SectionModel
    {
        /// <summary>
        /// One straight cutter of the section polyline, in plan at elevation 0.
        /// </summary>
        public class LineSegment
        {
            public Vector3D StartPoint { get; set; }
            public Vector3D EndPoint { get; set; }
        }

        /// <summary>
        /// The plan line of a cutter: distances across it and stations along it from its start.
        /// </summary>
        public class Line2D
        {
            private readonly Vector2D _start;
            private readonly Vector2D _direction;

            private Line2D(Vector2D start, Vector2D end)
            {
                _start = start;
                Length = (end - start).Length;
                _direction = Length > 0 ? (end - start) / Length : new Vector2D(1.0, 0.0);
            }

            public static Line2D CreateLine2D(Vector2D start, Vector2D end)
            {
                return new Line2D(start, end);
            }

            public double Length { get; }

            /// <summary>
            /// Signed distance from the line, positive to its left.
            /// </summary>
            public double Offset(Vector2D point)
            {
                return Vector2D.Cross(_direction, point - _start);
            }

            public double Station(Vector2D point)
            {
                return Vector2D.Dot(point - _start, _direction);
            }
        }

        /// <summary>
        /// Collects cut segments and gives them back joined into chains, each segment as a pair of
        /// points whose second point starts the next pair of its chain.
        /// </summary>
        public class Joiner3DSegments
        {
            private const double Tolerance = 1e-7;
            private readonly List<KeyValuePair<Vector3D, Vector3D>> _segments = new List<KeyValuePair<Vector3D, Vector3D>>();

            public bool IsEmpty => _segments.Count == 0;

            /// <summary>
            /// Points and repeats are dropped: two triangles that share an edge in the cut plane
            /// both give that edge.
            /// </summary>
            public void Add(Vector3D start, Vector3D end)
            {
                if (Same(start, end)) return;
                foreach (var s in _segments)
                    if ((Same(s.Key, start) && Same(s.Value, end)) || (Same(s.Key, end) && Same(s.Value, start))) return;
                _segments.Add(new KeyValuePair<Vector3D, Vector3D>(start, end));
            }

            public IEnumerable<Vector3D> GetItems()
            {
                var left = new List<KeyValuePair<Vector3D, Vector3D>>(_segments);
                while (left.Count > 0)
                {
                    var end = left[0].Value;
                    yield return left[0].Key;
                    yield return end;
                    left.RemoveAt(0);
                    int next;
                    while ((next = left.FindIndex(s => Same(s.Key, end) || Same(s.Value, end))) >= 0)
                    {
                        var s = left[next];
                        left.RemoveAt(next);
                        yield return end;
                        end = Same(s.Key, end) ? s.Value : s.Key;
                        yield return end;
                    }
                }
            }

            private static bool Same(Vector3D a, Vector3D b)
            {
                return Vector3D.Distance(a, b) <= Tolerance;
            }
        }

        public static class MeshHelper
        {
            private const double Tolerance = 1e-9;

            /// <summary>
            /// Cuts the triangle a, b, c by the vertical plane through the cutter's line and adds
            /// the part of the cut that lies over the cutter (between start and end) to the joiner.
            /// A triangle that only touches the plane at a point, or lies in it, adds nothing.
            /// </summary>
            public static void AddFaceToJoiner3DSegments(Vector3D a, Vector3D b, Vector3D c, Vector2D start, Vector2D end, Line2D line, BoundingBox2D box, Joiner3DSegments joiner)
            {
                // Triangles wholly beside the cutter's plan extent are skipped at once.
                if (Math.Max(a.X, Math.Max(b.X, c.X)) < box.Min.X - Tolerance || Math.Min(a.X, Math.Min(b.X, c.X)) > box.Max.X + Tolerance ||
                    Math.Max(a.Y, Math.Max(b.Y, c.Y)) < box.Min.Y - Tolerance || Math.Min(a.Y, Math.Min(b.Y, c.Y)) > box.Max.Y + Tolerance)
                    return;

                var corners = new[] { a, b, c };
                var offsets = new[] { line.Offset(a.Pos), line.Offset(b.Pos), line.Offset(c.Pos) };
                var points = new List<Vector3D>();
                for (int i = 0; i < 3; i++)
                {
                    int j = (i + 1) % 3;
                    if (Math.Abs(offsets[i]) <= Tolerance) AddPoint(points, corners[i]);
                    else if (Math.Abs(offsets[j]) > Tolerance && (offsets[i] > 0) != (offsets[j] > 0))
                        AddPoint(points, corners[i] + (corners[j] - corners[i]) * (offsets[i] / (offsets[i] - offsets[j])));
                }
                if (points.Count != 2) return;

                // The cut is kept between stations 0 and the cutter's length; a vertical cut stands
                // at one station and is kept whole when that station lies over the cutter.
                double s0 = line.Station(points[0].Pos), s1 = line.Station(points[1].Pos);
                if (Math.Abs(s1 - s0) <= Tolerance)
                {
                    if (s0 >= -Tolerance && s0 <= line.Length + Tolerance) joiner.Add(points[0], points[1]);
                    return;
                }
                double lo = Math.Max(0.0, Math.Min(s0, s1)), hi = Math.Min(line.Length, Math.Max(s0, s1));
                if (hi - lo <= Tolerance) return;
                Func<double, Vector3D> at = s => points[0] + (points[1] - points[0]) * ((s - s0) / (s1 - s0));
                joiner.Add(at(s0 <= s1 ? lo : hi), at(s0 <= s1 ? hi : lo));
            }

            private static void AddPoint(List<Vector3D> points, Vector3D point)
            {
                foreach (var p in points)
                    if (Vector3D.Distance(p, point) <= Tolerance) return;
                points.Add(point);
            }
        }
    }
}
