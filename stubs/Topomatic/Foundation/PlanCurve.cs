// Stand-in of the CAD host's API: shared plan-curve geometry (line and bulge-arc segments) behind Polyline3D, Polyline2D and CompoundLine.
using System;
using System.Collections.Generic;

namespace Topomatic.Cad.Foundation
{
    /// <summary>One segment of a plan curve: a line, or an arc when Bulge is not zero (bulge = tan(sweep/4), positive counter-clockwise).</summary>
    internal sealed class PlanSegment
    {
        public const double Tiny = 1e-12;

        public readonly Vector2D Start;
        public readonly Vector2D End;
        public readonly double Bulge;
        public readonly double StartZ;
        public readonly double EndZ;
        public readonly double Length;
        public readonly double StartStation;
        public readonly bool IsArc;
        public readonly Vector2D Center;
        public readonly double Radius;
        public readonly double StartAngle;
        public readonly double Sweep; // signed, radians

        public PlanSegment(Vector2D start, double startZ, Vector2D end, double endZ, double bulge, double startStation)
        {
            Start = start; End = end; StartZ = startZ; EndZ = endZ; Bulge = bulge; StartStation = startStation;
            var chord = end - start;
            double c = chord.Length;
            IsArc = Math.Abs(bulge) > 1e-10 && c > Tiny;
            if (!IsArc)
            {
                Length = c;
                return;
            }
            Sweep = 4.0 * Math.Atan(bulge);
            Radius = c / (2.0 * Math.Sin(Math.Abs(Sweep) / 2.0));
            var mid = (start + end) / 2.0;
            var leftNormal = new Vector2D(-chord.Y / c, chord.X / c);
            double d = c * (1.0 - bulge * bulge) / (4.0 * bulge);
            Center = mid + leftNormal * d;
            StartAngle = Math.Atan2(start.Y - Center.Y, start.X - Center.X);
            Length = Radius * Math.Abs(Sweep);
        }

        public double EndStation => StartStation + Length;

        public Vector2D PointAt(double t)
        {
            if (!IsArc)
            {
                if (Length <= Tiny) return Start;
                return Start + (End - Start) * (t / Length);
            }
            double a = StartAngle + Math.Sign(Sweep) * t / Radius;
            return new Vector2D(Center.X + Radius * Math.Cos(a), Center.Y + Radius * Math.Sin(a));
        }

        public double ZAt(double t) => Length <= Tiny ? StartZ : StartZ + (EndZ - StartZ) * (t / Length);

        /// <summary>Unit direction of travel at the local length t.</summary>
        public Vector2D TangentAt(double t)
        {
            if (!IsArc)
            {
                var d = End - Start;
                d.Normalize();
                return d;
            }
            double a = StartAngle + Math.Sign(Sweep) * t / Radius;
            return Sweep > 0 ? new Vector2D(-Math.Sin(a), Math.Cos(a)) : new Vector2D(Math.Sin(a), -Math.Cos(a));
        }

        /// <summary>Local length of the perpendicular foot of p, when it falls on the segment.</summary>
        public bool Project(Vector2D p, double tolerance, out double t)
        {
            if (!IsArc)
            {
                if (Length <= Tiny) { t = 0; return false; }
                var u = (End - Start) / Length;
                t = Vector2D.Dot(p - Start, u);
                if (t < -tolerance || t > Length + tolerance) return false;
                t = Math.Max(0.0, Math.Min(Length, t));
                return true;
            }
            var r = p - Center;
            if (r.Length <= Tiny) { t = 0; return false; }
            double delta = SweepFromStart(Math.Atan2(r.Y, r.X));
            double sweep = Math.Abs(Sweep);
            double tolAngle = tolerance / Radius;
            if (delta <= sweep + tolAngle) { t = Math.Min(delta, sweep) * Radius; return true; }
            if (delta >= 2 * Math.PI - tolAngle) { t = 0; return true; }
            t = 0;
            return false;
        }

        /// <summary>Angle travelled from the start angle to a, in the sweep direction, in [0, 2pi).</summary>
        private double SweepFromStart(double a)
        {
            double delta = Math.Sign(Sweep) * (a - StartAngle);
            delta %= 2 * Math.PI;
            if (delta < 0) delta += 2 * Math.PI;
            return delta;
        }

