// Stand-in of the CAD host's 3D panel: a WinForms control that hands a wireframe device context (simple perspective/parallel projection) to its Paint3d; the host's OpenGL renderer cannot be had.
using System;
using System.Drawing;
using System.Windows.Forms;
using Topomatic.Cad.Foundation;

namespace Topomatic.Cad.View
{
    public enum RenderMode
    {
        Combined = 0,
        OpenGL = 1,
        Wireframe = 2,
    }

    /// <summary>A camera: eye, the point it turns about, and its orthonormal frame (Axis = right).</summary>
    public class CameraBase
    {
        private Vector3D _forward = new Vector3D(0.0, 1.0, 0.0);
        private Vector3D _up = new Vector3D(0.0, 0.0, 1.0);

        public Vector3D Eye { get; set; } = new Vector3D(0.0, -10.0, 0.0);
        public Vector3D Pivot { get; set; }
        public Vector3D Forward => _forward;
        public Vector3D Up => _up;
        public Vector3D Axis => Vector3D.Cross(_forward, _up);

        /// <summary>Looks along the direction; up is world Z made perpendicular to it.</summary>
        public void SetDirection(Vector3D forward)
        {
            forward.Normalize();
            var up = Vector3D.UnitZ - forward * Vector3D.Dot(Vector3D.UnitZ, forward);
            if (up.Length < 1e-9) up = Vector3D.UnitY;
            up.Normalize();
            _forward = forward;
            _up = up;
        }

        /// <summary>Moves the eye by the vector; the pivot stays.</summary>
        public void TranslateGlobal(Vector3D delta)
        {
            Eye = Eye + delta;
        }
    }

    public class BimCamera : CameraBase
    {
        public BimCamera(Panel3d panel)
        {
            Panel = panel;
        }

        public Panel3d Panel { get; }

        /// <summary>Isometric view from the right, front and top, at the same distance from the pivot.</summary>
        public void RightFrontTop()
        {
            var distance = Math.Max(1.0, (Eye - Pivot).Length);
            SetDirection(new Vector3D(-1.0, 1.0, -1.0));
            Eye = Pivot - Forward * distance;
        }
    }

    /// <summary>
    /// 3D view control. Paint3d draws into a device context whose View matrix projects world
    /// points (after World) through the camera onto the control.
    /// </summary>
    public class Panel3d : UserControl
    {
        private BoundingBox3D _bounds = new BoundingBox3D(new Vector3D(-1, -1, -1), new Vector3D(1, 1, 1));

        public Panel3d()
        {
            DoubleBuffered = true;
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.UserPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw, true);
            BackColor = Color.FromArgb(38, 44, 52);
            Camera = new CameraBase();
            FieldOfView = Math.PI / 3.0;
            ViewHeight = 10.0;
        }

        public CameraBase Camera { get; set; }
        public Matrix World { get; set; } = Matrix.Identity;
        public double ViewHeight { get; set; }
        public double FieldOfView { get; set; }
        public double AspectRatio => Math.Max(1, ClientSize.Width) / (double)Math.Max(1, ClientSize.Height);
        public RenderMode Mode { get; set; }
        public bool Multisampling { get; set; }
        public bool IsPerspective { get; set; }
        public bool Locked { get; private set; }

        public void Lock() => Locked = true;
        public void Unlock() => Locked = false;

        /// <summary>Takes the bounds of the content again; an empty content keeps a unit box.</summary>
        public void UpdateBoundingSphere()
        {
            var bounds = GetBounds();
            if (!bounds.IsNan && !bounds.IsInfinity && (bounds.Max - bounds.Min).Length > 0) _bounds = bounds;
        }

        public BoundingBox3D BoundingBox => _bounds;

        public virtual BoundingBox3D GetBounds() => _bounds;

        protected virtual void Paint3d(DeviceContext context) { }
        protected virtual void DynamicPaint3d(DeviceContext context, Ray3D ray, BoundingFrustum frustum) { }
        protected virtual void HighlightObject3d(DeviceContext context, Ray3D ray, BoundingFrustum frustum) { }

        /// <summary>World, then the camera frame, then a perspective or parallel projection to pixels.</summary>
        public Matrix ViewMatrix
        {
            get
            {
                var camera = Camera ?? new CameraBase();
                var axis = camera.Axis;
                var up = camera.Up;
                var forward = camera.Forward;
                var frame = new Matrix
                {
                    M11 = axis.X, M21 = axis.Y, M31 = axis.Z,
                    M12 = up.X, M22 = up.Y, M32 = up.Z,
                    M13 = forward.X, M23 = forward.Y, M33 = forward.Z,
                };
                double w = Math.Max(1, ClientSize.Width), h = Math.Max(1, ClientSize.Height);
                Matrix projection;
                if (IsPerspective)
                {
                    var fov = FieldOfView > Math.PI ? FieldOfView * Math.PI / 180.0 : FieldOfView;
                    var k = h / 2.0 / Math.Tan(Math.Max(0.01, fov) / 2.0);
                    projection = new Matrix { M11 = k, M31 = w / 2.0, M22 = -k, M32 = h / 2.0, M33 = 1.0, M34 = 1.0, M44 = 0.0 };
                }
                else
                {
                    var s = h / Math.Max(1e-9, ViewHeight);
                    projection = new Matrix { M11 = s, M41 = w / 2.0, M22 = -s, M42 = h / 2.0 };
                }
                return (World ?? Matrix.Identity) * Matrix.CreateTranslation(-camera.Eye.X, -camera.Eye.Y, -camera.Eye.Z) * frame * projection;
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            e.Graphics.Clear(BackColor);
            e.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
            // The wireframe is drawn in a colour that stands out from the panel's background (dark on a light one).
            var ink = BackColor.GetBrightness() > 0.5f ? Color.FromArgb(40, 48, 60) : Color.White;
            var dc = new DeviceContext(ClientSize.Width, ClientSize.Height, ViewMatrix, new GdiGraphics(e.Graphics) { Color = ink }) { WireFrame = true };
            var camera = Camera ?? new CameraBase();
            var ray = new Ray3D(camera.Eye, camera.Forward);
            var frustum = new BoundingFrustum(ViewMatrix);
            try
            {
                Paint3d(dc);
                dc.Reset();
                DynamicPaint3d(dc, ray, frustum);
                dc.Reset();
                HighlightObject3d(dc, ray, frustum);
            }
            catch (Exception ex)
            {
                using (var font = new Font(FontFamily.GenericSansSerif, 8f))
                    e.Graphics.DrawString(ex.Message, font, Brushes.OrangeRed, 4, 4);
            }
            base.OnPaint(e);
        }
    }
}
