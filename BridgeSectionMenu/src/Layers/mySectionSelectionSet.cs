/*
 * Handles selection and direct editing of section contours in the section view. Hit testing, frame
 * selection and the selectable list all work on the layer model's contour infos, whose point lists
 * hold segment endpoints in pairs. The selected set is a hash set of those contours, and whenever
 * the sorted list of selected model IDs changes it is published through the section message bus.
 * The nested grip offers step buttons and dragging that move the source model in 3D. After a move
 * it invalidates that model's contours and the selection, then redraws the view.
 */
using BridgeSectionMenu.Messaging;
using static BridgeSectionMenu.Layers.SectionModel;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Topomatic.Cad.Foundation;
using Topomatic.Cad.View;
using Topomatic.Cad.View.Hints;
using Topomatic.Controls.Dialogs;
using Topomatic.Visualization;
using Topomatic.Visualization.Runtime;

namespace BridgeSectionMenu.Layers
{
    public class MySectionSelectionSet : SelectionSet
    {
        private readonly SectionLayer _layer;
        private readonly HashSet<SectionContourInfo> _selectedContours = new HashSet<SectionContourInfo>();
        /// <summary>
        /// Holds the sorted model IDs last published, so the bus only hears of real changes.
        /// </summary>
        private string[] _lastIds = new string[0];

        public MySectionSelectionSet(SectionLayer layer) : base(layer)
        {
            _layer = layer;
        }

        public override int Count => _selectedContours.Count;

        /// <summary>
        /// Publishes an empty ID list only if a non-empty one was published before, so clearing an
        /// empty selection raises no event.
        /// </summary>
        public override void Clear()
        {
            _selectedContours.Clear();
            if (_lastIds.Length > 0)
            {
                _lastIds = new string[0];
                SectionMessageBus.RaiseSectionSelected(_lastIds);
            }
        }
        public override void Erase() => Clear();

        public override IEnumerator GetEnumerator()
        {
            return _selectedContours.GetEnumerator();
        }

        /// <summary>
        /// Checks every segment of every contour and yields at most one hit: the nearest contour,
        /// and only when it lies closer than the configured threshold. On equal distances the first
        /// contour found is kept.
        /// </summary>
        public override IEnumerable<KeyValuePair<double, object>> GetObjectsAtPoint(Vector3D point, Predicate<object> match, int waitTimeOut)
        {
            double threshold = MySectionConfig.HitTestThresholdModel;
            SectionContourInfo nearest = null;
            double minDistance = double.MaxValue;

            var contours = _layer.Model.ContourInfos;
            foreach (var contour in contours)
            {
                var pts = contour.Contour;
                // Points are read in pairs; an odd trailing point is skipped.
                for (int i = 0; i < pts.Count - 1; i += 2)
                {
                    var p1 = pts[i];
                    var p2 = pts[i + 1];
                    double dist = DistancePointToSegment(point.X, point.Y, p1.X, p1.Y, p2.X, p2.Y);
                    if (dist < minDistance)
                    {
                        minDistance = dist;
                        nearest = contour;
                    }
                }
            }

            if (nearest != null && minDistance < threshold)
                yield return new KeyValuePair<double, object>(minDistance, nearest);
        }

        /// <summary>
        /// Projects the point onto the segment's line and clamps the parameter to 0..1, so points
        /// beyond an end are measured to that end. For the segment (0,0)-(4,0), the point (2,1)
        /// gives t 0.5 and distance 1, and (6,0) gives t 1.5, clamped to 1, and distance 2.
        /// </summary>
        private double DistancePointToSegment(double px, double py, double x1, double y1, double x2, double y2)
        {
            double dx = x2 - x1;
            double dy = y2 - y1;

            // A zero-length segment would divide by zero below, so it is measured as a point.
            if (dx == 0 && dy == 0)
            {
                dx = px - x1;
                dy = py - y1;
                return Math.Sqrt(dx * dx + dy * dy);
            }

            double t = ((px - x1) * dx + (py - y1) * dy) / (dx * dx + dy * dy);
            t = Math.Max(0, Math.Min(1, t));

            double proj_x = x1 + t * dx;
            double proj_y = y1 + t * dy;

            dx = px - proj_x;
            dy = py - proj_y;

            return Math.Sqrt(dx * dx + dy * dy);
        }