        /// <summary>Crossings of this segment with the segment a-b, as local lengths on this segment.</summary>
        public IEnumerable<double> IntersectSegment(Vector2D a, Vector2D b)
        {
            var result = new List<double>();
            var d = b - a;
            double dl = d.Length;
            if (dl <= Tiny) return result;
            const double eps = 1e-9;
            if (!IsArc)
            {
                var e = End - Start;
                double den = Vector2D.Cross(e, d);
                if (Math.Abs(den) <= Tiny * Math.Max(1.0, e.Length * dl)) return result; // parallel or collinear
                var w = a - Start;
                double s = Vector2D.Cross(w, d) / den;   // on this segment, 0..1
                double u = Vector2D.Cross(w, e) / den;   // on a-b, 0..1
                if (s >= -eps && s <= 1 + eps && u >= -eps && u <= 1 + eps) result.Add(Math.Max(0, Math.Min(1, s)) * Length);
                return result;
            }
            // circle |a + d*u - C| = R
            var f = a - Center;
            double A = Vector2D.Dot(d, d), B = 2 * Vector2D.Dot(f, d), Cc = Vector2D.Dot(f, f) - Radius * Radius;
            double disc = B * B - 4 * A * Cc;
            if (disc < 0) return result;
            double sq = Math.Sqrt(disc);
            var roots = disc == 0 ? new[] { -B / (2 * A) } : new[] { (-B - sq) / (2 * A), (-B + sq) / (2 * A) };
            foreach (var u in roots)
            {
                if (u < -eps || u > 1 + eps) continue;
                var p = a + d * u;
                double delta = SweepFromStart(Math.Atan2(p.Y - Center.Y, p.X - Center.X));
                double sweep = Math.Abs(Sweep);
                if (delta <= sweep + eps) result.Add(delta * Radius);
                else if (delta >= 2 * Math.PI - eps) result.Add(0.0);
            }
            result.Sort();
            return result;
        }

        /// <summary>Local lengths that split the segment so that no chord departs from the arc by more than tolerance.</summary>
        public IEnumerable<double> Divide(double tolerance)
        {
            if (!IsArc || Length <= Tiny) yield break;
            double tol = tolerance > 0 ? tolerance : 0.001;
            double step = tol >= Radius ? Math.PI / 2 : 2.0 * Math.Acos(1.0 - tol / Radius);
            if (step <= 0 || double.IsNaN(step)) step = Math.PI / 180;
            int n = Math.Max(1, (int)Math.Ceiling(Math.Abs(Sweep) / step));
            for (int i = 1; i < n; i++) yield return Length * i / n;
        }
    }

    /// <summary>A plan curve made of vertices with bulges; stations run from StartStation along the curve.</summary>
    internal sealed class PlanCurve
    {
        public readonly List<PlanSegment> Segments = new List<PlanSegment>();
        public readonly double StartStation;

        public PlanCurve(IList<Vector2D> vertices, IList<double> bulges, IList<double> z, bool closed, double startStation = 0.0)
        {
            StartStation = startStation;
            int n = vertices.Count;
            if (n == 0) return;
            int count = closed && n > 1 ? n : n - 1;
            double station = startStation;
            for (int i = 0; i < count; i++)
            {
                int j = (i + 1) % n;
                var seg = new PlanSegment(vertices[i], z == null ? 0.0 : z[i], vertices[j], z == null ? 0.0 : z[j],
                    bulges == null ? 0.0 : bulges[i], station);
                Segments.Add(seg);
                station += seg.Length;
            }
            FirstPoint = vertices[0];
            FirstZ = z == null ? 0.0 : z[0];
        }

        private Vector2D FirstPoint;
        private double FirstZ;

        public double Length
        {
            get
            {
                double l = 0;
                foreach (var s in Segments) l += s.Length;
                return l;
            }
        }

        public double EndStation => StartStation + Length;

        private bool Locate(double station, double tolerance, out PlanSegment segment, out double t)
        {
            segment = null;
            t = 0;
            if (Segments.Count == 0) return false;
            if (station < StartStation - tolerance || station > EndStation + tolerance) return false;
            foreach (var s in Segments)
            {
                if (station <= s.EndStation || ReferenceEquals(s, Segments[Segments.Count - 1]))
                {
                    segment = s;
                    t = Math.Max(0.0, Math.Min(s.Length, station - s.StartStation));
                    return true;
                }
            }
            return false;
        }

        public bool PointAt(double station, out Vector2D point, out double z)
        {
            point = FirstPoint;
            z = FirstZ;
            if (!Locate(station, 1e-7, out var s, out var t)) return false;
            point = s.PointAt(t);
            z = s.ZAt(t);
            return true;
        }

