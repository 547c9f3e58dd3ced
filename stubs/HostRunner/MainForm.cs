// Stand-in of the CAD host's main window: plan window, palettes of the modules, project tree and a menu of every module command.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Topomatic.ApplicationPlatform;
using Topomatic.ApplicationPlatform.Core;
using Topomatic.Cad.View;

namespace HostRunner
{
    internal sealed class MainForm : Form
    {
        private readonly MenuStrip _menu = new MenuStrip();
        private readonly ToolStripMenuItem _commandsMenu = new ToolStripMenuItem("Команды");
        private readonly TabControl _palettes = new TabControl { Dock = DockStyle.Fill };
        private readonly TreeView _tree = new TreeView { Dock = DockStyle.Fill, HideSelection = false };
        private readonly ToolStripStatusLabel _status = new ToolStripStatusLabel { Spring = true, TextAlign = ContentAlignment.MiddleLeft };
        private readonly Dictionary<string, TabPage> _palettePages = new Dictionary<string, TabPage>();
        private ApplicationHost _host;
        private Project _project;
        private string[] _startCommands = new string[0];

        public MainForm()
        {
            Text = "HostRunner";
            Size = new Size(1360, 860);
            StartPosition = FormStartPosition.CenterScreen;
            IsMdiContainer = true;

            var projectMenu = new ToolStripMenuItem("Проект");
            projectMenu.DropDownItems.Add("Открыть выбранную модель", null, (s, e) => ActivateSelectedModel());
            projectMenu.DropDownItems.Add("Показать план", null, (s, e) => PlanWindow?.Activate());
            projectMenu.DropDownItems.Add(new ToolStripSeparator());
            projectMenu.DropDownItems.Add("Выход", null, (s, e) => Close());
            var windowsMenu = new ToolStripMenuItem("Окна");
            _menu.Items.Add(projectMenu);
            _menu.Items.Add(_commandsMenu);
            _menu.Items.Add(windowsMenu);
            _menu.MdiWindowListItem = windowsMenu;
            MainMenuStrip = _menu;

            var side = new Panel { Dock = DockStyle.Left, Width = 330 };
            var treePage = new TabPage("Проект");
            treePage.Controls.Add(_tree);
            _palettes.TabPages.Add(treePage);
            side.Controls.Add(_palettes);
            var splitter = new Splitter { Dock = DockStyle.Left };
            var statusStrip = new StatusStrip();
            statusStrip.Items.Add(_status);

            Controls.Add(splitter);
            Controls.Add(side);
            Controls.Add(statusStrip);
            Controls.Add(_menu);
            _tree.NodeMouseDoubleClick += (s, e) => ActivateModel(e.Node?.Tag as IProjectModel);
        }

        public DocumentWindow PlanWindow { get; private set; }

        public void Attach(ApplicationHost host, Project project, IList<string> log, string[] startCommands)
        {
            _host = host;
            _project = project;
            _startCommands = startCommands ?? new string[0];
            Text = "HostRunner — " + project.Name;
            host.MainForm.CommonWindows.Changed += (s, e) => SyncPalettes();
            host.GuiRefreshRequested += (s, e) => BuildCommandMenu();
            project.TreeChanged += (s, e) => BeginInvokeIfReady(FillTree);
            FillTree();
            BuildCommandMenu();
            SyncPalettes();
            _status.Text = string.Join("; ", log);
        }

        protected override void OnShown(EventArgs e)
        {
            base.OnShown(e);
            PlanWindow = ModelWindows.OpenPlan(_project);
            _host.ReadyForAsyncWork = true;
            // Commands named on the command line run once the window is up, one after another.
            // (a command's modal dialog pumps messages, so the next one starts only when it returns)
            BeginInvoke((Action)(() => { foreach (var name in _startCommands) RunCommand(name, null); }));
        }

        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            if (_host != null) _host.ReadyForAsyncWork = false;
            base.OnFormClosing(e);
        }

