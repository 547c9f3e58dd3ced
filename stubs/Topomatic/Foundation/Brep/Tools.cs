// Stand-in of the CAD host's API: B-rep toolkit. Building, flip, closed test, mass properties, bounds, transforms, triangulation and Stg save are computed.
// Solid booleans are plain: Intersection returns an empty shell (no overlap found), Difference returns a copy of the first shell (nothing removed);
// Clip computes only the case the code uses, a planar cutter: the section segments of the solid inside the cutter's faces (edges, no faces).
using System;
using System.Collections.Generic;
using System.Linq;
using NetTopologySuite.Geometries;
using NetTopologySuite.Triangulate.Polygon;

namespace Topomatic.Cad.Foundation.Brep
{
    public static class Tools
    {
        /// <summary>Adds a planar polygon face through the points; vertices and edges within 1e-9 are shared with the shell's existing ones.</summary>
        public static void AddFace(Shell shell, List<Vector3D> points)
        {
            if (shell == null) throw new ArgumentNullException(nameof(shell));
            var vertices = new List<Vertex>();
            foreach (var p in points)
            {
                var v = shell.Vertices.FindOrAdd(p);
                if (vertices.Count == 0 || !ReferenceEquals(vertices[vertices.Count - 1], v)) vertices.Add(v);
            }
            if (vertices.Count > 1 && ReferenceEquals(vertices[0], vertices[vertices.Count - 1])) vertices.RemoveAt(vertices.Count - 1);
            if (vertices.Count < 3) throw new ArgumentException("A face needs at least three distinct points.", nameof(points));

            var face = new Face();
            var loop = face.Loops.Add();
            for (int i = 0; i < vertices.Count; i++)
            {
                var a = vertices[i];
                var b = vertices[(i + 1) % vertices.Count];
                var edge = shell.Edges.Find(a, b, out var inverted);
                if (edge == null) { edge = shell.Edges.Add(a, b); inverted = false; }
                loop.Add(edge, inverted);
            }
            var normal = face.LoopNormal();
            var first = vertices[0].Position;
            var ox = vertices[1].Position - first;
            if (normal.Length > 0 && ox.Length > 0)
                face.Plane = new Plane(first, normal, ox);
            else
                face.Plane = new Plane(Vector3D.UnitZ, first);
            shell.Faces.Add(face);
        }

        /// <summary>Reverses every face: loops run the other way and plane normals turn over.</summary>
        public static void Flip(Shell shell)
        {
            foreach (var face in shell.Faces)
            {
                foreach (var loop in face.Loops) loop.Reverse();
                if (face.Plane != null) face.Plane = face.Plane.Flipped();
            }
        }

        /// <summary>True when the shell has faces, every edge borders exactly two faces, and the two run it in opposite directions.</summary>
        public static bool IsSolid(Shell shell)
        {
            if (shell == null || shell.Faces.Count == 0) return false;
            var used = new HashSet<Edge>();
            foreach (var face in shell.Faces)
                foreach (var loop in face.Loops)
                {
                    if (!loop.IsValid()) return false;
                    foreach (var le in loop) used.Add(le.Edge);
                }
            foreach (var edge in used)
            {
                var uses = edge.Uses.Where(u => u.Loop.Face != null && u.Loop.Face.Shell == shell).ToList();
                if (uses.Count != 2) return false;
                if (uses[0].Inverted == uses[1].Inverted) return false;
            }
            return true;
        }

        /// <summary>Mass properties with moments about the centroid: see the overload with a reference point.</summary>
        public static void MassProperties(Shell shell, out double volume, out Vector3D centroid, out Vector3D inertia, out Vector3D products)
        {
            MassProperties(shell, GetBounds(shell).Center, out volume, out centroid, out inertia, out products);
        }

