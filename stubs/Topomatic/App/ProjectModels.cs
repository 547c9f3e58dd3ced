// Stand-in of the CAD host's project tree (project models, their locks) and its plug-in plumbing (initializators, PluginCoreOps); the host program cannot be had.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Topomatic.ApplicationPlatform;
using Topomatic.ApplicationPlatform.Core;

namespace Topomatic.ApplicationPlatform.Core
{
    /// <summary>A node of the project tree: a folder or a model (drawing, surface, alignment…).</summary>
    public interface IProjectModel
    {
        ProjectModelUri Uri { get; }
        string ModelType { get; }
        object Model { get; }
        bool Modified { get; set; }
        IProjectModel[] GetChilds();
        void LockRead();
        void UnlockRead();
        void LockWrite();
        void UnlockWrite();
        void Remove(IProjectModel child, bool deleteFiles);
    }
}

namespace Topomatic.ApplicationPlatform
{
    /// <summary>Path of a model inside its project, such as "Мосты/Чертежи/Plan.dwg".</summary>
    public sealed class ProjectModelUri
    {
        public ProjectModelUri(IEnumerable<string> components)
        {
            Components = components.ToArray();
        }

        public string[] Components { get; }
        public string LastPathComponent => Components.Length == 0 ? string.Empty : Components[Components.Length - 1];
        public override string ToString() => string.Join("/", Components);
    }

    /// <summary>
    /// A project model held in memory. Its Model object is created on the first read through the
    /// factory registered for its type. UnlockWrite of the last writer commits a modified model.
    /// </summary>
    public class ProjectModel : IProjectModel
    {
        public const string FolderType = "folder";
        private static readonly Dictionary<string, Func<ProjectModel, object>> _factories = new Dictionary<string, Func<ProjectModel, object>>(StringComparer.OrdinalIgnoreCase);
        private readonly List<ProjectModel> _children = new List<ProjectModel>();
        private object _model;
        private int _readLocks;
        private int _writeLocks;

        public ProjectModel(Project project, string name, string modelType, object model = null)
        {
            Project = project ?? throw new ArgumentNullException(nameof(project));
            Name = name ?? string.Empty;
            ModelType = modelType ?? FolderType;
            _model = model;
        }

        /// <summary>How a new model of a type gets its object (for example "application/dwg" → a new Drawing).</summary>
        public static void RegisterFactory(string modelType, Func<ProjectModel, object> factory)
        {
            _factories[modelType] = factory;
        }

        public Project Project { get; }
        public ProjectModel Parent { get; private set; }
        public string Name { get; }
        public string ModelType { get; }
        public bool IsFolder => string.Equals(ModelType, FolderType, StringComparison.OrdinalIgnoreCase);
        public bool Modified { get; set; }
        public bool IsLockedForWrite => _writeLocks > 0;

        /// <summary>Raised when a write lock ends with the model modified (the host would save it here).</summary>
        public event EventHandler Committed;

        public ProjectModelUri Uri
        {
            get
            {
                var names = new List<string>();
                for (var m = this; m != null && m.Parent != null; m = m.Parent) names.Insert(0, m.Name);
                return new ProjectModelUri(names);
            }
        }

        public object Model
        {
            get
            {
                if (_model == null && !IsFolder && _factories.TryGetValue(ModelType, out var factory)) _model = factory(this);
                return _model;
            }
            set => _model = value;
        }

        public IReadOnlyList<ProjectModel> Children => _children;

        public IProjectModel[] GetChilds() => _children.Cast<IProjectModel>().ToArray();

        public ProjectModel Add(ProjectModel child)
        {
            if (child == null) throw new ArgumentNullException(nameof(child));
            if (!IsFolder) throw new InvalidOperationException("Only a folder holds models.");
            if (_children.Any(c => string.Equals(c.Name, child.Name, StringComparison.OrdinalIgnoreCase)))
                throw new InvalidOperationException("The folder already holds «" + child.Name + "».");
            child.Parent = this;
            _children.Add(child);
            Project.OnTreeChanged();
            return child;
        }

        public void Remove(IProjectModel child, bool deleteFiles)
        {
            var model = child as ProjectModel;
            if (model == null || !_children.Remove(model)) return;
            model.Parent = null;
            Project.CloseModelWindow(model);
            Project.OnTreeChanged();
        }

        public void LockRead()
        {
            _readLocks++;
            var unused = Model;
        }

        public void UnlockRead()
        {
            if (_readLocks > 0) _readLocks--;
        }

        public void LockWrite()
        {
            _writeLocks++;
            var unused = Model;
        }

        public void UnlockWrite()
        {
            if (_writeLocks == 0) throw new InvalidOperationException("The model is not locked for writing.");
            _writeLocks--;
            if (_writeLocks == 0 && Modified)
            {
                Modified = false;
                Committed?.Invoke(this, EventArgs.Empty);
                Project.OnTreeChanged();
            }
        }

        public IEnumerable<ProjectModel> Descendants()
        {
            foreach (var child in _children)
            {
                yield return child;
                foreach (var d in child.Descendants()) yield return d;
            }
        }

        public override string ToString() => Name;
    }
}

namespace Topomatic.ApplicationPlatform.Plugins
{
    /// <summary>The host's handle given to plug-in initializators.</summary>
    public class PluginFactory
    {
        public PluginFactory(ApplicationHost host)
        {
            Host = host;
        }

        public ApplicationHost Host { get; }
    }

