/*
 * Cuts 3D model elements and two surfaces along a section line and draws the result as 2D
 * contours. Entities come from a manual list when one is set, or else from the plan window's
 * selection, where the first selected line also becomes the section line. Contours are cached per
 * entity ObjectID and share the section line and its 100-unit extension with painting and limits.
 * Contours are flat lists where each pair of points is one segment, which DrawContours walks two
 * at a time. SurfaceSectionHelper builds a surface section as a point list with a pivot and finds
 * a terrain surface by file name.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Topomatic.Cad.Foundation;
using Topomatic.Cad.View;
using Topomatic.Dwg;
using Topomatic.Dwg.Entities;
using Topomatic.Dwg.Layer;
using Topomatic.Sfc;
using Topomatic.Visualization.Runtime;
using Topomatic.Cad.View.Design;
using System.Drawing;
using BridgeSectionMenuVer;

namespace BridgeSectionMenu.Layers
{
    public partial class SectionModel
    {
        /// <summary>
        /// Null means selection mode; any non-null list, even an empty one, takes precedence in
        /// GetCurrentEntities.
        /// </summary>
        private IEnumerable<DwgModel3DElement> m_ManualEntities = null;
        private DwgLine m_SectionLine = null;
        /// <summary>
        /// Set only by SetCustomEntities; used for the model cut and the ground-surface section.
        /// </summary>
        private DwgLine m_SectionLine_extended = null;
        private Surface _projectSurface = null;
        private Surface _groundSurface = null;

        /// <summary>
        /// Holds contours cut along whatever line was current; cleared by SetCustomEntities and
        /// InvalidateAllContours, and one model at a time by InvalidateContoursForModel.
        /// </summary>
        private Dictionary<long, List<SectionContourInfo>> _contourCache = new Dictionary<long, List<SectionContourInfo>>();
        public long? HighlightedModelId { get; set; } = null;

        public void SetProjectSurface(Surface surface) => _projectSurface = surface;
        public void SetGroundSurface(Surface surface) => _groundSurface = surface;
        public void SetSectionLine(DwgLine line)
        {
            m_SectionLine = line;
        }

        public DwgLine GetSectionLine()
        {
            return m_SectionLine;
        }

        public void SetCustomEntities(IEnumerable<DwgModel3DElement> entities, DwgLine sectionLine)
        {
            // ToList takes a snapshot, so later changes to the caller's sequence have no effect;
            // null switches back to selection mode.
            m_ManualEntities = entities != null ? entities.ToList() : null;
            // A null line gives null for both fields.
            m_SectionLine_extended = ExtendDwgLine(sectionLine, 100);
            m_SectionLine = ExtendDwgLine(sectionLine, 100);
            // Cached contours were cut along the previous line, so they are dropped.
            _contourCache.Clear();
        }
        /// <summary>
        /// Moves each end outward along the line direction. For example, (0,0)-(10,0) with delta
        /// 100 gives v=(1,0), start (-100,0) and end (110,0).
        /// </summary>
        public static DwgLine ExtendDwgLine(DwgLine line, double delta)
        {
            if (line == null) return null;
            var v = line.EndPoint - line.StartPoint;
            v.Normalize();
            var st = line.StartPoint - v * delta;
            var ed = line.EndPoint + v * delta;
            var extended = new DwgLine();
            extended.StartPoint = st;
            extended.EndPoint = ed;
            return extended;
        }

        public IEnumerable<DwgModel3DElement> GetCurrentEntities()
        {
            if (m_ManualEntities != null) return m_ManualEntities;

            var cadView = CadViewDesignUtils.OnCadViewSelect(Topomatic.ApplicationPlatform.Consts.PlanWindow);
            if (cadView != null)
            {
                var drawingLayer = DrawingLayer.GetDrawingLayer(cadView);
                if (drawingLayer?.SelectionSet != null)
                {
                    // The first selected DwgLine becomes the section line; without one, the result
                    // is empty even when models are selected.
                    var lined = drawingLayer.SelectionSet.OfType<DwgLine>().FirstOrDefault();
                    if (lined == null) return Enumerable.Empty<DwgModel3DElement>(); ;
                    // A side effect: each call in selection mode overwrites m_SectionLine but
                    // leaves m_SectionLine_extended unchanged.
                    m_SectionLine = lined;

                    var entities = drawingLayer.SelectionSet.OfType<DwgModel3DElement>().ToList();
                    // With no selected models, control falls through to the empty result.
                    if (entities.Count > 0) return entities;
                }
            }
            return Enumerable.Empty<DwgModel3DElement>();
        }

        public bool OnGetLimits(CadView cadView, out BoundingBox2D limits)
        {
            // Collects every cached contour point, and then the surface section points, into one
            // list for the bounding box.
            var arr = new { points = new List<Vector2F>() };
            foreach (var contourList in _contourCache.Values)
            {
                foreach (var cc in contourList)
                {
                    if (cc.Contour != null)
                        arr.points.AddRange(cc.Contour);
                }
            }

            void AddSectionPoints(Surface surf, DwgLine line)
            {
                if (surf == null || line == null) return;
                var pts = new List<Vector2D> {
            line.StartPoint.Pos, line.EndPoint.Pos
        };
                // The two-point line is cut through the surface; each node's Vertex X and Y are
                // used as 2D section coordinates.
                var sec = surf.CreateSection(pts, Topomatic.Sfc.Sections.SectionFlags.Default);
                foreach (var node in sec)
                    arr.points.Add(new Vector2F((float)node.Vertex.X, (float)node.Vertex.Y));
            }

            // The project surface is cut along m_SectionLine, which in manual mode was already
            // extended, and the ground along the extended line.
            AddSectionPoints(_projectSurface, m_SectionLine);      // existing line
            AddSectionPoints(_groundSurface, m_SectionLine_extended);

            // With no points, the method returns a default 0..100 box and false.
            if (!arr.points.Any())
            {
                limits = new BoundingBox2D(new Vector2D(0, 0), new Vector2D(100, 100));
                return false;
            }
            // Use min-max of normal points
            float minX = arr.points.Min(p => p.X);
            float minY = arr.points.Min(p => p.Y);
            float maxX = arr.points.Max(p => p.X);
            float maxY = arr.points.Max(p => p.Y);


            limits = new BoundingBox2D(new Vector2D(minX, minY), new Vector2D(maxX, maxY));
            return true;
        }


        /// <summary>
        /// The models are cut along the extended line, which is set only by SetCustomEntities; in
        /// selection mode without it, the current line is extended here.
        /// </summary>
        public void OnPaint(CadPen pen, CadView cadView, bool enable, bool visible)
        {
            // In selection mode this call also updates m_SectionLine from the selection.
            var entities = GetCurrentEntities();
            // Empty reference line or no entities: no cross-section
            if (entities == null || !entities.Any() || m_SectionLine == null)
                return;

            // *POLYLINE3D SADECE 2 NUKTA*
            var cutLine = m_SectionLine_extended ?? ExtendDwgLine(m_SectionLine, 100);
            // A straight two-vertex cut polyline with bulge 0 at each vertex.
            var sectionPolyline = new Polyline3D();
            sectionPolyline.Add(new BugleVector3D(cutLine.StartPoint.Pos, 0.0f));
            sectionPolyline.Add(new BugleVector3D(cutLine.EndPoint.Pos, 0.0f));

            var allContours = new List<SectionContourInfo>();
            foreach (var entity in entities)
            {
                // The cache is cleared by the layer before each paint, so these contours are
                // normally recomputed here.
                var infos = GetOrCalculateContours(entity, sectionPolyline);
                allContours.AddRange(infos);
            }

            // Kesit alanında modeli mevcut section lineyla çiz 
            foreach (var cc in allContours)
            {
                // HighlightedModelId is nullable; when it is null, the comparison is false for
                // every contour.
                if ((long)cc.SourceModel.ObjectID == HighlightedModelId)
                {
                    // --- 1. Sadece bu modelin kontrol/section alanını dolu alanla göster
                    pen.DrawingMode = DrawingMode.Filled;
                    pen.HighlightMode = HighlightMode.HighlightLocator;
                    DrawContours(pen, new List<List<Vector2F>> { cc.Contour }, Color.BlueViolet);
                    // Reset undoes the filled and highlight modes, so the next contours are drawn
                    // as plain lines.
                    pen.Reset();
                }
                else
                {
                    
                    DrawContours(pen, new List<List<Vector2F>> { cc.Contour }, Color.Yellow);
                }
            }

            // 4. Proje yüzeyi kesiti: (kırmızı polyline)
            if (_projectSurface != null)
            {
                DrawSurfaceSection(pen, _projectSurface, m_SectionLine, Color.Red);
            }
            // 5. Ground yüzeyi kesiti: (yeşil polyline, extended seçili lineye göre)
            if (_groundSurface != null)
            {
                DrawSurfaceSection(pen, _groundSurface, m_SectionLine_extended, Color.Green);
            }
        }
        /// <summary>
        /// Turns consecutive section nodes into segment pairs: nodes A, B, C become [A, B, B, C],
        /// the layout DrawContours expects.
        /// </summary>
        private void DrawSurfaceSection(CadPen pen, Surface surf, DwgLine line, Color color)
        {
            if (line == null || surf == null) return;
            var pts = new List<Vector2D> {
        line.StartPoint.Pos, line.EndPoint.Pos
    };
            var sec = surf.CreateSection(pts, Topomatic.Sfc.Sections.SectionFlags.Default);
            var contours = new List<List<Vector2F>>();
            var linePts = new List<Vector2F>();
            Vector2F? lastPt = null;

            foreach (var node in sec)
            {
                var pt = new Vector2F((float)node.Vertex.X, (float)node.Vertex.Y);
                if (lastPt != null)
                {
                    linePts.Add(lastPt.Value);
                    linePts.Add(pt);
                }
                lastPt = pt;
            }
            // A section with fewer than two nodes draws nothing.
            if (linePts.Count > 1) contours.Add(linePts);

            DrawContours(pen, contours, color); // <-- renk parametresi paslanıyor
        }


        /// <summary>
        /// Only SectionContourInfo objects are drawn, filled, in the pen's current colour.
        /// </summary>
        public void OnHilightObject(CadPen pen, object obj, CadView cadView)
        {
            if (obj is SectionContourInfo cc)
            {
                // --- 1. Sadece bu modelin kontrol/section alanını dolu alanla göster
                pen.DrawingMode = DrawingMode.Filled;
                pen.HighlightMode = HighlightMode.HighlightLocator;
                DrawContours(pen, new List<List<Vector2F>> { cc.Contour }, pen.Color);
                pen.Reset();
            }
        }

        public void OnDynamicDraw(CadPen pen, CadView cadView, SelectionSet selectionSet, bool visible)
        {

        }

        // ---- Utility Functions ----

        // Cached infos iterate edilebilir olmalı, contour'ı olacak!
        public IEnumerable<SectionContourInfo> ContourInfos
        {
            get
            {
                // Flattens every cached entity's contours into one sequence.
                return _contourCache.Values.SelectMany(x => x);
            }
        }

        public void InvalidateContoursForModel(DwgModel3DElement model)
        {
            // Drops one model's entry so the next paint cuts it again.
            if (model != null) _contourCache.Remove((long)model.ObjectID);
        }
        private List<SectionContourInfo> GetOrCalculateContours(DwgModel3DElement entity, Polyline3D line)
        {
            if (entity == null) return new List<SectionContourInfo>();
            // A cache hit returns the stored list without cutting again, even if the line has
            // changed since.
            if (_contourCache.TryGetValue((long)entity.ObjectID, out var cachedInfos))
                return cachedInfos;

            var contours = SectionGeometryHelper.CreateSection(entity, line, out Vector2D pivotPoint);
            var infos = new List<SectionContourInfo>();
            foreach (var contour in contours)
            {
                infos.Add(new SectionContourInfo(entity, contour));
            }
            // Empty results are cached too, so a model the cut misses is not cut again until the
            // cache is cleared.
            _contourCache[(long)entity.ObjectID] = infos;
            return infos;
        }

        /// <summary>
        /// Draws points i and i+1 for i = 0, 2, … while i &lt; Count-1; with 5 points it draws
        /// (0,1) and (2,3), and the last point is ignored.
        /// </summary>
        public static void DrawContours(CadPen pen, List<List<Vector2F>> contours, Color color)
        {
            if (contours == null || contours.Count == 0)
                return;
            pen.Color = color;
            pen.BeginDraw();
            try
            {
                foreach (var contour in contours)
                {
                    for (int i = 0, id = contour.Count - 1; i < id; i += 2)
                    {
                        var pt1 = contour[i];
                        var pt2 = contour[i + 1];

                        pen.DrawLine(
                            new Vector2D(pt1.X, pt1.Y),
                            new Vector2D(pt2.X, pt2.Y)
                        );
                    }

                }
            }
            finally
            {
                // EndDraw runs in finally, so BeginDraw is always paired with it even when drawing
                // throws.
                pen.EndDraw();
            }
        }

        public void InvalidateAllContours()
        {
            _contourCache.Clear();
        }

        /// <summary>
        /// Ties a contour to its source model so the highlight id and the ModelId string can be
        /// matched.
        /// </summary>
        public class SectionContourInfo
        {
            public DwgModel3DElement SourceModel { get; }
            public List<Vector2F> Contour { get; }

            public SectionContourInfo(DwgModel3DElement model, List<Vector2F> contour)
            {
                SourceModel = model;
                Contour = contour;
            }
            public string ModelId => SourceModel.ObjectID.ToString();
        }

        /// <summary>
        /// Searches only the current entities, which in selection mode reads the selection again;
        /// returns null when no id matches.
        /// </summary>
        public DwgModel3DElement FindModelById(long id) => GetCurrentEntities().FirstOrDefault(m => (long)m.ObjectID == id);

    }
}

namespace BridgeSectionMenuVer
{
    public static class SurfaceSectionHelper
    {
        public static List<List<Vector2F>> CreateSection(Surface surface, IList<Vector2D> sectionLine, out Vector2D pivot)
        {
            var contours = new List<List<Vector2F>>();
            pivot = Vector2D.Empty;

            // Null inputs or fewer than two line points give an empty list and an Empty pivot.
            if (surface == null || sectionLine == null || sectionLine.Count < 2)
                return contours;

            var section = surface.CreateSection(sectionLine, Topomatic.Sfc.Sections.SectionFlags.Default);

            // Bütün noktaları xMin için normalize ederek toplayalım.
            var linePoints = new List<Vector2F>();
            double xMin = -1;
            double zMin = 0;
            foreach (var node in section)
            {
                double nx = node.Vertex.X;
                double nz = node.Vertex.Y;
                // While xMin is negative, the node becomes the reference: its coordinates go to
                // xMin, zMin and pivot.
                if (xMin < 0)
                {
                    xMin = nx;
                    zMin = nz;
                    pivot = new Vector2D(nx, nz);
                }
                // X is offset by the reference x and Y is kept; for example, nodes at x 5 and 7
                // become 0 and 2.
                linePoints.Add(new Vector2F((float)(nx - xMin), (float)(nz)));
            }

            if (linePoints.Count > 1)
                contours.Add(linePoints);
            return contours;
        }
        public static Surface FindSurfaceByFileName(string fileName)
        {
            // The Trim check also rejects names made only of whitespace.
            if (string.IsNullOrEmpty(fileName) || fileName.Trim().Length == 0)
                return null;

            // Uygulama platformundaki DTM dosyalarını tarıyoruz
            var models = Topomatic.ApplicationPlatform.Plugins.PluginCoreOps.FindModels("dtm");
            // Compares the last path component of each dtm model case-insensitively and returns
            // the surface of the first match that is a TerrainModel; otherwise it returns null.
            foreach (var projectModel in models)
            {
                string projFile = projectModel.Uri.LastPathComponent;
                if (projFile.Equals(fileName, StringComparison.OrdinalIgnoreCase))
                {
                    {
                        if (projectModel.Model is Topomatic.Dtm.TerrainModel terrain)
                            return terrain.Surface;
                    }
                }
            }
            return null; // Bulamadı
        }
    }
}