        /// <summary>
        /// Signed volume (negative when faces point inward), centroid, moments of inertia (Ixx, Iyy, Izz) and products (Ixy, Iyz, Izx)
        /// about the centroid, for unit density. The integrals are summed over tetrahedra from the reference point, which only sets precision.
        /// </summary>
        public static void MassProperties(Shell shell, Vector3D reference, out double volume, out Vector3D centroid, out Vector3D inertia, out Vector3D products)
        {
            if (double.IsNaN(reference.X) || double.IsInfinity(reference.X)) reference = Vector3D.Empty;
            double v = 0, sx = 0, sy = 0, sz = 0, xx = 0, yy = 0, zz = 0, xy = 0, yz = 0, zx = 0;
            foreach (var face in shell.Faces)
                foreach (var loop in face.Loops)
                {
                    var pts = loop.Vertices().Select(p => p.Position - reference).ToList();
                    for (int i = 1; i + 1 < pts.Count; i++)
                    {
                        var a = pts[0];
                        var b = pts[i];
                        var c = pts[i + 1];
                        double tv = Vector3D.Dot(a, Vector3D.Cross(b, c)) / 6.0;
                        v += tv;
                        sx += tv * (a.X + b.X + c.X) / 4.0;
                        sy += tv * (a.Y + b.Y + c.Y) / 4.0;
                        sz += tv * (a.Z + b.Z + c.Z) / 4.0;
                        xx += tv / 10.0 * Sq(a.X, b.X, c.X);
                        yy += tv / 10.0 * Sq(a.Y, b.Y, c.Y);
                        zz += tv / 10.0 * Sq(a.Z, b.Z, c.Z);
                        xy += tv / 20.0 * Pr(a.X, b.X, c.X, a.Y, b.Y, c.Y);
                        yz += tv / 20.0 * Pr(a.Y, b.Y, c.Y, a.Z, b.Z, c.Z);
                        zx += tv / 20.0 * Pr(a.Z, b.Z, c.Z, a.X, b.X, c.X);
                    }
                }
            volume = v;
            if (v == 0)
            {
                centroid = reference;
                inertia = Vector3D.Empty;
                products = Vector3D.Empty;
                return;
            }
            var g = new Vector3D(sx / v, sy / v, sz / v);
            centroid = g + reference;
            // move the second moments from the reference point to the centroid
            double cxx = xx - v * g.X * g.X, cyy = yy - v * g.Y * g.Y, czz = zz - v * g.Z * g.Z;
            double cxy = xy - v * g.X * g.Y, cyz = yz - v * g.Y * g.Z, czx = zx - v * g.Z * g.X;
            inertia = new Vector3D(cyy + czz, cxx + czz, cxx + cyy);
            products = new Vector3D(cxy, cyz, czx);
        }

        // ∫x² over the tetrahedron (0, a, b, c) = V/10 · (a² + b² + c² + ab + ac + bc)
        private static double Sq(double a, double b, double c) => a * a + b * b + c * c + a * b + a * c + b * c;

        // ∫xy over the tetrahedron (0, a, b, c) = V/20 · (Σ xᵢyᵢ + Σx · Σy)
        private static double Pr(double ax, double bx, double cx, double ay, double by, double cy) =>
            ax * ay + bx * by + cx * cy + (ax + bx + cx) * (ay + by + cy);

        /// <summary>Surface area of the shell's faces.</summary>
        public static double Area(Shell shell)
        {
            double area = 0;
            foreach (var face in shell.Faces)
            {
                var n = face.Plane?.Oz ?? Vector3D.Normalize(face.LoopNormal());
                foreach (var loop in face.Loops)
                {
                    var pts = loop.Vertices().Select(p => p.Position).ToList();
                    var s = Vector3D.Empty;
                    for (int i = 0; i < pts.Count; i++) s += Vector3D.Cross(pts[i], pts[(i + 1) % pts.Count]);
                    area += Vector3D.Dot(s, n) / 2.0;
                }
            }
            return Math.Abs(area);
        }

        public static BoundingBox3D GetBounds(Shell shell) => BoundingBox3D.CreateFromPoints(shell.Vertices.Select(v => v.Position));

