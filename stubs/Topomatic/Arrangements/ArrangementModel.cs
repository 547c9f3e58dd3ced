// Stand-in of the CAD host's API: the arrangement model and its finder of related project models by relative path.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Topomatic.Arrangements
{
    public class ArrangementModel
    {
        public ArrangementModel() : this(null, null) { }

        public ArrangementModel(Topomatic.Dwg.Drawing drawing, ModelFinder finder)
        {
            Drawing = drawing;
            ModelFinder = finder ?? new ModelFinder(Environment.CurrentDirectory);
        }

        public Topomatic.Dwg.Drawing Drawing { get; set; }
        public ModelFinder ModelFinder { get; set; }
    }

    /// <summary>
    /// Finds project models by a path relative to the owner's folder. The host registers the models it
    /// has open; others are read through Loader (full path in, model out) when one is set.
    /// </summary>
    public class ModelFinder
    {
        private readonly Dictionary<string, object> _models = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public ModelFinder(string baseDirectory)
        {
            BaseDirectory = Path.GetFullPath(string.IsNullOrEmpty(baseDirectory) ? Environment.CurrentDirectory : baseDirectory);
        }

        public string BaseDirectory { get; }
        public Func<string, object> Loader { get; set; }

        public void Register(string path, object model) => _models[FullPath(path)] = model;

        private string FullPath(string path) => Path.GetFullPath(Path.IsPathRooted(path) ? path : Path.Combine(BaseDirectory, path));

        /// <summary>Path of a registered model relative to BaseDirectory, or null when it is not known.</summary>
        public string FindRelativePath(object model)
        {
            var entry = _models.FirstOrDefault(kv => ReferenceEquals(kv.Value, model));
            if (entry.Key == null) return null;
            var baseUri = new Uri(BaseDirectory.EndsWith(Path.DirectorySeparatorChar.ToString()) ? BaseDirectory : BaseDirectory + Path.DirectorySeparatorChar);
            return Uri.UnescapeDataString(baseUri.MakeRelativeUri(new Uri(entry.Key)).ToString()).Replace('/', Path.DirectorySeparatorChar);
        }

        /// <summary>The model at the relative path, as T; null when none is there or it is of another type.</summary>
        public T ReadModelFromPath<T>(string path) where T : class
        {
            if (string.IsNullOrWhiteSpace(path)) return null;
            var full = FullPath(path);
            if (_models.TryGetValue(full, out var model)) return model as T;
            if (Loader == null || !File.Exists(full)) return null;
            model = Loader(full);
            if (model != null) _models[full] = model;
            return model as T;
        }
    }
}
