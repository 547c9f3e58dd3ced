// Stand-in of the CAD host's application object, its command dispatch and main form; the host program cannot be had.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Topomatic.ApplicationPlatform.Core;

namespace Topomatic.ApplicationPlatform
{
    /// <summary>Well-known window and frame identifiers of the host.</summary>
    public static class Consts
    {
        /// <summary>UID of the project's plan document window; its CadView is found by this Guid.</summary>
        public const string PlanWindow = "{2EFEDF5E-3A88-45e9-AC16-B39EBFA24B0F}";
        /// <summary>UID of the model frame of a document window.</summary>
        public const string ModelFrame = "ModelFrame";
    }

    /// <summary>The running host: active project, main form, plug-in commands.</summary>
    public sealed class ApplicationHost
    {
        private Project _activeProject;

        private ApplicationHost(HostMainForm mainForm)
        {
            MainForm = mainForm;
            Plugins = new ApplicationHostPlugins(this);
        }

        public static ApplicationHost Current { get; private set; }

        /// <summary>Called once by the program that plays the host.</summary>
        public static ApplicationHost Start(Form mainForm)
        {
            if (Current != null) throw new InvalidOperationException("The host is already started.");
            Current = new ApplicationHost(new HostMainForm(mainForm));
            return Current;
        }

        public ApplicationHostPlugins Plugins { get; }

        public HostMainForm MainForm { get; }

        public Project ActiveProject
        {
            get => _activeProject;
            set
            {
                if (ReferenceEquals(_activeProject, value)) return;
                _activeProject = value;
                ActiveProjectChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        public event EventHandler ActiveProjectChanged;

        /// <summary>True once the main window is up and until it starts closing.</summary>
        public bool ReadyForAsyncWork { get; set; }

        /// <summary>Raised by RefreshGui so the main window updates its menus and status.</summary>
        public event EventHandler GuiRefreshRequested;

        public void RefreshGui()
        {
            GuiRefreshRequested?.Invoke(this, EventArgs.Empty);
            MainForm.Form?.Invalidate(true);
        }

        /// <summary>
        /// The host's icon library is its icon files: "name_{size}dp_1x.png" or "name.png" in the
        /// program folder, its "icons" subfolder or the LookInFolders paths. Null when none exists.
        /// </summary>
        public Image LoadIcon(string name, int size)
        {
            if (string.IsNullOrWhiteSpace(name)) return null;
            var folders = new List<string> { AppDomain.CurrentDomain.BaseDirectory, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "icons") };
            folders.AddRange(Topomatic.ApplicationEnvironment.ProcessEnvironment.Current.GetDirectories("LookInFolders"));
            foreach (var folder in folders)
            {
                foreach (var file in new[] { name + "_" + size + "dp_1x.png", name + ".png" })
                {
                    var path = Path.Combine(folder, file);
                    if (!File.Exists(path)) continue;
                    using (var image = Image.FromFile(path))
                    {
                        return new Bitmap(image, new Size(size, size));
                    }
                }
            }
            return null;
        }
    }

    /// <summary>
    /// Command dispatch of the host: a command is the host's own (such as "activate") or a public
    /// method of that exact name on a module the host created.
    /// </summary>
    public sealed class ApplicationHostPlugins
    {
        private readonly ApplicationHost _host;
        private readonly List<object> _modules = new List<object>();
        private readonly Dictionary<string, Func<object, object>> _hostCommands = new Dictionary<string, Func<object, object>>(StringComparer.Ordinal);

        internal ApplicationHostPlugins(ApplicationHost host)
        {
            _host = host;
            _hostCommands["activate"] = Activate;
        }

        public IReadOnlyList<object> Modules => _modules;

        /// <summary>Registers a module object created by the host.</summary>
        public void AddModule(object module)
        {
            if (module == null) throw new ArgumentNullException(nameof(module));
            if (!_modules.Contains(module)) _modules.Add(module);
        }

        /// <summary>
        /// The command methods of a module: public instance methods its own class declares (not
        /// overrides of the host's base classes) with at most one parameter.
        /// </summary>
        public static IEnumerable<MethodInfo> GetCommandMethods(object module)
        {
            var type = module.GetType();
            return type.GetMethods(BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly)
                .Where(m => !m.IsSpecialName && !m.IsGenericMethodDefinition && m.GetParameters().Length <= 1)
                .Where(m => m.GetBaseDefinition().DeclaringType == type)
                .OrderBy(m => m.Name, StringComparer.Ordinal);
        }

        public bool CanExecute(string name)
        {
            return _hostCommands.ContainsKey(name) || _modules.Any(m => FindMethod(m, name, false) != null);
        }

        public object Execute(string name)
        {
            return Execute(name, null, false);
        }