        /// <summary>Applies the matrix to every vertex and face plane (in place).</summary>
        public static void Multmatrix(Matrix matrix, Shell shell)
        {
            foreach (var v in shell.Vertices) v.Position = Vector3D.Transform(v.Position, matrix);
            foreach (var f in shell.Faces) if (f.Plane != null) f.Plane = f.Plane.Transformed(matrix);
            RebuildGrid(shell);
        }

        /// <summary>Moves the shell in place and returns it.</summary>
        public static Shell Translate(double x, double y, double z, Shell shell)
        {
            Multmatrix(Matrix.CreateTranslation(x, y, z), shell);
            return shell;
        }

        /// <summary>Rotates the shell in place about the X, then Y, then Z axis through the origin (angles in radians).</summary>
        public static void Rotate(double angleX, double angleY, double angleZ, Shell shell)
        {
            Multmatrix(Matrix.CreateRotationX(angleX) * Matrix.CreateRotationY(angleY) * Matrix.CreateRotationZ(angleZ), shell);
        }

        private static void RebuildGrid(Shell shell) => shell.Vertices.Reindex();

        /// <summary>Replaces the content of target with a deep copy of source.</summary>
        public static void Copy(Shell source, Shell target)
        {
            target.Clear();
            var vmap = new Dictionary<Vertex, Vertex>();
            foreach (var v in source.Vertices) vmap[v] = target.Vertices.Add(v.Position);
            var emap = new Dictionary<Edge, Edge>();
            foreach (var e in source.Edges)
            {
                var c = target.Edges.Add(vmap[e.Start], vmap[e.End]);
                c.Flags = e.Flags;
                c.Curve = e.Curve;
                emap[e] = c;
            }
            foreach (var f in source.Faces)
            {
                var nf = new Face { Plane = f.Plane == null ? null : new Plane(f.Plane.Position, f.Plane.Oz, f.Plane.Ox) };
                foreach (var loop in f.Loops)
                {
                    var nl = nf.Loops.Add();
                    foreach (var le in loop)
                    {
                        if (!emap.TryGetValue(le.Edge, out var edge))
                        {
                            if (!vmap.ContainsKey(le.Edge.Start)) vmap[le.Edge.Start] = target.Vertices.Add(le.Edge.Start.Position);
                            if (!vmap.ContainsKey(le.Edge.End)) vmap[le.Edge.End] = target.Vertices.Add(le.Edge.End.Position);
                            edge = emap[le.Edge] = target.Edges.Add(vmap[le.Edge.Start], vmap[le.Edge.End]);
                        }
                        nl.Add(edge, le.Inverted);
                    }
                }
                target.Faces.Add(nf);
            }
        }

        /// <summary>A closed prism of 'segments' sides about the Z axis: radius r1 at z = 0, r2 at z = height, faces outward; side seams flagged smooth (16).</summary>
        public static Shell Cylinder(double r1, double r2, double height, int segments)
        {
            if (segments < 3) segments = 3;
            var shell = new Shell();
            var bottom = new List<Vector3D>();
            var top = new List<Vector3D>();
            for (int i = 0; i < segments; i++)
            {
                double a = 2 * Math.PI * i / segments;
                bottom.Add(new Vector3D(r1 * Math.Cos(a), r1 * Math.Sin(a), 0));
                top.Add(new Vector3D(r2 * Math.Cos(a), r2 * Math.Sin(a), height));
            }
            var down = new List<Vector3D>(bottom);
            down.Reverse();
            AddFace(shell, down);
            for (int i = 0; i < segments; i++)
            {
                int j = (i + 1) % segments;
                AddFace(shell, new List<Vector3D> { bottom[i], bottom[j], top[j], top[i] });
            }
            // the seams between side facets are smooth (flag 16), as a host's faceted cylinder marks them; the rims stay hard
            foreach (var e in shell.Edges) if (e.Start.Position.Z != e.End.Position.Z) e.Flags |= 16;
            AddFace(shell, top);
            return shell;
        }

        /// <summary>Triangulates a face (outer loop and holes): appends three vertices per triangle, turning as the face normal.</summary>
        public static void FaceTriangulation(Face face, List<Vertex> result)
        {
            foreach (var tri in Triangulate(face)) result.AddRange(tri);
        }

