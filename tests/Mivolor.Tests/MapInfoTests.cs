/*
 * Hosts the plug-in's viewer form the way its host application does and checks the API the host
 * calls and polls: centring, extent-changed flags, footprint corners, saved measurements, overlays
 * and closing. The constructor clears the product's user registry key so each test starts from a
 * first-start layout, then shows the form and pumps messages before finding the single
 * MultiMapFrame. Part reads non-public frame properties by designer name, and Call invokes
 * non-public handlers; together they let tests press menu items and raise tool events without real
 * input. Settings the viewer reads are written under the Plugins subkey before the step that
 * depends on them. Dispose pumps messages for a while before disposing the form, then clears the
 * key again.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Fentafen.Mivolor;
using Fentafen.Mivolor.Controls.Ext;
using Fentafen.Mivolor.Plugins.Mapinfo;
using Microsoft.Win32;
using Mivolor.Controls;
using Xunit;

namespace Mivolor.Tests
{
    /// <summary>
    /// The MapInfo plug-in's ViewerForm as MapInfo uses it: created, shown, then called and polled.
    /// The measuring tools and vector layers need WPF (their layer is a WPF-bound VectorLayer), so
    /// a measurement starts here from the tool's event, at the view's handler for it.
    /// </summary>
    [Collection("Registry")]
    public class MapInfoTests : IDisposable
    {
        /// <summary>
        /// A fixed world point that the tests treat as the host's coordinate.
        /// </summary>
        const double X = 2776000, Y = 8437000;
        readonly ViewerForm _viewer;
        readonly MultiMapFrame _frame;

        public MapInfoTests()
        {
            Registry.CurrentUser.DeleteSubKeyTree("Software\\FentafenMIVOLOR", false);
            _viewer = new ViewerForm();
            _viewer.SetProductNameAndVersion("MapInfo Professional", "12.0");
            _viewer.Show();
            // Pumping messages lets the shown form create and lay out its controls; Single then
            // throws unless exactly one MultiMapFrame is present.
            Application.DoEvents();
            _frame = _viewer.Controls.OfType<MultiMapFrame>().Single();
        }

        public void Dispose()
        {
            // The layers' repaints run on pool threads; they end before their map goes.
            for (int i = 0; i < 20; i++)
            {
                // Twenty rounds of 10 ms give pending repaints roughly 200 ms to finish.
                Application.DoEvents();
                System.Threading.Thread.Sleep(10);
            }
            _viewer.Dispose();
            Registry.CurrentUser.DeleteSubKeyTree("Software\\FentafenMIVOLOR", false);
        }

        /// <summary>
        /// A control or item of the viewer by its designer name.
        /// </summary>
        T Part<T>(string name)
        {
            // Reflection reaches the designer-generated non-public instance property; a wrong name
            // makes GetProperty return null, and GetValue then throws.
            return (T)typeof(MultiMapFrame).GetProperty(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(_frame);
        }

        /// <summary>
        /// The single view's frame (the layout of a first start shows view 3 alone).
        /// </summary>
        MapFrame View3
        {
            get { return Part<MapFrame>("ViewFrame3"); }
        }

        static void Call(object target, string method, params object[] args)
        {
            // Both public and non-public instance methods are found; the arguments pass through
            // unchanged, so the handler calls below send null as the sender.
            target.GetType().GetMethod(method, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic).Invoke(target, args);
        }

        [Fact]
        public void GoToCoordCentresTheViewerOnTheHostPointAndTheHostReadsWhichViewMoved()
        {
            Assert.True(_viewer.IsActive(3));
            Assert.False(_viewer.IsActive(1));
            for (int i = 1; i <= 5; i++)
                _viewer.GetExtentChanged(i);

            _viewer.GoToCoord(X, Y);
            // Read and reset: true once for view 3, then false, and view 1 never moved.
            Assert.True(_viewer.GetExtentChanged(3));
            Assert.False(_viewer.GetExtentChanged(3));
            Assert.False(_viewer.GetExtentChanged(1));
            Assert.Equal(X, _viewer.GetMainViewCenterX(), 0);
            Assert.Equal(Y, _viewer.GetMainViewCenterY(), 0);
            // For view 3, a point 1 unit from the last coordinate counts as near, and one 10 units
            // away does not.
            Assert.True(_viewer.IsNearToLastCoord(X + 1, Y, 3));
            Assert.False(_viewer.IsNearToLastCoord(X + 10, Y, 3));
        }

        [Fact]
        public void TheHostMapFollowsTheViewerWhenTheUserDragsIt()
        {
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey("Software\\FentafenMIVOLOR\\Plugins"))
                key.SetValue("SynchronizeViews", "True");
            Assert.True(_viewer.IsCenterMapAtView());
            _viewer.GoToCoord(X, Y);
            // Clears the flag set by GoToCoord, so the assertion after the drag sees only the
            // drag.
            _viewer.GetExtentChanged(3);
            Map map = View3.Map;
            // World units per screen pixel: the visible width divided by the map's pixel width.
            double resolution = (_viewer.GetVisibleURx(3) - _viewer.GetVisibleULx(3)) / map.Width;

            // 40 pixels right and 30 down bring the map west and north with the mouse.
            Call(map, "OnMouseDown", new MouseEventArgs(MouseButtons.Left, 1, 100, 100, 0));
            Call(map, "OnMouseMove", new MouseEventArgs(MouseButtons.Left, 0, 140, 130, 0));
            Call(map, "OnMouseUp", new MouseEventArgs(MouseButtons.Left, 1, 140, 130, 0));
            Assert.True(_viewer.GetExtentChanged(3));
            Assert.Equal(X - 40 * resolution, _viewer.GetMainViewCenterX(), 0);
            // Worked example: with resolution r, a drag of 40 pixels right and 30 down moves the
            // centre to X − 40r and Y + 30r, because world Y grows upward while screen Y grows
            // downward.
            Assert.Equal(Y + 30 * resolution, _viewer.GetMainViewCenterY(), 0);
        }

        [Fact]
        public void TheFootprintsAreTheViewsCornersAroundItsCentre()
        {
            _viewer.GoToCoord(X, Y);
            Map map = View3.Map;
            // A mosaic view is a north-up rectangle; its whole footprint is what it shows.
            Assert.Equal("MOSAIC", _viewer.GetViewType(3));
            // Equal left x on top and bottom, and equal top y on left and right, make the
            // footprint an axis-aligned rectangle, checked to 3 decimals.
            Assert.Equal(_viewer.GetVisibleULx(3), _viewer.GetVisibleLLx(3), 3);
            Assert.Equal(_viewer.GetVisibleURx(3), _viewer.GetVisibleLRx(3), 3);
            Assert.Equal(_viewer.GetVisibleULy(3), _viewer.GetVisibleURy(3), 3);
            Assert.Equal(_viewer.GetVisibleLLy(3), _viewer.GetVisibleLRy(3), 3);
            double width = _viewer.GetVisibleURx(3) - _viewer.GetVisibleULx(3);
            double height = _viewer.GetVisibleULy(3) - _viewer.GetVisibleLLy(3);
            // The world aspect ratio matches the map's pixel ratio, checked to 1 decimal, so the
            // scale is the same on both axes.
            Assert.Equal((double)map.Width / map.Height, width / height, 1);
            Assert.Equal(X, (_viewer.GetVisibleULx(3) + _viewer.GetVisibleLRx(3)) / 2, 0);
            Assert.Equal(Y, (_viewer.GetVisibleULy(3) + _viewer.GetVisibleLRy(3)) / 2, 0);
            // The total extent equals the visible one: its upper-left x and lower-right y match.
            Assert.Equal(_viewer.GetVisibleULx(3), _viewer.GetTotalULx(3));
            Assert.Equal(_viewer.GetVisibleLRy(3), _viewer.GetTotalLRy(3));
            Assert.False(_viewer.ShowVisibleExtents());
            Assert.False(_viewer.ShowTotalExtents());
        }

        [Fact]
        public void ALocationMeasuredSelectsThePointAndIsSavedOnlyWhileSaving()
        {
            Assert.Equal("<None>", _viewer.GetCurrentTableName());
            Assert.Equal("<None>", _viewer.GetCurrentFieldName());
            Assert.Equal(0.0, _viewer.GetLastMeasure());
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey("Software\\FentafenMIVOLOR\\Plugins"))
            {
                // The table, the field for a location's Y and the field for distances are set
                // before any measurement is taken.
                key.SetValue("SavingTable", "Parcels");
                key.SetValue("SavingFieldY", "NORTHING");
                key.SetValue("SavingFieldDistance", "LEN");
            }
            MapFrame view = View3;

            // The location tool's event, as its click on the map raises it.
            Call(view, "Tool_LocationMeasured", null, new PointMeasuredEventArgs(X + 5, Y + 7, view.Map));
            Assert.Equal(X + 5, _viewer.GetLastSelectedX(), 6);
            Assert.Equal(Y + 7, _viewer.GetLastSelectedY(), 6);
            Assert.Equal("<None>", _viewer.GetCurrentTableName());
            Assert.Equal(0.0, _viewer.GetLastMeasure());

            ToolStripItem start = Part<ToolStripItem>("StartSavingMeasurementsMenuItem");
            // The menu item toggles saving; this first click turns it on, and the second click
            // later turns it off.
            start.PerformClick();
            Assert.True(_frame.SaveButtonChecked);
            Call(view, "Tool_LocationMeasured", null, new PointMeasuredEventArgs(X + 5, Y + 7, view.Map));
            Assert.Equal("Parcels", _viewer.GetCurrentTableName());
            Assert.Equal("NORTHING", _viewer.GetCurrentFieldName());
            // With SavingFieldY set, a location saves its Y coordinate, Y + 7, as the measure.
            Assert.Equal(Y + 7, _viewer.GetLastMeasure(), 6);

            // A distance still being drawn is not saved; the finished one is.
            Call(view, "Tool_DistanceMeasured", null, new SingleValueMeasuredEventArgs(3.0, view.Map, false));
            Assert.Equal(Y + 7, _viewer.GetLastMeasure(), 6);
            Call(view, "Tool_DistanceMeasured", null, new SingleValueMeasuredEventArgs(12.5, view.Map, true));
            // A finished distance switches the current field to the distance field and records
            // 12.5.
            Assert.Equal("LEN", _viewer.GetCurrentFieldName());
            Assert.Equal(12.5, _viewer.GetLastMeasure());

            start.PerformClick();
            Call(view, "Tool_DistanceMeasured", null, new SingleValueMeasuredEventArgs(99.0, view.Map, true));
            // Once saving is off again, a finished distance of 99 leaves the last measure at 12.5.
            Assert.Equal(12.5, _viewer.GetLastMeasure());
        }

        /// <summary>
        /// A layer that loads under Mono, standing for the host's overlays and the measurements.
        /// </summary>
        class PlainLayer : Layer
        {
            /// <summary>
            /// This layer reports no bounds, always claims to be empty, paints nothing, and Clone
            /// returns the same instance.
            /// </summary>
            public PlainLayer(Map map, string name) : base(map.MapContext) { LayerName = name; }
            public override Bounds LayerBounds { get { return null; } }
            public override bool IsEmpty { get { return true; } }
            protected override void Repaint(Graphics graphics, long drawCycle, MapMode mapMode) { }
            protected override void RepaintSynchro(Graphics graphics, long drawCycle, MapMode mapMode) { }
            public override void Invalidate() { }
            public override object Clone() { return this; }
        }

        [Fact]
        public void OverlaysFollowTheOverlayButtonAndTheHostClearsAllButTheMeasurements()
        {
            Assert.False(_viewer.Overlays());
            // The Overlays flag follows the button: false before the click, true after it.
            Part<ToolStripItem>("OverlayButton").PerformClick();
            Assert.True(_viewer.Overlays());

            Map map = View3.Map;
            // Both "Measurements" and "measurements" are added; only the first survives, so the
            // kept layer is matched by its exact name, case included.
            foreach (string name in new[] { "Parcels", "Measurements", "Roads", "measurements" })
                map.AddLayer(new PlainLayer(map, name));
            _viewer.DrawLayer("Roads", 3, true);
            _viewer.RedrawViewer(0);
            _viewer.RemoveAllLayersExceptMeasurements();
            // One layer is left in view 3, so any layers the frame already held were removed along
            // with the added ones.
            Assert.Equal(1, _frame.GetLayerCount(3));
            Assert.Equal("Measurements", _frame.GetLayerName(0, 3));
            // This call also removes the measurements layer, leaving view 3 with no layers at all.
            _viewer.RemoveAllLayers(0, true);
            Assert.Equal(0, _frame.GetLayerCount(3));
        }

        [Fact]
        public void ClosingHidesTheViewerAndKeepsItsState()
        {
            _viewer.GoToCoord(X, Y);
            // Close hides the form without disposing it, so the centre from GoToCoord survives and
            // the same form can be shown again.
            _viewer.Close();
            Assert.False(_viewer.Visible);
            Assert.False(_viewer.IsDisposed);
            Assert.Equal(X, _viewer.GetMainViewCenterX(), 0);
            _viewer.Show();
            Assert.True(_viewer.Visible);
        }
    }
}
