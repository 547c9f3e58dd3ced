/*
 * Wraps a SectionModel as a CAD view layer and passes limits, painting and highlighting on to it.
 * The layer also holds a selection set built around itself. Public setters change the model's
 * state, then unlock and invalidate the view so it repaints. Each paint first clears the model's
 * contour cache, so sections are cut again on every redraw. Dispose releases the model's entities,
 * surfaces and highlight and the selection set, and a flag makes repeated calls do nothing.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Topomatic.Cad.Foundation;
using Topomatic.Cad.View;
using Topomatic.Dwg.Entities;
using Topomatic.Sfc;
using Topomatic.Visualization.Runtime;
using Topomatic.Cad.View.Design;
using BridgeSectionMenuVer;
using Topomatic.Controls.Dialogs;

namespace BridgeSectionMenu.Layers
{
    #region SectionLayer

    public class SectionLayer : CadViewLayer, IDisposable
    {
        #region Properties

        /// <summary>
        /// Built with this layer as its owner; cleared and set to null in Dispose.
        /// </summary>
        private MySectionSelectionSet m_SelectionSet;
        private SectionModel m_Model;

        #endregion Properties

        #region Construction/Destruction
        /// <summary>
        /// Set in the finally block, so even if releasing references throws, later Dispose calls
        /// return at once.
        /// </summary>
        private bool _disposed = false;

        public SectionLayer(SectionModel model)
        {
            m_Model = model;

            m_SelectionSet = new MySectionSelectionSet(this);
        }
        #endregion Construction/Destruction

        #region Public methods
        public SectionModel Model { get { return m_Model; } }

        // Manual entity mode: everything is same as model, instead of getting selecting entities, we set this
        public void SetCustomEntities(IEnumerable<DwgModel3DElement> entities, DwgLine sectionLine)
        {
            // The model copies the list, extends the line by 100 units at both ends and clears its
            // contour cache.
            m_Model.SetCustomEntities(entities, sectionLine); ;
            // The null-conditional calls let this run while the layer is not attached to a view.
            this.CadView?.Invalidate();
            CadView?.Unlock();
        }
        // Layer'dan geçici entity listesi almak için genel fonksiyon
        public IEnumerable<DwgModel3DElement> FindSelectableEntities()
        {
            // Returns the manual list when one is set; otherwise reads the plan window's
            // selection, which also replaces the model's section line.
            return m_Model.GetCurrentEntities();
        }
        #endregion Public methods

        #region Layer overrides

        public override Guid LayerGuid
        {
            get { return GUID; }
        }

        public override SelectionSet SelectionSet
        {
            get { return m_SelectionSet; }
        }

        public static readonly Guid GUID = new Guid("{018D4CF1-1C12-42F3-ADAE-31FF270375A5}");

        public override string Name
        {
            get { return "Section Layer"; }
        }

        protected override bool OnGetLimits(out BoundingBox2D limits)
        {
            // The box covers cached contours and surface sections; when there are none, the model
            // returns false with a 0..100 box.
            return m_Model.OnGetLimits(CadView, out limits);
        }

        protected override void OnGetSnapObjects(ObjectSnapEventArgs e)
        {
            // No snap yapmıyoruz
        }

        protected override void OnPaint(CadPen pen)
        {
            // Clearing first makes each paint cut the sections along the current line and
            // entities; otherwise contours cut along an earlier line would be reused.
            m_Model.InvalidateAllContours();
            m_Model.OnPaint(pen, CadView, Enable, Visible);
        }

        protected override void OnHilightObject(CadPen pen, object obj)
        {
            m_Model.OnHilightObject(pen, obj, CadView);
        }
        protected override void OnDynamicDraw(CadPen pen, Vector3D location)
        {
        }

        public void InvalidateSelection()
        {
            CadView?.Unlock();
            CadView?.Invalidate();
        }
        public void HighlightModel(long modelId)
        {
            // OnPaint compares this id with each contour's source ObjectID and draws the matching
            // contours filled.
            m_Model.HighlightedModelId = modelId;
            CadView?.Unlock();
            CadView?.Invalidate();
        }

        public void ClearHighlight()
        {
            // Null matches no contour, so every model is drawn in the plain colour.
            m_Model.HighlightedModelId = null;
            CadView?.Unlock();
            CadView?.Invalidate();
        }
        public override void Dispose()
        {
            if (_disposed) return;
            try
            {
                // Ağır referansları bırak
                m_Model?.SetCustomEntities(null, null);
                m_Model?.SetProjectSurface(null);
                m_Model?.SetGroundSurface(null);
                if (m_Model != null) m_Model.HighlightedModelId = null;

                m_SelectionSet?.Clear();     // varsa
                m_SelectionSet = null;

                m_Model = null;
            }
            finally
            {
                _disposed = true;
            }
        }
        #endregion Layer overrides
    }

    #endregion SectionLayer
}