        private void BeginInvokeIfReady(Action action)
        {
            if (IsHandleCreated) BeginInvoke(action);
            else action();
        }

        /// <summary>One submenu per module, one item per public command method.</summary>
        private void BuildCommandMenu()
        {
            _commandsMenu.DropDownItems.Clear();
            foreach (var module in _host.Plugins.Modules)
            {
                var moduleItem = new ToolStripMenuItem(module.GetType().FullName);
                foreach (var method in ApplicationHostPlugins.GetCommandMethods(module))
                {
                    var m = method;
                    var caption = m.Name + (m.GetParameters().Length == 1 ? " (" + m.GetParameters()[0].ParameterType.Name + ")" : string.Empty);
                    moduleItem.DropDownItems.Add(caption, null, (s, e) => RunCommand(m.Name, m.GetParameters().Length == 1 ? SelectedModel() : null));
                }
                if (moduleItem.DropDownItems.Count == 0) moduleItem.DropDownItems.Add(new ToolStripMenuItem("(нет команд)") { Enabled = false });
                _commandsMenu.DropDownItems.Add(moduleItem);
            }
            if (_commandsMenu.DropDownItems.Count == 0) _commandsMenu.DropDownItems.Add(new ToolStripMenuItem("(модули не загружены)") { Enabled = false });
        }

        private void RunCommand(string name, object argument)
        {
            try
            {
                Console.WriteLine("command " + name);
                var result = argument == null ? _host.Plugins.Execute(name) : _host.Plugins.Execute(name, argument);
                _status.Text = "Команда " + name + " выполнена" + (result == null ? string.Empty : ": " + result);
                Console.WriteLine("command " + name + " done" + (result == null ? string.Empty : ": " + result));
            }
            catch (Exception e)
            {
                var inner = Program.Inner(e);
                _status.Text = "Команда " + name + ": " + inner.Message;
                Console.WriteLine("command " + name + " failed: " + inner);
            }
        }

        /// <summary>Palettes put into MainForm.CommonWindows become tabs of the side panel.</summary>
        private void SyncPalettes()
        {
            var windows = _host.MainForm.CommonWindows;
            foreach (var uid in _palettePages.Keys.ToList())
            {
                if (windows.ContainsKey(uid)) continue;
                var page = _palettePages[uid];
                _palettePages.Remove(uid);
                page.Controls.Clear();
                _palettes.TabPages.Remove(page);
            }
            foreach (var pair in windows)
            {
                if (_palettePages.ContainsKey(pair.Key) || pair.Value?.UserControl == null) continue;
                var caption = (pair.Value as CommonWindow)?.Caption ?? pair.Value.UserControl.Text;
                var page = new TabPage(string.IsNullOrEmpty(caption) ? pair.Key : caption);
                pair.Value.UserControl.Dock = DockStyle.Fill;
                page.Controls.Add(pair.Value.UserControl);
                _palettes.TabPages.Add(page);
                _palettePages[pair.Key] = page;
                _palettes.SelectedTab = page;
            }
        }

        private void FillTree()
        {
            _tree.BeginUpdate();
            _tree.Nodes.Clear();
            var root = new TreeNode(_project.Name) { Tag = _project.Root };
            AddChildren(root, _project.Root);
            _tree.Nodes.Add(root);
            root.ExpandAll();
            _tree.EndUpdate();
        }

        private static void AddChildren(TreeNode node, ProjectModel model)
        {
            foreach (var child in model.Children)
            {
                var childNode = new TreeNode(child.IsFolder ? child.Name : child.Name + "  [" + child.ModelType + "]") { Tag = child };
                AddChildren(childNode, child);
                node.Nodes.Add(childNode);
            }
        }

        private IProjectModel SelectedModel() => _tree.SelectedNode?.Tag as IProjectModel;

        private void ActivateSelectedModel() => ActivateModel(SelectedModel());

        private void ActivateModel(IProjectModel model)
        {
            if (model == null || (model as ProjectModel)?.IsFolder == true) return;
            RunCommand("activate", model);
        }
    }
}
