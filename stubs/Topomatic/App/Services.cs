// Stand-in of the CAD host's small services (undo scopes, environment paths, dialogs, host window handles); the host cannot be had.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace Topomatic.FoundationClasses
{
    /// <summary>Base of host objects whose changes are grouped into one undo step.</summary>
    public class UndoObject
    {
        private readonly Stack<string> _captions = new Stack<string>();

        /// <summary>Caption of the outermost open update, or null when none is open.</summary>
        public string UpdateCaption => _captions.Count == 0 ? null : _captions.Last();

        public bool IsUpdating => _captions.Count > 0;

        public event EventHandler Updated;

        public virtual void BeginUpdate(string caption)
        {
            _captions.Push(caption ?? string.Empty);
        }

        /// <summary>Closing the outermost update raises Updated once for the whole group.</summary>
        public virtual void EndUpdate()
        {
            if (_captions.Count == 0) throw new InvalidOperationException("EndUpdate without BeginUpdate.");
            _captions.Pop();
            if (_captions.Count == 0) OnUpdated();
        }

        protected virtual void OnUpdated()
        {
            Updated?.Invoke(this, EventArgs.Empty);
        }
    }
}

namespace Topomatic.ComponentModel
{
    /// <summary>Names a class for the host's designers (property grids, entity lists).</summary>
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = false)]
    public sealed class DesignAlias : Attribute
    {
        public DesignAlias(string alias) { Alias = alias; }
        public string Alias { get; }
    }
}

namespace Topomatic.Controls.Dialogs
{
    public static class MessageDlg
    {
        public static DialogResult Show(string text)
        {
            return MessageBox.Show(text, "Topomatic", MessageBoxButtons.OK, MessageBoxIcon.Information);
        }
    }
}

namespace Topomatic.ApplicationEnvironment
{
    public enum EnvironmentModifier
    {
        Replace = 0,
        Prepend = 1,
        Append = 2,
    }

    /// <summary>
    /// Named path lists of the host process (for example "LookInFolders", where the host looks for
    /// resource files). A list starts from the environment variable of the same name, if any.
    /// </summary>
    public sealed class ProcessEnvironment
    {
        private static readonly ProcessEnvironment _current = new ProcessEnvironment();
        private readonly Dictionary<string, List<string>> _lists = new Dictionary<string, List<string>>(StringComparer.OrdinalIgnoreCase);

        public static ProcessEnvironment Current => _current;

        private List<string> GetList(string name)
        {
            if (!_lists.TryGetValue(name, out var list))
            {
                list = new List<string>();
                var value = Environment.GetEnvironmentVariable(name);
                if (!string.IsNullOrEmpty(value))
                    list.AddRange(value.Split(new[] { System.IO.Path.PathSeparator }, StringSplitOptions.RemoveEmptyEntries));
                _lists[name] = list;
            }
            return list;
        }

        public string[] GetDirectories(string name)
        {
            lock (_lists) return GetList(name).ToArray();
        }

        /// <summary>Prepend puts the path at index, Append at the end, Replace makes it the only entry.</summary>
        public void Insert(int index, EnvironmentModifier modifier, string name, string path)
        {
            lock (_lists)
            {
                var list = GetList(name);
                switch (modifier)
                {
                    case EnvironmentModifier.Replace:
                        list.Clear();
                        list.Add(path);
                        break;
                    case EnvironmentModifier.Append:
                        list.Add(path);
                        break;
                    default:
                        list.Insert(Math.Max(0, Math.Min(index, list.Count)), path);
                        break;
                }
            }
        }
    }
}

namespace Topomatic.Alg.Runtime
{
    /// <summary>The host process; Handle is its main window (the runner's main form).</summary>
    public sealed class HostProcess
    {
        private static readonly HostProcess _instance = new HostProcess();
        public static HostProcess Instance => _instance;

        public IntPtr Handle
        {
            get
            {
                var form = Topomatic.ApplicationPlatform.ApplicationHost.Current?.MainForm?.Form;
                return form != null && form.IsHandleCreated ? form.Handle : IntPtr.Zero;
            }
        }
    }
}

namespace Topomatic.Alg.Runtime.Forms
{
    /// <summary>Closes the given form when the user presses Escape in it.</summary>
    public sealed class TopomaticEscapeCloser
    {
        private readonly Form _form;

        public TopomaticEscapeCloser(Form form)
        {
            _form = form ?? throw new ArgumentNullException(nameof(form));
            _form.KeyPreview = true;
            _form.KeyDown += OnKeyDown;
        }

        private void OnKeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode != Keys.Escape) return;
            e.Handled = true;
            _form.Close();
        }
    }
}

namespace Topomatic.Alg.Runtime.Forms.WindowsForms
{
    /// <summary>Wraps a host window handle as an owner for Form.Show.</summary>
    public sealed class TopomaticHostWindow : IWin32Window
    {
        public TopomaticHostWindow(IntPtr handle) { Handle = handle; }
        public IntPtr Handle { get; }
    }
}