        /// <summary>
        /// Triangulates all faces into a mesh: positions relative to origin, one face normal per vertex,
        /// three indices per triangle. Vertices are not shared between faces.
        /// </summary>
        public static void FaceTriangulation(ShellFaces faces, Vector3D origin, List<Vector3F> positions, List<Vector3F> normals, List<int> indices)
        {
            foreach (var face in faces)
            {
                var n = FaceNormal(face);
                foreach (var tri in Triangulate(face))
                {
                    foreach (var v in tri)
                    {
                        indices.Add(positions.Count);
                        positions.Add(new Vector3F(v.Position - origin));
                        normals.Add(new Vector3F(n));
                    }
                }
            }
        }

        internal static Vector3D FaceNormal(Face face)
        {
            var n = face.LoopNormal();
            if (n.Length > 0) return Vector3D.Normalize(n);
            return face.Plane?.Oz ?? Vector3D.UnitZ;
        }

        internal static List<Vertex[]> Triangulate(Face face)
        {
            var result = new List<Vertex[]>();
            var loops = face.Loops.Where(l => l.Count >= 3).ToList();
            if (loops.Count == 0) return result;
            var normal = FaceNormal(face);
            var plane = new Plane(normal, loops[0].Vertices()[0].Position);
            var outer = loops[0].Vertices();
            if (loops.Count == 1 && outer.Count == 3)
            {
                result.Add(outer.ToArray());
                return result;
            }
            var lookup = new Dictionary<Coordinate, Vertex>();
            Coordinate[] Ring(List<Vertex> vs)
            {
                var cs = new List<Coordinate>();
                foreach (var v in vs)
                {
                    var p = plane.ToLocal(v.Position);
                    var c = new Coordinate(p.X, p.Y);
                    if (!lookup.ContainsKey(c)) lookup[c] = v;
                    cs.Add(c);
                }
                cs.Add(cs[0].Copy());
                return cs.ToArray();
            }
            var factory = new GeometryFactory();
            var shellRing = factory.CreateLinearRing(Ring(outer));
            var holes = loops.Skip(1).Select(l => factory.CreateLinearRing(Ring(l.Vertices()))).ToArray();
            var polygon = factory.CreatePolygon(shellRing, holes);
            var triangles = PolygonTriangulator.Triangulate(polygon);
            for (int i = 0; i < triangles.NumGeometries; i++)
            {
                var cs = triangles.GetGeometryN(i).Coordinates;
                if (cs.Length < 3) continue;
                if (!lookup.TryGetValue(cs[0], out var a) || !lookup.TryGetValue(cs[1], out var b) || !lookup.TryGetValue(cs[2], out var c)) continue;
                var tn = Vector3D.Cross(b.Position - a.Position, c.Position - a.Position);
                // a face with vertices on a straight edge can give a sliver of no area: a mesh has none
                if (tn.Length <= 1e-9 * ((b.Position - a.Position).LengthSquared + (c.Position - a.Position).LengthSquared)) continue;
                result.Add(Vector3D.Dot(tn, normal) >= 0 ? new[] { a, b, c } : new[] { a, c, b });
            }
            return result;
        }

