using System;
using System.Linq;
using BridgeSectionMenu.Layers;
using BridgeSectionMenu.Messaging;
using Topomatic.ApplicationPlatform;
using Topomatic.Cad.Foundation;
using Topomatic.Cad.View;
using Topomatic.Cad.View.Hints;
using Xunit;

namespace BridgeSectionMenu.Tests
{
    /// <summary>
    /// The palette's messages open the pier window, and its grips nudge a model.
    /// </summary>
    public class SectionWindowTests
    {
        private static void AssertExtents(double minX, double minY, double maxX, double maxY, SectionModel.SectionContourInfo cut)
        {
            var e = TestHost.Extents(cut.Contour);
            Assert.Equal(minX, e[0], 3);
            Assert.Equal(minY, e[1], 3);
            Assert.Equal(maxX, e[2], 3);
            Assert.Equal(maxY, e[3], 3);
        }

        [Fact]
        public void MessagesOpenOneWindowPerPierWithTheCutModelAndBothSurfaces()
        {
            var project = TestHost.NewProject();
            var model = TestHost.Box(new Vector3D(10, 0, 100), 2, 1, 5);
            SectionMessageBus.RaiseShowOnWindowAllSectionModels("Опора 7", TestHost.Line(0, 0, 20, 0), new[] { model }, TestHost.Flat(110), TestHost.Flat(95));
            // Another label of the same pier reaches the same window.
            SectionMessageBus.RaiseShowOnWindowSectionSelectedModel("7 ", TestHost.Line(0, 0, 20, 0), model, TestHost.Flat(110), TestHost.Flat(95));
            var window = Assert.Single(project.Windows);
            try
            {
                Assert.Equal("7", window.UID);
                Assert.Equal("Редактор опоры № 7", window.Text);
                var view = ((IFramableDocumentWindow)window).CadView;
                var layer = (SectionLayer)view[SectionLayer.GUID];
                var picture = TestHost.Paint(view);
                // The line is drawn out by 100 at each end, so the box at 8..12 along it lies at 108..112.
                var cut = Assert.Single(layer.Model.ContourInfos);
                Assert.Same(model, cut.SourceModel);
                AssertExtents(108, 100, 112, 105, cut);
                Assert.True(TestHost.Shows(picture, TestHost.Yellowish), "model contour");
                Assert.True(TestHost.Shows(picture, TestHost.Reddish), "project surface");
                Assert.True(TestHost.Shows(picture, TestHost.Greenish), "ground surface");

                SectionMessageBus.RaiseHighlightSectionModel("Опора 7", model.ObjectID);
                Assert.True(TestHost.Shows(TestHost.Paint(view), TestHost.Violet), "highlight");
                SectionMessageBus.RaiseClearHighlightSectionModel("7");
                Assert.False(TestHost.Shows(TestHost.Paint(view), TestHost.Violet), "highlight cleared");
            }
            finally
            {
                window.Close();
            }
        }

        [Fact]
        public void GripRaisesAndShiftsThePickedModelAlongTheLineAndTheWindowRecutsIt()
        {
            var project = TestHost.NewProject();
            var model = TestHost.Box(new Vector3D(10, 10, 100), 2, 1, 5);
            SectionMessageBus.RaiseShowOnWindowAllSectionModels("Опора 8", TestHost.Line(0, 0, 20, 20), new[] { model });
            var window = Assert.Single(project.Windows);
            string[] broadcast = null;
            EventHandler<SectionSelectionEventArgs> onSelected = (s, e) => broadcast = e.ModelIds;
            SectionMessageBus.SectionSelected += onSelected;
            try
            {
                var view = ((IFramableDocumentWindow)window).CadView;
                var layer = (SectionLayer)view[SectionLayer.GUID];
                TestHost.Paint(view);
                var before = TestHost.Extents(layer.Model.ContourInfos.Single().Contour);

                // A window frame around the contour selects its model as the host's frame pick does.
                var frame = new RectangleD(before[0] - 1, before[1] - 1, before[2] - before[0] + 2, before[3] - before[1] + 2);
                layer.SelectionSet.GetObjectsByFrame(FrameSelectType.Window, frame, null, o => layer.SelectionSet.Select(o, true));
                Assert.Equal(new[] { model.ObjectID.ToString() }, broadcast);
                layer.SelectionSet.Clear();
                // A click on the contour selects its model and broadcasts the model's id.
                view.ClickAt(new Vector3D(before[0], (before[1] + before[3]) / 2, 0));
                Assert.Equal(new[] { model.ObjectID.ToString() }, broadcast);
                // A click beside it clears the pick, and picking the model again broadcasts it again.
                view.ClickAt(new Vector3D(before[0] - 20, before[1], 0));
                Assert.Empty(broadcast);
                view.ClickAt(new Vector3D(before[0], (before[1] + before[3]) / 2, 0));
                Assert.Equal(new[] { model.ObjectID.ToString() }, broadcast);
                var picked = layer.SelectionSet.Cast<object>().Single();
                var grip = (Grip)layer.SelectionSet.GetObjectGrips(picked).Single();
                var menu = new CreateMenuEventArgs(new MenuAction());
                grip.OnCreateMenu(menu);

                menu.Root.Items[1].Execute();   // raise by 0.1
                menu.Root.Items[4].Execute();   // right by 0.01, along the section line
                Assert.Equal(100.1, model.Position.Z, 6);
                Assert.Equal(10 + 0.01 / Math.Sqrt(2), model.Position.X, 6);
                Assert.Equal(10 + 0.01 / Math.Sqrt(2), model.Position.Y, 6);
                TestHost.Paint(view);
                AssertExtents(before[0] + 0.01, before[1] + 0.1, before[2] + 0.01, before[3] + 0.1, layer.Model.ContourInfos.Single());
            }
            finally
            {
                SectionMessageBus.SectionSelected -= onSelected;
                window.Close();
            }
        }
    }
}
