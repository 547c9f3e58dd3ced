// Stand-in of the CAD host's document windows for project models: the plan window and one window per opened model.
using System.Linq;
using Topomatic.ApplicationPlatform;
using Topomatic.Dwg.Layer;

namespace HostRunner
{
    internal static class ModelWindows
    {
        /// <summary>
        /// The plan window (UID Consts.PlanWindow) showing the whole project: alignments and
        /// surfaces, and each drawing of the project as a selectable drawing layer. The bridges
        /// model's drawing is shown by the layer its plug-in puts on the plan.
        /// </summary>
        public static DocumentWindow OpenPlan(Project project)
        {
            var window = (DocumentWindow)project.AddDocumentWindow(Consts.PlanWindow, "План", false);
            window.CloseButton = false;
            var frame = window.AddCadViewFrame(Consts.ModelFrame, "План");
            var loaded = ProjectLoader.Current;
            frame.CadView.AddLayer(new PlanLayer(loaded, i => i.Drawing == null));
            foreach (var item in loaded.Items.Where(i => i.Drawing != null && i.Model.ModelType == ProjectLoader.DrawingType))
                frame.CadView.AddLayer(new DrawingLayer(item.Model.Name) { Drawing = item.Drawing });
            frame.CadView.SolveLimits(true);
            return window;
        }

        /// <summary>"activate": a frame showing the model alone.</summary>
        public static bool Fill(ProjectModel model, DocumentWindow window)
        {
            var loaded = ProjectLoader.Current;
            var item = loaded?.Items.FirstOrDefault(i => ReferenceEquals(i.Model, model));
            if (item == null && model.Model is Topomatic.Dwg.Drawing drawing)
            {
                item = new LoadedItem { Model = model, Drawing = drawing };
                loaded?.Items.Add(item);
            }
            if (item == null) return false;
            var frame = window.AddCadViewFrame(Consts.ModelFrame, model.Name);
            if (item.Drawing != null) frame.CadView.AddLayer(new DrawingLayer(model.Name) { Drawing = item.Drawing });
            else frame.CadView.AddLayer(new PlanLayer(loaded, i => ReferenceEquals(i, item)));
            frame.CadView.SolveLimits(true);
            return true;
        }
    }
}