        public override IEnumerable<IGrip> GetObjectGrips(object obj)
        {
            if (obj is SectionContourInfo contour) yield return new MyGrip(_layer, contour);
        }

        /// <summary>
        /// Only entities whose element is an ImViewElement are tested. Window mode needs the
        /// bounding box of all the entity's contours wholly inside the frame, and any other mode
        /// accepts any overlap. A matching entity passes all of its contours to action together.
        /// </summary>
        public override void GetObjectsByFrame(FrameSelectType mode, RectangleD rect, Predicate<object> match, Action<object> action)
        {
            foreach (DwgModel3DElement element in _layer.FindSelectableEntities())
            {
                if (match == null || match(element))
                {
                    var imViewElement = element.Element as ImViewElement;
                    if (imViewElement != null)
                    {
                        // The frame is in section coordinates, so it is tested against the
                        // element's section contours, which are also what the selection holds.
                        var contours = _layer.Model.ContourInfos.Where(c => c.SourceModel == element).ToList();
                        var objextends = Topomatic.Cad.Foundation.BoundingBox2D.CreateFromPoints(contours.SelectMany(c => c.Contour).Select(p => new Vector2D(p.X, p.Y)));
                        var viewExtends = rect.ToBoundingBox();

                        bool addToSelection = mode == FrameSelectType.Window
                            ? viewExtends.Contains(objextends) == ContainmentType.Contains
                            : viewExtends.Contains(objextends) != ContainmentType.Disjoint;

                        if (addToSelection) foreach (var contour in contours) action(contour);
                    }
                }
            }
        }

        public override void GetObjectsByPolygon(FrameSelectType mode, List<Vector2D> pointsList, Predicate<object> match, Action<object> action)
        {
        }

        public override IEnumerable GetSelectable()
        {
            foreach (var contour in _layer.Model.ContourInfos)
            {
                yield return contour;
            }
        }

        private class MyGrip : Grip
        {
            private readonly SectionLayer _layer;
            private readonly SectionContourInfo _contourInfo;
            /// <summary>
            /// Position the grip tracks between moves. It starts at the midpoint of the contour's
            /// first segment and each move advances it, so step buttons add to it rather than to
            /// the live Location.
            /// </summary>
            private Vector3D _lastPosition;

            public MyGrip(SectionLayer layer, SectionContourInfo contourInfo) : base(layer.CadView)
            {
                _layer = layer;
                _contourInfo = contourInfo;
                InitLastPosition();

                // The first button shows the model ID; the others step the model by the configured
                // amounts, either vertically or along the section.
                ClickGrip clickGrip1 = new ClickGrip();
                clickGrip1.Click += (s, e) => MessageDlg.Show("Model ID: " + _contourInfo.ModelId);
                this.AddGrip("Id        ", "menu1", clickGrip1);
                ClickGrip clickGrip2 = new ClickGrip();
                clickGrip2.Click += (s, e) => MoveByDelta(new Vector3D(0, MySectionConfig.GripStepYSmall, 0));
                AddGrip("           10   ", "raise10", clickGrip2);
                ClickGrip clickGrip3 = new ClickGrip();
                clickGrip3.Click += (s, e) => MoveByDelta(new Vector3D(0, -MySectionConfig.GripStepYSmall, 0));
                AddGrip("            10   ", "lower10", clickGrip3);
                ClickGrip clickGrip4 = new ClickGrip();
                clickGrip4.Click += (s, e) => MoveByDelta(new Vector3D(-MySectionConfig.GripStepXSmall, 0, 0));
                this.AddGrip("         1   ", "left1", clickGrip4);
                ClickGrip clickGrip5 = new ClickGrip();
                clickGrip5.Click += (s, e) => MoveByDelta(new Vector3D(MySectionConfig.GripStepXSmall, 0, 0));
                this.AddGrip("          1   ", "right1", clickGrip5);
            }