        /// <summary>Writes vertices, edges (with flags) and faces (plane, loops of edge index and direction) to the node.</summary>
        public static void SaveToStg(Shell shell, Topomatic.Stg.StgNode node)
        {
            var vindex = new Dictionary<Vertex, int>();
            var va = node.AddArray("Vertices", Topomatic.Stg.StgType.Stg);
            foreach (var v in shell.Vertices)
            {
                vindex[v] = vindex.Count;
                var n = va.AddNode();
                n.AddDouble("X", v.Position.X);
                n.AddDouble("Y", v.Position.Y);
                n.AddDouble("Z", v.Position.Z);
            }
            var eindex = new Dictionary<Edge, int>();
            var ea = node.AddArray("Edges", Topomatic.Stg.StgType.Stg);
            foreach (var e in shell.Edges)
            {
                eindex[e] = eindex.Count;
                var n = ea.AddNode();
                n.AddInt32("Start", vindex.TryGetValue(e.Start, out var s) ? s : -1);
                n.AddInt32("End", vindex.TryGetValue(e.End, out var t) ? t : -1);
                n.AddInt32("Flags", e.Flags);
                n.AddInt32("Curve", (int)e.Curve);
            }
            var fa = node.AddArray("Faces", Topomatic.Stg.StgType.Stg);
            foreach (var f in shell.Faces)
            {
                var n = fa.AddNode();
                if (f.Plane != null)
                {
                    SaveVector(n, "P", f.Plane.Position);
                    SaveVector(n, "X", f.Plane.Ox);
                    SaveVector(n, "Y", f.Plane.Oy);
                }
                var la = n.AddArray("Loops", Topomatic.Stg.StgType.Stg);
                foreach (var loop in f.Loops)
                {
                    var ln = la.AddNode();
                    var items = ln.AddArray("Edges", Topomatic.Stg.StgType.Stg);
                    foreach (var le in loop)
                    {
                        var item = items.AddNode();
                        item.AddInt32("Edge", eindex.TryGetValue(le.Edge, out var k) ? k : -1);
                        item.AddInt32("Inverted", le.Inverted ? 1 : 0);
                    }
                }
            }
        }

        private static void SaveVector(Topomatic.Stg.StgNode node, string prefix, Vector3D v)
        {
            node.AddDouble(prefix + "X", v.X);
            node.AddDouble(prefix + "Y", v.Y);
            node.AddDouble(prefix + "Z", v.Z);
        }

        /// <summary>Plain boolean (see the top of this file): returns an empty shell.</summary>
        public static Shell Intersection(Shell a, Shell b) => new Shell();

        /// <summary>Plain boolean (see the top of this file): returns a copy of the first shell.</summary>
        public static Shell Difference(Shell a, Shell b)
        {
            var r = new Shell();
            Copy(a, r);
            return r;
        }

        /// <summary>
        /// When every face of cutter lies in one plane: the segments where that plane cuts the faces of shell,
        /// kept inside the cutter's faces, as a shell of vertices and edges (no faces). Other cutters: an empty shell.
        /// </summary>
        public static Shell Clip(Shell cutter, Shell shell, bool inside)
        {
            var result = new Shell();
            if (cutter == null || shell == null || cutter.Faces.Count == 0) return result;
            var first = cutter.Faces[0];
            var plane = new Plane(FaceNormal(first), first.Loops[0].Vertices()[0].Position);
            double scale = Math.Max(1.0, GetBounds(cutter).IsInfinity ? 1.0 : (GetBounds(cutter).Max - GetBounds(cutter).Min).Length);
            double tol = 1e-9 * scale;
            if (cutter.Vertices.Any(v => Math.Abs(plane.Distance(v.Position)) > tol * 1000)) return result;
            var cutPolygons = cutter.Faces.Select(f => f.Loops.Select(l => l.Vertices().Select(v => plane.ToLocal(v.Position)).ToList()).ToList()).ToList();

            foreach (var face in shell.Faces)
                foreach (var tri in Triangulate(face))
                {
                    var d = tri.Select(v => plane.Distance(v.Position)).ToArray();
                    if (d.All(x => Math.Abs(x) <= tol)) continue; // lies in the plane
                    var pts = new List<Vector3D>();
                    for (int i = 0; i < 3; i++)
                    {
                        int j = (i + 1) % 3;
                        var pa = tri[i].Position;
                        var pb = tri[j].Position;
                        if (Math.Abs(d[i]) <= tol) pts.Add(pa);
                        if ((d[i] > tol && d[j] < -tol) || (d[i] < -tol && d[j] > tol))
                            pts.Add(pa + (pb - pa) * (d[i] / (d[i] - d[j])));
                    }
                    pts = pts.Distinct().ToList();
                    if (pts.Count != 2) continue;
                    var a2 = plane.ToLocal(pts[0]);
                    var b2 = plane.ToLocal(pts[1]);
                    foreach (var piece in ClipToPolygons(a2, b2, cutPolygons))
                    {
                        var va = result.Vertices.FindOrAdd(plane.ToWorld(piece.Key));
                        var vb = result.Vertices.FindOrAdd(plane.ToWorld(piece.Value));
                        if (ReferenceEquals(va, vb)) continue;
                        if (result.Edges.Find(va, vb, out _) == null) result.Edges.Add(va, vb);
                    }
                }
            return result;
        }

