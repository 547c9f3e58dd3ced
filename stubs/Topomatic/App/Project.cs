// Stand-in of the CAD host's project and its document windows (real WinForms windows whose tabs are CadView frames); the host program cannot be had.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Topomatic.ApplicationPlatform.Core;
using Topomatic.Cad.View;

namespace Topomatic.ApplicationPlatform
{
    /// <summary>A window of a project's document (also the plan window).</summary>
    public interface IDocumentWindow
    {
        string UID { get; }
        Project Project { get; }
    }

    /// <summary>A tab of a document window.</summary>
    public interface IDocumentWindowFrame
    {
        string UID { get; }
        string Caption { get; set; }
        Control Control { get; }
        object Tag { get; set; }
        bool SupportClose { get; set; }
        bool SupportRemove { get; set; }
        void Close();
    }

    /// <summary>A document window made of frames (tabs).</summary>
    public interface IFramableDocumentWindow : IDocumentWindow
    {
        string Text { get; set; }
        bool CloseButton { get; set; }
        bool DisplayTabs { get; set; }
        bool SupportAddFrame { get; set; }
        CadView CadView { get; }
        IDocumentWindowFrame ActiveFrame { get; set; }
        CadViewFrame AddCadViewFrame(string uid, string caption);
        IEnumerable<IDocumentWindowFrame> GetFrames();
        void Activate();
        event FormClosingEventHandler FormClosing;
    }

    /// <summary>A frame whose control is a CadView.</summary>
    public sealed class CadViewFrame : IDocumentWindowFrame, ICadViewForm
    {
        private readonly DocumentWindow _window;
        private string _caption;

        internal CadViewFrame(DocumentWindow window, string uid, string caption)
        {
            _window = window;
            UID = uid;
            _caption = caption;
            CadView = new CadView { Dock = DockStyle.Fill };
            Page = new TabPage(caption ?? uid);
            Page.Controls.Add(CadView);
        }

        internal TabPage Page { get; }
        public string UID { get; }
        public CadView CadView { get; }
        public Control Control => CadView;
        public object Tag { get; set; }
        public bool SupportClose { get; set; }
        public bool SupportRemove { get; set; }

        public string Caption
        {
            get => _caption;
            set { _caption = value; Page.Text = value ?? UID; }
        }

        public void Close() => _window.CloseFrame(this);
    }

    /// <summary>
    /// A document window: a form with one tab per frame. Inside the runner's main form it is an
    /// MDI child; elsewhere a plain form.
    /// </summary>
    public sealed class DocumentWindow : Form, IFramableDocumentWindow
    {
        private readonly List<CadViewFrame> _frames = new List<CadViewFrame>();
        private readonly TabControl _tabs;
        private bool _displayTabs = true;

        internal DocumentWindow(Project project, string uid, string caption)
        {
            Project = project;
            UID = uid;
            Text = caption ?? uid;
            Size = new Size(900, 600);
            _tabs = new TabControl { Dock = DockStyle.Fill };
            _tabs.SelectedIndexChanged += (s, e) => ActiveFrameChanged?.Invoke(this, EventArgs.Empty);
            _tabs.MouseUp += OnTabsMouseUp;
            Controls.Add(_tabs);
            Activated += (s, e) => project.SetActiveDocument(this);
        }

        public string UID { get; }
        public Project Project { get; }
        public bool CloseButton { get => ControlBox; set => ControlBox = value; }
        public bool SupportAddFrame { get; set; }

        /// <summary>Without tabs only the active frame is shown.</summary>
        public bool DisplayTabs
        {
            get => _displayTabs;
            set { _displayTabs = value; _tabs.Appearance = value ? TabAppearance.Normal : TabAppearance.FlatButtons; }
        }

        public event EventHandler ActiveFrameChanged;

        public CadView CadView => (ActiveFrame as ICadViewForm)?.CadView ?? _frames.FirstOrDefault()?.CadView;

        public IDocumentWindowFrame ActiveFrame
        {
            get => _frames.FirstOrDefault(f => f.Page == _tabs.SelectedTab);
            set
            {
                var frame = value as CadViewFrame;
                if (frame != null && _frames.Contains(frame)) _tabs.SelectedTab = frame.Page;
            }
        }

        public CadViewFrame AddCadViewFrame(string uid, string caption)
        {
            var frame = new CadViewFrame(this, uid, caption);
            _frames.Add(frame);
            _tabs.TabPages.Add(frame.Page);
            if (_frames.Count == 1) _tabs.SelectedTab = frame.Page;
            return frame;
        }

        public IEnumerable<IDocumentWindowFrame> GetFrames() => _frames.ToArray();

        /// <summary>The frame leaves the window and its control is disposed.</summary>
        internal void CloseFrame(CadViewFrame frame)
        {
            if (!_frames.Remove(frame)) return;
            _tabs.TabPages.Remove(frame.Page);
            frame.CadView.Dispose();
            frame.Page.Dispose();
        }