        public bool TangentAt(double station, out Vector2D tangent)
        {
            tangent = Vector2D.Empty;
            if (!Locate(station, 1e-7, out var s, out var t)) return false;
            // a zero-length segment has no direction: use the next one with a length
            int index = Segments.IndexOf(s);
            while (s.Length <= PlanSegment.Tiny && index + 1 < Segments.Count) { s = Segments[++index]; t = 0; }
            if (s.Length <= PlanSegment.Tiny) return false;
            tangent = s.TangentAt(t);
            return true;
        }

        /// <summary>Right-positive offset: point = PointAt(station) + offset * (tangent.Y, -tangent.X).</summary>
        public bool StaOffsetToPos(double station, double offset, out Vector2D position)
        {
            position = Vector2D.Empty;
            if (!PointAt(station, out var p, out _)) return false;
            if (!TangentAt(station, out var tan)) return false;
            position = p + new Vector2D(tan.Y, -tan.X) * offset;
            return true;
        }

        /// <summary>Nearest perpendicular foot on the curve; false when the point projects onto no segment or vertex.</summary>
        public bool PosToStaOffset(Vector2D p, out double station, out double offset)
        {
            station = 0;
            offset = 0;
            double best = double.PositiveInfinity;
            bool found = false;
            const double tol = 1e-9;
            for (int i = 0; i < Segments.Count; i++)
            {
                var s = Segments[i];
                if (s.Length <= PlanSegment.Tiny) continue;
                if (s.Project(p, tol, out var t))
                {
                    var foot = s.PointAt(t);
                    var tan = s.TangentAt(t);
                    double dist = (p - foot).Length;
                    if (dist < best)
                    {
                        best = dist;
                        station = s.StartStation + t;
                        offset = Vector2D.Dot(p - foot, new Vector2D(tan.Y, -tan.X));
                        found = true;
                    }
                }
            }
            // outer side of a bend: the point sees only the shared vertex
            for (int i = 0; i + 1 < Segments.Count; i++)
            {
                var s = Segments[i];
                var vertex = s.End;
                double dist = (p - vertex).Length;
                if (dist < best - tol)
                {
                    var t1 = s.TangentAt(s.Length);
                    var t2 = Segments[i + 1].TangentAt(0);
                    double a1 = Vector2D.Dot(p - vertex, t1);
                    double a2 = Vector2D.Dot(p - vertex, t2);
                    if (a1 >= -tol && a2 <= tol)
                    {
                        var tan = t1 + t2;
                        if (tan.Length <= PlanSegment.Tiny) tan = t1;
                        tan.Normalize();
                        best = dist;
                        station = s.EndStation;
                        offset = Math.Sign(Vector2D.Dot(p - vertex, new Vector2D(tan.Y, -tan.X))) * dist;
                        found = true;
                    }
                }
            }
            return found;
        }

        /// <summary>Crossings with the segment a-b, in station order, each once.</summary>
        public List<KeyValuePair<double, Vector2D>> Intersections(Vector2D a, Vector2D b)
        {
            var result = new List<KeyValuePair<double, Vector2D>>();
            foreach (var s in Segments)
            {
                foreach (var t in s.IntersectSegment(a, b))
                {
                    double station = s.StartStation + t;
                    var p = s.PointAt(t);
                    bool repeat = false;
                    foreach (var r in result)
                        if (Math.Abs(r.Key - station) <= 1e-9 || (r.Value - p).Length <= 1e-9) { repeat = true; break; }
                    if (!repeat) result.Add(new KeyValuePair<double, Vector2D>(station, p));
                }
            }
            result.Sort((x, y) => x.Key.CompareTo(y.Key));
            return result;
        }

        /// <summary>Stations from 'from' to 'to': both ends, every vertex between, and arc divisions within tolerance.</summary>
        public List<double> Tesselate(double from, double to, double tolerance)
        {
            var list = new List<double>();
            if (Segments.Count == 0) return list;
            if (to < from) { var x = from; from = to; to = x; }
            list.Add(from);
            foreach (var s in Segments)
            {
                if (s.StartStation > from && s.StartStation < to) list.Add(s.StartStation);
                foreach (var t in s.Divide(tolerance))
                {
                    double st = s.StartStation + t;
                    if (st > from && st < to) list.Add(st);
                }
            }
            if (to > from) list.Add(to);
            list.Sort();
            return list;
        }
    }
}
