// Stand-in of the CAD host's project opening: reads the runner's JSON project file into the host's project tree and model objects.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Newtonsoft.Json;
using Topomatic.ApplicationPlatform;
using Topomatic.Alg;
using Topomatic.Alg.Runtime;
using Topomatic.Cad.Foundation;
using Topomatic.Dwg;
using Topomatic.Dwg.Entities;

namespace HostRunner
{
    /// <summary>A model loaded from the project file together with the data it was built from.</summary>
    internal sealed class LoadedItem
    {
        public ProjectModel Model { get; set; }
        public AlignmentData Alignment { get; set; }
        public SurfaceData Surface { get; set; }
        public Topomatic.Dwg.Drawing Drawing { get; set; }
    }

    internal sealed class LoadedProject
    {
        public ProjectFile File { get; set; }
        public List<LoadedItem> Items { get; } = new List<LoadedItem>();
    }

    internal static class ProjectLoader
    {
        public const string AlignmentType = "alignment";
        public const string SurfaceType = "dtm";
        public const string DrawingType = "application/dwg";
        public const string BridgesType = "bridges";

        public static LoadedProject Current { get; private set; }

        /// <summary>
        /// Tree: "Трассы" (road models .roadx: alignment and project surface), "Поверхности"
        /// (terrain models .dtm), "Чертежи" (drawings) and the bridges folder holding the bridges
        /// model (.arr, an arrangement). The arrangement's finder knows the other models by their
        /// paths under the project file's folder, and its drawing becomes the engine's working
        /// drawing.
        /// </summary>
        public static Project Load(string path)
        {
            var file = JsonConvert.DeserializeObject<ProjectFile>(File.ReadAllText(path)) ?? throw new InvalidDataException("The project file is empty.");
            var name = string.IsNullOrWhiteSpace(file.Name) ? Path.GetFileNameWithoutExtension(path) : file.Name;
            var project = new Project(name, path);
            var loaded = new LoadedProject { File = file };
            ProjectModel.RegisterFactory(DrawingType, m => new Topomatic.Dwg.Drawing());
            ProjectModel.RegisterFactory(BridgesType, m => CreateArrangement(m));
            ApplicationEngine.Current = new ApplicationEngine();

            var surfaces = file.Surfaces.Select(s => new { Data = s, Surface = HostObjects.CreateSurface(s) }).ToList();
            var projectSurface = surfaces.FirstOrDefault(s => file.Bridges != null && string.Equals(s.Data.Name, file.Bridges.Project, StringComparison.OrdinalIgnoreCase))
                ?? surfaces.FirstOrDefault(s => string.Equals(s.Data.Role, "project", StringComparison.OrdinalIgnoreCase));

            if (file.Alignments.Count > 0)
            {
                var folder = project.Root.Add(new ProjectModel(project, "Трассы", ProjectModel.FolderType));
                foreach (var a in file.Alignments)
                {
                    var model = folder.Add(new ProjectModel(project, a.Name + ".roadx", AlignmentType, HostObjects.CreateRoad(a, projectSurface?.Surface)));
                    loaded.Items.Add(new LoadedItem { Model = model, Alignment = a });
                }
            }
            if (surfaces.Count > 0)
            {
                var folder = project.Root.Add(new ProjectModel(project, "Поверхности", ProjectModel.FolderType));
                foreach (var s in surfaces)
                {
                    var model = folder.Add(new ProjectModel(project, s.Data.Name + ".dtm", SurfaceType, HostObjects.CreateTerrain(s.Surface)));
                    loaded.Items.Add(new LoadedItem { Model = model, Surface = s.Data });
                }
            }
            if (file.Drawings.Count > 0)
            {
                var folder = project.Root.Add(new ProjectModel(project, "Чертежи", ProjectModel.FolderType));
                foreach (var d in file.Drawings)
                {
                    var drawing = CreateDrawing(d);
                    var model = folder.Add(new ProjectModel(project, d.Name, DrawingType, drawing));
                    loaded.Items.Add(new LoadedItem { Model = model, Drawing = drawing });
                }
            }
            if (file.Bridges != null)
            {
                var folderName = file.Bridges.Name ?? "Мосты";
                var folder = project.Root.Add(new ProjectModel(project, folderName, ProjectModel.FolderType));
                var model = folder.Add(new ProjectModel(project, folderName + ".arr", BridgesType));
                var arrangement = (Arrangement)model.Model;
                loaded.Items.Add(new LoadedItem { Model = model, Drawing = arrangement.Drawing });
            }
            Current = loaded;
            return project;
        }

        /// <summary>The file a model stands for: its path in the tree under the project file's folder.</summary>
        public static string ModelPath(ProjectModel model)
        {
            var folder = Path.GetDirectoryName(Path.GetFullPath(model.Project.FileName));
            return model.Uri.Components.Aggregate(folder, Path.Combine);
        }

        /// <summary>
        /// A new bridges model: an arrangement in the model's folder whose finder knows every other
        /// model of the project; the first one's drawing is the engine's working drawing.
        /// </summary>
        private static Arrangement CreateArrangement(ProjectModel model)
        {
            var folder = model.Parent ?? model.Project.Root;
            var arrangement = HostObjects.CreateArrangement(ModelPath(folder));
            foreach (var other in model.Project.Root.Descendants().Where(m => !m.IsFolder && !ReferenceEquals(m, model) && m.Model != null))
                arrangement.ModelFinder.Register(ModelPath(other), other.Model);
            if (ApplicationEngine.Current.Drawing == null) ApplicationEngine.Current.Drawing = (DwgModelSpace)arrangement.Drawing;
            return arrangement;
        }

        private static Topomatic.Dwg.Drawing CreateDrawing(DrawingData data)
        {
            var drawing = new Topomatic.Dwg.Drawing();
            foreach (var line in data.Lines.Where(l => l.Length >= 4))
                drawing.ActiveSpace.AddPolyline(new List<Vector2D> { new Vector2D(line[0], line[1]), new Vector2D(line[2], line[3]) });
            foreach (var polyline in data.Polylines.Where(p => p.Count >= 2))
            {
                // A polyline whose last point repeats its first is a closed one.
                var closed = polyline.Count > 3 && polyline[0][0] == polyline[polyline.Count - 1][0] && polyline[0][1] == polyline[polyline.Count - 1][1];
                var entity = (DwgPolyline)drawing.ActiveSpace.AddPolyline(polyline.Take(polyline.Count - (closed ? 1 : 0)).Select(p => new Vector2D(p[0], p[1])).ToList());
                entity.Closed = closed;
            }
            drawing.UpdateBounds();
            return drawing;
        }
    }
}
