/*
 * Cuts a 3D model along a plan polyline and returns its section as flat 2D line work, where X is
 * distance along the polyline and Y is elevation. The polyline is split into straight cutting
 * segments, each with the station where it starts. When the element or its references have a B-rep
 * shell, each shell is clipped against one vertical face per segment. Otherwise the cached
 * triangle mesh is sliced by one vertical plane per segment. Each returned list holds segment
 * endpoints in consecutive pairs: one list per shell, or one for the mesh.
 */
using static BridgeSectionMenu.Layers.SectionModel;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using Topomatic.Cad.Foundation;
using Topomatic.Cad.Foundation.Brep;
using Topomatic.Cad.View;
using Topomatic.Visualization;
using Topomatic.Visualization.Geometry;
using Topomatic.Visualization.Runtime;

namespace BridgeSectionMenu.Layers
{
    public static class SectionGeometryHelper
    {
        /// <summary>
        /// Returns null when the polyline yields fewer than two positions, and an empty list when
        /// no geometry is found. pivot is set only by the mesh path, to the station and elevation
        /// of the first kept point; the B-rep path leaves it empty.
        /// </summary>
        public static List<List<Vector2F>> CreateSection(DwgModel3DElement entity, Polyline3D polyline, out Vector2D pivot)
        {
            var ret = new List<List<Vector2F>>();
            var PositionList = new List<Vector2D>();
            pivot = Vector2D.Empty;

            // Flattens the polyline to vertex positions with a 0.001 tolerance, so curved spans
            // become chains of short straight segments.
            polyline.ConvertToPosArray(PositionList, 0.001);

            if (PositionList.Count > 1)
            {
                List<LineSegment> Cutters = new List<LineSegment>();
                double length = 0;

                var lengthList = new List<double>();

                // Each cutter is one plan segment at zero height, and lengthList records the
                // station where it starts: points (0,0), (3,4), (3,10) give stations 0 and 5 and a
                // total length of 11.
                for (int i = 1; i < PositionList.Count; ++i)
                {
                    Cutters.Add(new LineSegment() { StartPoint = new Vector3D(PositionList[i - 1], 0), EndPoint = new Vector3D(PositionList[i], 0) });

                    lengthList.Add(length);
                    length += (PositionList[i - 1] - PositionList[i]).Length;
                }

                if (Cutters.Count > 0)
                {
                    // Get collision geometry
                    List<Topomatic.Cad.Foundation.Brep.Shell> ShellsForIntersecting = new List<Topomatic.Cad.Foundation.Brep.Shell>();
                    // Kept in step with ShellsForIntersecting, so index eleNum finds the element
                    // whose origin applies to that shell.
                    var referenceList = new List<ImElement>();

                    if (entity.Element != null)
                    {
                        Topomatic.Cad.Foundation.Brep.Shell brep = entity.Element.GetBrep();
                        if (brep != null)
                        {
                            ShellsForIntersecting.Add(brep);
                            referenceList.Add(entity.Element);
                        }

                        // Shells of referenced elements are cut as well, and each produces its own
                        // contour list.
                        foreach (var r in entity.Element.GetReferences())
                        {
                            Topomatic.Cad.Foundation.Brep.Shell referencebrep = r.Element.GetBrep();
                            if (referencebrep != null)
                            {
                                ShellsForIntersecting.Add(referencebrep);
                                referenceList.Add(r.Element);
                            }
                        }
                    }

                    if (ShellsForIntersecting.Count > 0)
                    {
                        for (int eleNum = 0; eleNum < ShellsForIntersecting.Count; eleNum++)
                        {
                            // The shell lies in the element's own frame (a solid's vertices less its
                            // origin); a copy of it is placed in the drawing by the entity's matrix,
                            // where the cutters are.
                            var shell = new Topomatic.Cad.Foundation.Brep.Shell();
                            Tools.Copy(ShellsForIntersecting[eleNum], shell);
                            // Elements that are not static solids use a zero origin, so only the
                            // entity matrix is applied.
                            var origin = (referenceList[eleNum] as StaticSolidElement)?.Origin ?? Vector3D.Empty;
                            Tools.Multmatrix(Matrix.CreateTranslation(-origin.X, -origin.Y, -origin.Z) * entity.Matrix, shell);

                            // The face reaches one unit above and below the entity's bounds, so
                            // the clip spans the model's full height.
                            var maxZ = entity.Bounds3d.Far + 1;
                            var minZ = entity.Bounds3d.Near - 1;

                            var currentList = new List<Vector2F>();
                            for (int i = 0; i < Cutters.Count; ++i)
                            {
                                var cutter = Cutters[i];

                                var start = cutter.StartPoint.Pos;
                                var end = cutter.EndPoint.Pos;

                                // Create cut box
                                var box = new Topomatic.Cad.Foundation.Brep.Shell();
                                Tools.AddFace(box, new List<Vector3D>()
                                {
                                    new Vector3D(start,maxZ),
                                    new Vector3D(end,maxZ),
                                    new Vector3D(end,minZ),
                                    new Vector3D(start,minZ),
                                });

                                // The cutting face is clipped against the placed shell, and the
                                // edges of the result are taken as the section lines.
                                var result = Tools.Clip(box, shell, true);
                                Tools.RemoveStrayEdges(result);

                                // Moving the segment start to the origin and rotating by minus the
                                // segment angle lays the segment along X, so X becomes distance
                                // from its start. Adding the station then places it along the
                                // whole polyline: for a segment from (3,4) to (3,10) at station 5,
                                // a point at (3,7) ends at X 8.
                                Tools.Translate(-start.X, -start.Y, 0, result);
                                Tools.Rotate(0, 0, -(end - start).Angle, result);

                                Tools.Translate(lengthList[i], 0, 0, result);

                                // Each edge contributes its two endpoints as a pair, with Z as the
                                // section's vertical coordinate.
                                foreach (var line in result.Edges)
                                {
                                    var p1 = line.Start.Position;
                                    var p2 = line.End.Position;

                                    currentList.Add(new Vector2F(p1.X, p1.Z));
                                    currentList.Add(new Vector2F(p2.X, p2.Z));
                                }
                            }

                            if (currentList.Count > 0)
                            {
                                ret.Add(currentList);
                            }
                        }
                    }
                    else if (entity.Cache != null)
                    {
                        var meshContour = new List<Vector2F>();

                        // Used when no B-rep is available: the cached mesh is sliced for each
                        // cutter, and the pieces are joined into one contour.
                        GeometryModelsCache cache = entity.Cache;

                        Joiner3DSegments joiner_segments = new Joiner3DSegments();
                        Vector3D origin = entity.Position;

                        for (int i = 0; i < Cutters.Count; ++i)
                        {
                            var cutter = Cutters[i];
                            var start = cutter.StartPoint.Pos;
                            var end = cutter.EndPoint.Pos;
                            var box = new BoundingBox2D(start, end);
                            var line = Line2D.CreateLine2D(start, end);
                            var dir = Vector3D.Normalize((Vector3D)(end - start));

                            // The plane is vertical, with its normal across the segment in plan,
                            // and it passes through the segment start. Plane and triangles are
                            // both relative to the entity position, which is added back before the
                            // pieces are trimmed to the segment and joined.
                            var plane = new Plane(Vector3D.Normalize(Vector3D.Cross(dir, Vector3D.UnitZ)), cutter.StartPoint - origin);

                            cache.IntersectTriangles(plane, (pos1, pos2, pos3) =>
                            {
                                MeshHelper.AddFaceToJoiner3DSegments(pos1 + origin, pos2 + origin, pos3 + origin, start, end, line, box, joiner_segments);
                            });

                        }

                        if (!joiner_segments.IsEmpty)
                        {
                            var nodeList = new List<Vector3D>(joiner_segments.GetItems());
                            ret.Capacity = nodeList.Count;

                            double left;
                            double right;
                            double sectionOffset = 0;

                            // The first and last joined nodes must both map to a station on the
                            // polyline; if either does not, the method returns null.
                            if (!polyline.PosToStaOffset(nodeList[0].Pos, out left, out sectionOffset) || !polyline.PosToStaOffset(nodeList[nodeList.Count - 1].Pos, out right, out sectionOffset))
                            {
                                Debug.Assert(false);
                                return null;
                            }

                            // Nodes come in pairs, each pair a segment; a pair whose ends do not
                            // both map to a station is left out.
                            for (int i = 0; i < nodeList.Count / 2; ++i)
                            {
                                double start;
                                double end;

                                if (polyline.PosToStaOffset(nodeList[i * 2].Pos, out start, out sectionOffset) && polyline.PosToStaOffset(nodeList[i * 2 + 1].Pos, out end, out sectionOffset))
                                {
                                    if (meshContour.Count == 0)
                                    {
                                        // The pivot is the first kept point, given as station and
                                        // elevation.
                                        pivot = new Vector2D(start, nodeList[i * 2].Z);
                                    }

                                    meshContour.Add(new Vector2F(start, nodeList[i * 2].Z));
                                    meshContour.Add(new Vector2F(end, nodeList[i * 2 + 1].Z));
                                }
                                else
                                {
                                    Debug.Assert(false);
                                }
                            }
                        }

                        if (meshContour.Count > 0)
                        {
                            ret.Add(meshContour);
                        }
                    }
                }

                return ret;
            }

            return null;
        }
    }
}
