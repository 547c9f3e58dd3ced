/*
 * Keeps at most one section editor window per normalized pier id and drives those windows from
 * section message bus events. Start subscribes the handlers and Stop removes them, and a flag
 * makes repeated calls do nothing. Show events go through OpenSectionWindow, which either
 * refreshes the window already open for the pier or builds a new one in CreateSectionWindow.
 * Highlight and refresh events look the window up by the same normalized id and act on its
 * SectionLayer. The two dictionaries share keys: both are filled together when a window is created
 * and emptied together when it closes.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using BridgeSectionMenu.Controls;
using BridgeSectionMenu.Layers;
using BridgeSectionMenu.Messaging;
using Topomatic.ApplicationPlatform;
using Topomatic.Cad.View;
using Topomatic.Cad.View.Design;
using Topomatic.Dwg.Entities;
using Topomatic.Visualization.Runtime;
using Topomatic.Sfc;
using System.Linq;

namespace BridgeSectionMenu.Services
{
    public class SectionWindowManagementService
    {
        /// <summary>
        /// Single shared instance; the private constructor stops other code from creating a second
        /// service with its own window maps.
        /// </summary>
        private static readonly SectionWindowManagementService _instance = new SectionWindowManagementService();
        public static SectionWindowManagementService Instance => _instance;
        /// <summary>
        /// Open windows keyed by normalized pier id; an entry exists only while its window is open,
        /// because the closing handler removes it.
        /// </summary>
        private readonly Dictionary<string, IFramableDocumentWindow> _sectionWindows = new Dictionary<string, IFramableDocumentWindow>();
        /// <summary>
        /// Model shown in each window, under the same key as _sectionWindows; handlers index it
        /// directly after finding the window, so the two maps must stay in step.
        /// </summary>
        private readonly Dictionary<string, SectionModel> _sectionModels = new Dictionary<string, SectionModel>();
        private bool _started;

        private SectionWindowManagementService()
        {
        }

        /// <summary>
        /// A second call would attach every handler again and run each event twice, which the flag
        /// prevents.
        /// </summary>
        public void Start()
        {
            if (_started) return;
            SectionMessageBus.ShowOnWindowSectionSelectedModel += OnShowOnWindowSectionSelectedModel;
            SectionMessageBus.HighlightSectionModel += OnHighlightSectionModel;
            SectionMessageBus.ClearHighlightSectionModel += OnClearHighlightSectionModel;
            SectionMessageBus.RefreshSectionByPier += OnRefreshSectionByPier;
            SectionMessageBus.RefreshSectionByPierModel += OnRefreshSectionByPierModel;
            SectionMessageBus.ShowOnWindowAllSectionModels += OnShowOnWindowAllSectionModels;
            _started = true;
        }

        public void Stop()
        {
            if (!_started) return;
            SectionMessageBus.ShowOnWindowSectionSelectedModel -= OnShowOnWindowSectionSelectedModel;
            SectionMessageBus.HighlightSectionModel -= OnHighlightSectionModel;
            SectionMessageBus.ClearHighlightSectionModel -= OnClearHighlightSectionModel;
            SectionMessageBus.RefreshSectionByPier -= OnRefreshSectionByPier;
            SectionMessageBus.RefreshSectionByPierModel -= OnRefreshSectionByPierModel;
            SectionMessageBus.ShowOnWindowAllSectionModels -= OnShowOnWindowAllSectionModels;
            _started = false;
        }

        /// <summary>
        /// Normalizing first sends ids such as "P12" and "12" to the same window. An open window
        /// keeps its model object and only has its entities and both surfaces replaced; null
        /// surfaces are passed on as given.
        /// </summary>
        private void OpenSectionWindow(string pierId, DwgLine sectionLine, IEnumerable<DwgModel3DElement> models, Surface projectSurface = null, Surface groundSurface = null)
        {
            pierId = NormalizePier(pierId);

            if (_sectionWindows.TryGetValue(pierId, out var existingWindow))
            {
                var sectionModel = _sectionModels[pierId];
                sectionModel.SetCustomEntities(models, sectionLine);
                sectionModel.SetProjectSurface(projectSurface);
                sectionModel.SetGroundSurface(groundSurface);
                // Contours picked among the replaced models leave the selection, so no grip moves a model no longer shown.
                (existingWindow.CadView[SectionLayer.GUID] as SectionLayer)?.SelectionSet.Clear();
                // Activate brings the window forward, then Unlock and Invalidate repaint it with
                // the replaced content.
                existingWindow.Activate();
                existingWindow.CadView.Unlock();
                existingWindow.CadView.Invalidate();
            }
            else
            {
                // The new model is filled before the window exists, so the layer gets complete
                // data from the start. If CreateSectionWindow returns null, the model is not
                // stored and is dropped.
                var sectionModel = new SectionModel();
                sectionModel.SetCustomEntities(models, sectionLine);
                sectionModel.SetProjectSurface(projectSurface);
                sectionModel.SetGroundSurface(groundSurface);
                CreateSectionWindow(pierId, sectionModel, sectionLine);
            }
        }

        private IFramableDocumentWindow CreateSectionWindow(string pierId, SectionModel sectionModel, DwgLine sectionLine)
        {
            pierId = NormalizePier(pierId);
            var project = ApplicationHost.Current.ActiveProject;
            // Without an active project there is no host for the window, so null is returned and
            // nothing is recorded in either map.
            if (project == null) return null;

            var sectionWindow = project.AddDocumentWindow(pierId, $"Редактор опоры № {pierId}", false);
            if (sectionWindow == null) return null;

            sectionWindow.CloseButton = true;
            sectionWindow.Text = $"Редактор опоры № {pierId}";

            var modelFrame = sectionWindow.AddCadViewFrame(Consts.ModelFrame, pierId);
            // Layout stays suspended while the rulers are docked and resumes only after the view
            // is set up.
            modelFrame.Control.SuspendLayout();
            modelFrame.CadView.ShowScreenRotationSetting = false;
            modelFrame.CadView.ShowScreenScaleRatio = true;
            modelFrame.CadView.MultiSelect = false;
            modelFrame.CadView.DraftingSettings.DrawGrid = false;

            // Rulers docked left and bottom start with the view's back color; they are drawn from
            // the view's Paint event, and backColorChanged keeps their color matched later.
            var verticalGrid = new VerticalGrid() { Dock = DockStyle.Left, BackColor = modelFrame.CadView.BackColor };
            var horizontalGrid = new HorizontalGrid() { Dock = DockStyle.Bottom, BackColor = modelFrame.CadView.BackColor };

            modelFrame.Control.Controls.Add(verticalGrid);
            modelFrame.Control.Controls.Add(horizontalGrid);

            // The handlers are kept in locals so the closing handler can detach exactly these
            // delegates.
            PaintEventHandler vPaint = verticalGrid.DoPaint;
            PaintEventHandler hPaint = horizontalGrid.DoPaint;
            modelFrame.CadView.Paint += vPaint;
            modelFrame.CadView.Paint += hPaint;

            EventHandler backColorChanged = (object s, EventArgs eargs) =>
            {
                var view = (CadView)s;
                horizontalGrid.BackColor = view.BackColor;
                verticalGrid.BackColor = view.BackColor;
            };
            modelFrame.CadView.BackColorChanged += backColorChanged;

            // Any SectionLayer already on the frame is removed first, so the view holds a single
            // layer found by SectionLayer.GUID, which the lookup methods depend on.
            var existingLayer = modelFrame.CadView[SectionLayer.GUID] as SectionLayer;
            if (existingLayer != null) modelFrame.CadView.RemoveLayer(existingLayer);

            var layer = new SectionLayer(sectionModel);
            modelFrame.CadView.AddLayer(layer);
            // Both maps are written together, which keeps their keys matched.
            _sectionModels[pierId] = sectionModel;
            _sectionWindows[pierId] = sectionWindow;

            modelFrame.CadView.SolveLimits(true);
            modelFrame.CadView.Unlock();
            modelFrame.CadView.Invalidate();
            modelFrame.Control.ResumeLayout(true);

            verticalGrid.SectionLayer = layer;
            horizontalGrid.SectionLayer = layer;

            // When a plan window view exists, a change of its selection makes this pier's section
            // layer refresh its selection; with no plan view the hook is skipped.
            var planView = CadViewDesignUtils.OnCadViewSelect(Consts.PlanWindow);
            EventHandler selectedChanged = (s, e) => InvalidateSelection(pierId);
            if (planView != null) planView.SelectedChanged += selectedChanged;

            FormClosingEventHandler onFormClosing = null;
            // onFormClosing is declared first and assigned afterwards so the lambda can
            // unsubscribe itself. It clears both map entries, detaches every handler and the layer
            // added above, and disposes the rulers, so a later show event for the pier builds a
            // fresh window.
            onFormClosing = (sender, e) =>
            {
                sectionWindow.FormClosing -= onFormClosing;
                _sectionWindows.Remove(pierId);
                _sectionModels.Remove(pierId);
                if (planView != null) planView.SelectedChanged -= selectedChanged;
                modelFrame.CadView.BackColorChanged -= backColorChanged;
                modelFrame.CadView.Paint -= vPaint;
                modelFrame.CadView.Paint -= hPaint;
                modelFrame.CadView.RemoveLayer(layer);
                verticalGrid.Dispose();
                horizontalGrid.Dispose();
            };
            sectionWindow.FormClosing += onFormClosing;

            return sectionWindow;
        }

        /// <summary>
        /// Does nothing when no window is open for the pier or when the view holds no SectionLayer.
        /// </summary>
        public void HighlightModel(string pierId, long modelId)
        {
            pierId = NormalizePier(pierId);
            if (_sectionWindows.TryGetValue(pierId, out var window))
            {
                var layer = window.CadView[SectionLayer.GUID] as SectionLayer;
                layer?.HighlightModel(modelId);
            }
        }

        /// <summary>
        /// Uses the same lookup as HighlightModel and ignores a missing window or layer.
        /// </summary>
        public void ClearHighlight(string pierId)
        {
            pierId = NormalizePier(pierId);
            if (_sectionWindows.TryGetValue(pierId, out var window))
            {
                var layer = window.CadView[SectionLayer.GUID] as SectionLayer;
                layer?.ClearHighlight();
            }
        }

        /// <summary>
        /// Called from the plan view's selection hook with an id that is already normalized;
        /// normalizing it again leaves it unchanged.
        /// </summary>
        private void InvalidateSelection(string pierId)
        {
            pierId = NormalizePier(pierId);
            if (_sectionWindows.TryGetValue(pierId, out var window))
            {
                var layer = window.CadView[SectionLayer.GUID] as SectionLayer;
                layer?.InvalidateSelection();
            }
        }

        /// <summary>
        /// Keeps only the digits of the id, in order, and falls back to the trimmed id when it has
        /// none. For example, "P-12" and " 12 " both give "12", "1/2" also gives "12", "A" gives
        /// "A", and null or empty give an empty string.
        /// </summary>
        private string NormalizePier(string id)
        {
            if (string.IsNullOrEmpty(id)) return string.Empty;
            var digits = new string(id.Where(char.IsDigit).ToArray());
            return digits.Length > 0 ? digits : id.Trim();
        }

        private void OnHighlightSectionModel(object sender, HighlightSectionModelEventArgs e)
        {
            // Events without a pier id are ignored instead of being matched to the empty key.
            if (e != null && !string.IsNullOrEmpty(e.PierId))
                HighlightModel(e.PierId, e.ModelId);
        }

        private void OnClearHighlightSectionModel(object sender, ClearHighlightSectionModelEventArgs e)
        {
            if (e != null && !string.IsNullOrEmpty(e.PierId))
                ClearHighlight(e.PierId);
        }

        private void OnRefreshSectionByPier(object sender, RefreshSectionByPierEventArgs e)
        {
            // Only a window already open for the pier is refreshed; all of its model's contours
            // are invalidated before the view is unlocked and repainted.
            if (e == null) return;
            var pierId = NormalizePier(e.PierId);
            if (!_sectionWindows.TryGetValue(pierId, out var window)) return;

            var sectionModel = _sectionModels[pierId];
            sectionModel.InvalidateAllContours();
            window.CadView.Unlock();
            window.CadView.Invalidate();
        }

        private void OnRefreshSectionByPierModel(object sender, RefreshSectionByPierModelEventArgs e)
        {
            if (e == null) return;
            var pierId = NormalizePier(e.PierId);
            if (!_sectionWindows.TryGetValue(pierId, out var window)) return;

            var sectionModel = _sectionModels[pierId];
            // When the model id is found, only that model's contours are invalidated; an unknown
            // id falls back to invalidating every contour.
            var target = sectionModel.FindModelById(e.ModelId);
            if (target != null) sectionModel.InvalidateContoursForModel(target);
            else sectionModel.InvalidateAllContours();
            window.CadView.Unlock();
            window.CadView.Invalidate();
        }

        private void OnShowOnWindowAllSectionModels(object sender, ShowOnWindowAllSectionModelsEventArgs e)
        {
            // A section line and a pier id are required; Models is passed on unchecked and
            // replaces whatever the window showed before.
            if (e == null || e.SectionLine == null || string.IsNullOrEmpty(e.PierId)) return;
            OpenSectionWindow(e.PierId, e.SectionLine, e.Models, e.ProjectSurface, e.GroundSurface);
        }

        private void OnShowOnWindowSectionSelectedModel(object sender, ShowOnWindowSectionSelectedModelEventArgs e)
        {
            if (e == null || e.Model == null || e.SectionLine == null || string.IsNullOrEmpty(e.PierId)) return;
            // The single selected model is wrapped in an array, so the window shows only that
            // model and replaces any others it held.
            OpenSectionWindow(e.PierId, e.SectionLine, new[] { e.Model }, e.ProjectSurface, e.GroundSurface);
        }
    }
}