        public object Execute(string name, object argument)
        {
            return Execute(name, argument, true);
        }

        private object Execute(string name, object argument, bool hasArgument)
        {
            if (string.IsNullOrEmpty(name)) throw new ArgumentNullException(nameof(name));
            if (_hostCommands.TryGetValue(name, out var hostCommand)) return hostCommand(argument);
            foreach (var module in _modules)
            {
                var method = FindMethod(module, name, hasArgument);
                if (method == null) continue;
                var parameters = method.GetParameters();
                object[] args;
                if (parameters.Length == 0) args = new object[0];
                else args = new[] { hasArgument ? argument : (parameters[0].HasDefaultValue ? parameters[0].DefaultValue : null) };
                try
                {
                    return method.Invoke(module, args);
                }
                catch (TargetInvocationException e) when (e.InnerException != null)
                {
                    System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(e.InnerException).Throw();
                    throw;
                }
            }
            throw new InvalidOperationException("Unknown command: " + name);
        }

        /// <summary>With an argument a one-parameter method is preferred, without one a parameterless one.</summary>
        private static MethodInfo FindMethod(object module, string name, bool hasArgument)
        {
            var candidates = module.GetType().GetMethods(BindingFlags.Public | BindingFlags.Instance)
                .Where(m => m.Name == name && !m.IsSpecialName && !m.IsGenericMethodDefinition && m.GetParameters().Length <= 1)
                .ToList();
            return candidates.FirstOrDefault(m => m.GetParameters().Length == (hasArgument ? 1 : 0)) ?? candidates.FirstOrDefault();
        }

        /// <summary>"activate": opens the document window of the given project model.</summary>
        private object Activate(object argument)
        {
            var model = argument as IProjectModel;
            if (model == null) return false;
            var project = (model as ProjectModel)?.Project ?? _host.ActiveProject;
            if (project == null) return false;
            return project.OpenModelWindow(model) != null;
        }
    }

    /// <summary>The host's main form and the palettes (common windows) shown in it.</summary>
    public sealed class HostMainForm
    {
        internal HostMainForm(Form form)
        {
            Form = form;
        }

        public Form Form { get; }

        public CommonWindowCollection CommonWindows { get; } = new CommonWindowCollection();
    }

    /// <summary>A palette of the main form.</summary>
    public interface ICommonWindow
    {
        Control UserControl { get; }
    }

    /// <summary>A plain palette: a caption and its control.</summary>
    public class CommonWindow : ICommonWindow
    {
        public CommonWindow(string caption, Control userControl)
        {
            Caption = caption;
            UserControl = userControl;
        }

        public string Caption { get; set; }
        public Control UserControl { get; }
    }

    /// <summary>Palettes by UID; Changed tells the main form to show or drop them.</summary>
    public sealed class CommonWindowCollection : IDictionary<string, ICommonWindow>
    {
        private readonly Dictionary<string, ICommonWindow> _items = new Dictionary<string, ICommonWindow>(StringComparer.Ordinal);

        public event EventHandler Changed;

        private void OnChanged() => Changed?.Invoke(this, EventArgs.Empty);

        public ICommonWindow this[string key]
        {
            get => _items[key];
            set { _items[key] = value; OnChanged(); }
        }

        public ICollection<string> Keys => _items.Keys;
        public ICollection<ICommonWindow> Values => _items.Values;
        public int Count => _items.Count;
        public bool IsReadOnly => false;

        public void Add(string key, ICommonWindow value) { _items.Add(key, value); OnChanged(); }
        public void Add(KeyValuePair<string, ICommonWindow> item) => Add(item.Key, item.Value);
        public void Clear() { _items.Clear(); OnChanged(); }
        public bool Contains(KeyValuePair<string, ICommonWindow> item) => ((ICollection<KeyValuePair<string, ICommonWindow>>)_items).Contains(item);
        public bool ContainsKey(string key) => _items.ContainsKey(key);
        public void CopyTo(KeyValuePair<string, ICommonWindow>[] array, int arrayIndex) => ((ICollection<KeyValuePair<string, ICommonWindow>>)_items).CopyTo(array, arrayIndex);
        public IEnumerator<KeyValuePair<string, ICommonWindow>> GetEnumerator() => _items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => _items.GetEnumerator();
        public bool Remove(string key) { var removed = _items.Remove(key); if (removed) OnChanged(); return removed; }
        public bool Remove(KeyValuePair<string, ICommonWindow> item) => Contains(item) && Remove(item.Key);
        public bool TryGetValue(string key, out ICommonWindow value) => _items.TryGetValue(key, out value);
    }

    /// <summary>A model whose content is a drawing.</summary>
    public interface IDrawingContainer
    {
        Topomatic.Dwg.Drawing Drawing { get; }
    }
}
