// Stand-in of the CAD host's project opening: reads the runner's JSON project file into the host's project tree and model objects.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Newtonsoft.Json;
using Topomatic.ApplicationPlatform;
using Topomatic.Cad.Foundation;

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
        /// Tree: "Трассы" (alignments), "Поверхности" (dtm), "Чертежи" (drawings) and the bridges
        /// folder holding the bridges model (its own drawing).
        /// </summary>
        public static Project Load(string path)
        {
            var file = JsonConvert.DeserializeObject<ProjectFile>(File.ReadAllText(path)) ?? throw new InvalidDataException("The project file is empty.");
            var name = string.IsNullOrWhiteSpace(file.Name) ? Path.GetFileNameWithoutExtension(path) : file.Name;
            var project = new Project(name, path);
            var loaded = new LoadedProject { File = file };
            ProjectModel.RegisterFactory(DrawingType, m => new Topomatic.Dwg.Drawing());

            if (file.Alignments.Count > 0)
            {
                var folder = project.Root.Add(new ProjectModel(project, "Трассы", ProjectModel.FolderType));
                foreach (var a in file.Alignments)
                {
                    var model = folder.Add(new ProjectModel(project, a.Name + ".alg", AlignmentType, HostObjects.CreateAlignment(a)));
                    loaded.Items.Add(new LoadedItem { Model = model, Alignment = a });
                }
            }
            if (file.Surfaces.Count > 0)
            {
                var folder = project.Root.Add(new ProjectModel(project, "Поверхности", ProjectModel.FolderType));
                foreach (var s in file.Surfaces)
                {
                    var model = folder.Add(new ProjectModel(project, s.Name + ".dtm", SurfaceType, HostObjects.CreateTerrain(s)));
                    loaded.Items.Add(new LoadedItem { Model = model, Surface = s });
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
                var folder = project.Root.Add(new ProjectModel(project, file.Bridges.Name ?? "Мосты", ProjectModel.FolderType));
                var bridges = HostObjects.CreateBridgesModel(file.Bridges, loaded);
                var model = folder.Add(new ProjectModel(project, (file.Bridges.Name ?? "Мосты") + ".arr", BridgesType, bridges.Model));
                loaded.Items.Add(new LoadedItem { Model = model, Drawing = bridges.Drawing });
            }
            Current = loaded;
            return project;
        }

        private static Topomatic.Dwg.Drawing CreateDrawing(DrawingData data)
        {
            var drawing = new Topomatic.Dwg.Drawing();
            foreach (var line in data.Lines.Where(l => l.Length >= 4))
                drawing.ActiveSpace.AddPolyline(new List<Vector2D> { new Vector2D(line[0], line[1]), new Vector2D(line[2], line[3]) });
            foreach (var polyline in data.Polylines.Where(p => p.Count >= 2))
                drawing.ActiveSpace.AddPolyline(polyline.Select(p => new Vector2D(p[0], p[1])).ToList());
            drawing.UpdateBounds();
            return drawing;
        }
    }
}