        /// <summary>Right click on a tab that supports closing offers to close it.</summary>
        private void OnTabsMouseUp(object sender, MouseEventArgs e)
        {
            if (e.Button != MouseButtons.Right) return;
            for (var i = 0; i < _tabs.TabCount; i++)
            {
                if (!_tabs.GetTabRect(i).Contains(e.Location)) continue;
                var frame = _frames.FirstOrDefault(f => f.Page == _tabs.TabPages[i]);
                if (frame == null || !frame.SupportClose) return;
                var menu = new ContextMenuStrip();
                menu.Items.Add("Закрыть вкладку", null, (s, a) => frame.Close());
                menu.Show(_tabs, e.Location);
                return;
            }
        }

        void IFramableDocumentWindow.Activate()
        {
            if (!Visible) Project.ShowWindow(this);
            Activate();
            Project.SetActiveDocument(this);
        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            base.OnFormClosed(e);
            Project.OnWindowClosed(this);
        }
    }

    /// <summary>An open project: its model tree and its document windows.</summary>
    public class Project
    {
        private readonly Dictionary<string, DocumentWindow> _windows = new Dictionary<string, DocumentWindow>(StringComparer.Ordinal);
        private readonly Dictionary<ProjectModel, DocumentWindow> _modelWindows = new Dictionary<ProjectModel, DocumentWindow>();
        private IDocumentWindow _activeDocument;

        public Project(string name, string fileName)
        {
            Name = name;
            FileName = fileName;
            Root = new ProjectModel(this, name, ProjectModel.FolderType);
        }

        public string Name { get; }
        public string FileName { get; }
        public ProjectModel Root { get; }

        /// <summary>The form document windows are shown in (as MDI children when it is an MDI container).</summary>
        public Form WindowOwner { get; set; }

        /// <summary>Opens the window of a model (drawing, surface, alignment): the host fills its frame.</summary>
        public Func<ProjectModel, DocumentWindow, bool> ModelWindowBuilder { get; set; }

        public event EventHandler TreeChanged;
        public event EventHandler WindowsChanged;

        public IDocumentWindow ActiveDocument => _activeDocument;

        public IEnumerable<DocumentWindow> Windows => _windows.Values.ToArray();

        internal void OnTreeChanged() => TreeChanged?.Invoke(this, EventArgs.Empty);

        internal void SetActiveDocument(IDocumentWindow window)
        {
            _activeDocument = window;
        }

        /// <summary>A new document window with this UID, shown at once.</summary>
        public IFramableDocumentWindow AddDocumentWindow(string uid, string caption, bool floating)
        {
            if (string.IsNullOrEmpty(uid)) throw new ArgumentNullException(nameof(uid));
            if (_windows.ContainsKey(uid)) throw new InvalidOperationException("A window with UID " + uid + " is already open.");
            var window = new DocumentWindow(this, uid, caption);
            _windows[uid] = window;
            if (!floating) ShowWindow(window);
            else window.Show(WindowOwner);
            _activeDocument = window;
            WindowsChanged?.Invoke(this, EventArgs.Empty);
            return window;
        }

        public bool TryGetWindow(string uid, out IDocumentWindow window)
        {
            window = null;
            if (uid == null || !_windows.TryGetValue(uid, out var found) || found.IsDisposed) return false;
            window = found;
            return true;
        }

        internal void ShowWindow(DocumentWindow window)
        {
            if (WindowOwner != null && WindowOwner.IsMdiContainer)
            {
                window.MdiParent = WindowOwner;
                window.Show();
                window.WindowState = FormWindowState.Maximized;
            }
            else
            {
                window.Show();
            }
        }

        internal void OnWindowClosed(DocumentWindow window)
        {
            if (_windows.TryGetValue(window.UID, out var found) && ReferenceEquals(found, window)) _windows.Remove(window.UID);
            foreach (var pair in _modelWindows.Where(p => ReferenceEquals(p.Value, window)).ToList()) _modelWindows.Remove(pair.Key);
            if (ReferenceEquals(_activeDocument, window)) _activeDocument = null;
            WindowsChanged?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>The document window of a model: the open one, or a new one the host fills.</summary>
        public IFramableDocumentWindow OpenModelWindow(IProjectModel model)
        {
            var pm = model as ProjectModel;
            if (pm == null || pm.IsFolder) return null;
            if (_modelWindows.TryGetValue(pm, out var open) && !open.IsDisposed)
            {
                ((IFramableDocumentWindow)open).Activate();
                return open;
            }
            var window = (DocumentWindow)AddDocumentWindow("model:" + pm.Uri + ":" + Guid.NewGuid().ToString("N"), pm.Name, false);
            window.CloseButton = true;
            if (ModelWindowBuilder == null || !ModelWindowBuilder(pm, window))
            {
                window.Close();
                return null;
            }
            _modelWindows[pm] = window;
            return window;
        }

        internal void CloseModelWindow(ProjectModel model)
        {
            if (_modelWindows.TryGetValue(model, out var window) && !window.IsDisposed) window.Close();
        }
    }
}