    /// <summary>A module the host creates from a plug-in host's type list and initializes.</summary>
    public class PluginInitializator
    {
        public PluginFactory Factory { get; private set; }

        /// <summary>Registers the module with the host's command dispatch.</summary>
        public virtual void Initialize(PluginFactory factory)
        {
            Factory = factory;
            factory?.Host?.Plugins.AddModule(this);
        }
    }

    /// <summary>Entry of a plug-in assembly: lists the module types the host creates.</summary>
    public abstract class PluginHostInitializator
    {
        protected abstract Type[] GetTypes();

        /// <summary>The host reads the list through this.</summary>
        public Type[] GetPluginTypes() => GetTypes() ?? new Type[0];
    }

    /// <summary>Project-tree helpers for plug-ins; they work on the active project.</summary>
    public static class PluginCoreOps
    {
        private static Project ActiveProject => ApplicationHost.Current?.ActiveProject;

        private static IEnumerable<ProjectModel> AllModels()
        {
            var project = ActiveProject;
            return project == null ? Enumerable.Empty<ProjectModel>() : project.Root.Descendants();
        }

        /// <summary>The model holding the object: its Model, or the model whose drawing, surface or alignment it is or whose drawing holds it.</summary>
        public static IProjectModel FindModel(object obj)
        {
            if (obj == null) return null;
            if (obj is ProjectModel pm) return pm;
            var models = AllModels().ToList();
            var direct = models.FirstOrDefault(m => ReferenceEquals(m.Model, obj));
            if (direct != null) return direct;
            return models.FirstOrDefault(m => ModelHolds(m.Model, obj));
        }

        private static bool ModelHolds(object model, object obj)
        {
            foreach (var part in Parts(model))
                if (ReferenceEquals(part, obj) || (part is Topomatic.Dwg.Drawing drawing && DrawingHolds(drawing, obj))) return true;
            return false;
        }

        /// <summary>What a model object is made of: its drawing (arrangement, container), surface and its situation (terrain), alignment (road).</summary>
        private static IEnumerable<object> Parts(object model)
        {
            switch (model)
            {
                case Topomatic.Dwg.Drawing drawing:
                    yield return drawing;
                    break;
                case IDrawingContainer container:
                    yield return container.Drawing;
                    break;
                case Topomatic.Arrangements.ArrangementModel arrangement:
                    yield return arrangement.Drawing;
                    break;
                case Topomatic.Dtm.TerrainModel terrain:
                    yield return terrain.Surface;
                    yield return terrain.Surface?.Situation;
                    break;
                case Topomatic.Alg.Road.Core.RoadModel road:
                    yield return road.Alignment;
                    break;
            }
        }

        private static bool DrawingHolds(Topomatic.Dwg.Drawing drawing, object obj)
        {
            if (drawing == null) return false;
            if (obj is Topomatic.Dwg.Entities.DwgEntity entity)
                return drawing.ActiveSpace?.Entities != null && drawing.ActiveSpace.Entities.Contains(entity);
            return false;
        }

        /// <summary>Models whose type is the given one, or whose file extension is it ("dtm" finds "x.dtm").</summary>
        public static IEnumerable<IProjectModel> FindModels(string modelType)
        {
            return AllModels().Where(m => string.Equals(m.ModelType, modelType, StringComparison.OrdinalIgnoreCase) ||
                                          string.Equals(Path.GetExtension(m.Name).TrimStart('.'), modelType, StringComparison.OrdinalIgnoreCase))
                .Cast<IProjectModel>().ToList();
        }

        /// <summary>Every model of the project the predicate accepts.</summary>
        public static IProjectModel[] FilterModels(Func<IProjectModel, bool> predicate)
        {
            if (predicate == null) throw new ArgumentNullException(nameof(predicate));
            return AllModels().Where(m => predicate(m)).Cast<IProjectModel>().ToArray();
        }

        /// <summary>The folder itself, or the folder that holds the model.</summary>
        public static IProjectModel FindFolderModel(IProjectModel model)
        {
            var pm = model as ProjectModel;
            if (pm == null) return null;
            return pm.IsFolder ? pm : pm.Parent;
        }

        public static IProjectModel CreateFolder(IProjectModel parent, string name)
        {
            var folder = RequireFolder(parent);
            return folder.Add(new ProjectModel(folder.Project, name, ProjectModel.FolderType));
        }

        /// <summary>A new model of the type in the folder; its object comes from the type's factory.</summary>
        public static IProjectModel CreateModel(IProjectModel parent, string modelType, string name)
        {
            var folder = RequireFolder(parent);
            // The model is placed first, so that its factory knows the folder it is created in.
            var model = folder.Add(new ProjectModel(folder.Project, name, modelType));
            if (model.Model != null) return model;
            folder.Remove(model, false);
            throw new NotSupportedException("The host cannot create a model of type «" + modelType + "».");
        }

        public static string GetFileName(IProjectModel model) => model?.Uri?.LastPathComponent;

        /// <summary>Takes a read lock and gives the model's object as T (null when it is something else).</summary>
        public static T LockReadContainer<T>(IProjectModel model) where T : class
        {
            if (model == null) return null;
            model.LockRead();
            return model.Model as T;
        }

        private static ProjectModel RequireFolder(IProjectModel parent)
        {
            var folder = parent as ProjectModel;
            if (folder == null || !folder.IsFolder) throw new ArgumentException("A folder of the project is expected.", nameof(parent));
            return folder;
        }
    }
}