        private static IEnumerable<KeyValuePair<Vector2D, Vector2D>> ClipToPolygons(Vector2D a, Vector2D b, List<List<List<Vector2D>>> polygons)
        {
            var ts = new List<double> { 0.0, 1.0 };
            var d = b - a;
            foreach (var poly in polygons)
                foreach (var ring in poly)
                    for (int i = 0; i < ring.Count; i++)
                    {
                        var p = ring[i];
                        var q = ring[(i + 1) % ring.Count];
                        var e = q - p;
                        double den = Vector2D.Cross(d, e);
                        if (Math.Abs(den) < 1e-15) continue;
                        var w = p - a;
                        double t = Vector2D.Cross(w, e) / den;
                        double u = Vector2D.Cross(w, d) / den;
                        if (t > 0 && t < 1 && u >= 0 && u <= 1) ts.Add(t);
                    }
            ts.Sort();
            for (int i = 0; i + 1 < ts.Count; i++)
            {
                if (ts[i + 1] - ts[i] <= 1e-12) continue;
                var mid = a + d * ((ts[i] + ts[i + 1]) / 2);
                if (polygons.Any(poly => InsidePolygon(mid, poly)))
                    yield return new KeyValuePair<Vector2D, Vector2D>(a + d * ts[i], a + d * ts[i + 1]);
            }
        }

        private static bool InsidePolygon(Vector2D p, List<List<Vector2D>> rings)
        {
            bool inside = false;
            foreach (var ring in rings)
                for (int i = 0, j = ring.Count - 1; i < ring.Count; j = i++)
                {
                    var a = ring[i];
                    var b = ring[j];
                    if ((a.Y > p.Y) != (b.Y > p.Y) && p.X < (b.X - a.X) * (p.Y - a.Y) / (b.Y - a.Y) + a.X) inside = !inside;
                }
            if (inside) return true;
            // on the boundary counts as inside
            foreach (var ring in rings)
                for (int i = 0; i < ring.Count; i++)
                {
                    var a = ring[i];
                    var b = ring[(i + 1) % ring.Count];
                    var ab = b - a;
                    double l2 = ab.LengthSquared;
                    if (l2 == 0) continue;
                    double t = Math.Max(0, Math.Min(1, Vector2D.Dot(p - a, ab) / l2));
                    if ((a + ab * t - p).Length <= 1e-9) return true;
                }
            return false;
        }

        /// <summary>Removes edges that border no face and are of zero length or repeat another edge between the same two vertices, then vertices nothing uses.</summary>
        public static void RemoveStrayEdges(Shell shell)
        {
            var seen = new HashSet<(Vertex, Vertex)>();
            foreach (var e in shell.Edges.ToList())
            {
                bool faceless = e.FacesCount == 0;
                bool degenerate = ReferenceEquals(e.Start, e.End) || e.Length <= ShellVertices.MergeTolerance;
                bool repeat = seen.Contains((e.Start, e.End)) || seen.Contains((e.End, e.Start));
                if (faceless && (degenerate || repeat)) shell.Edges.Remove(e);
                else seen.Add((e.Start, e.End));
            }
            var used = new HashSet<Vertex>(shell.Edges.SelectMany(e => new[] { e.Start, e.End }));
            foreach (var f in shell.Faces) foreach (var l in f.Loops) foreach (var le in l) { used.Add(le.Start); used.Add(le.End); }
            shell.Vertices.Items.RemoveAll(v => !used.Contains(v));
            shell.Vertices.Reindex();
        }
    }
}