            private void InitLastPosition()
            {
                if (_contourInfo?.Contour != null && _contourInfo.Contour.Count > 1)
                {
                    var p1 = _contourInfo.Contour[0];
                    var p2 = _contourInfo.Contour[1];
                    _lastPosition = new Vector3D((p1.X + p2.X) / 2.0f, (p1.Y + p2.Y) / 2.0f, 0);
                }
                else
                {
                    _lastPosition = Vector3D.Empty;
                }
            }

            private void MoveByDelta(Vector3D localDelta)
            {
                OnMove(_lastPosition + localDelta);
            }

            /// <summary>
            /// The midpoint of the contour's first segment, or the last tracked position when the
            /// contour has fewer than two points.
            /// </summary>
            public override Vector3D Location
            {
                get
                {
                    if (_contourInfo?.Contour != null && _contourInfo.Contour.Count > 1)
                    {
                        var p1 = _contourInfo.Contour[0];
                        var p2 = _contourInfo.Contour[1];
                        return new Vector3D((p1.X + p2.X) / 2.0f, (p1.Y + p2.Y) / 2.0f, 0);
                    }
                    return _lastPosition;
                }
            }

            public override void OnMove(Vector3D vertex)
            {
                base.OnMove(vertex);

                var model = _contourInfo?.SourceModel;
                if (model == null)
                    return;

                // Only the larger component of the move is kept, and ties go to the vertical: a
                // delta of (3, -1) becomes (3, 0), and (2, 2) becomes (0, 2).
                var delta = vertex - _lastPosition;

                double deltaX = delta.X;
                double deltaY = delta.Y;

                if (Math.Abs(deltaX) > Math.Abs(deltaY))
                    deltaY = 0;
                else
                    deltaX = 0;

                // The tracked position is advanced before the section line is looked up, so the
                // delta is used up even when there is no line.
                _lastPosition = new Vector3D(_lastPosition.X + deltaX, _lastPosition.Y + deltaY, _lastPosition.Z);

                var line = _layer.Model.GetSectionLine();
                if (line == null)
                    return;

                // Get section direction
                var dir = line.EndPoint.Pos - line.StartPoint.Pos;
                dir.Normalize();

                // Project the move onto section direction
                var modelMoveVec = new Vector3D(deltaX * dir.X, deltaX * dir.Y, deltaY);

                // Apply to model
                model.Position = model.Position + modelMoveVec;

                // The moved model's contours are rebuilt and the selection refreshed before the
                // view is unlocked and redrawn.
                _layer.Model.InvalidateContoursForModel(model);
                _layer.InvalidateSelection();
                _layer.CadView.Unlock();
                _layer.CadView.Invalidate();
            }

            public override void OnDynamicRender(DeviceContext dc, Vector3D position)
            {
                base.OnDynamicRender(dc, position);

                if (_contourInfo?.Contour != null && _contourInfo.Contour.Count > 1)
                {
                    var p1 = _contourInfo.Contour[0];
                    var p2 = _contourInfo.Contour[1];
                    // While dragging, a linear dimension runs from the first segment's midpoint to
                    // the cursor.
                    AuxiliaryDrawer.DrawDimmentionLinear3d(dc, new Vector3D((p1.X + p2.X) / 2.0f, (p1.Y + p2.Y) / 2.0f, 0), position);
                }
            }
        }

        /// <summary>
        /// Every object counts as owned, and all are enabled or disabled together with the layer.
        /// </summary>
        public override bool IsEnable(object obj) => _layer.Enable;
        public override bool IsOwned(object obj) => true;
        public override bool IsSelected(object obj) => _selectedContours.Contains(obj as SectionContourInfo);

        /// <summary>
        /// Adds or removes a contour, then rebuilds the sorted ID list and publishes it only when
        /// it differs from the last one. Items that are not contours are ignored, and adding a
        /// contour that is already selected changes nothing.
        /// </summary>
        public override void Select(object item, bool bFlag)
        {

            if (item is SectionContourInfo contour)
            {
                if (bFlag) _selectedContours.Add(contour); else _selectedContours.Remove(contour);

                var newIds = _selectedContours.Select(x => x.ModelId).OrderBy(x => x).ToArray();
                if (!_lastIds.SequenceEqual(newIds))
                {
                    _lastIds = newIds;
                    SectionMessageBus.RaiseSectionSelected(newIds);
                }
            }
        }


    }
}
