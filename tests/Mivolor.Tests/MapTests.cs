/*
 * Tests the Map control by calling its protected mouse handlers from a subclass, in the order
 * WinForms raises them. MouseMap fixes a 400 × 300 size so pixel arithmetic can be traced, and
 * offers Drag, Click and Wheel helpers. DraggingTool is a minimal map button that counts
 * MapMouseDown events. The tests check the screen/world transforms, panning and wheel zoom, the
 * zoom bar and orientation sprites taking their own clicks, and that a pressed tool stops the map
 * from panning.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Fentafen.Mivolor;
using Fentafen.Mivolor.Controls;
using Mivolor.Controls;
using Xunit;

namespace Mivolor.Tests
{
    /// <summary>
    /// The Map control driven by the mouse as WinForms drives it (down, click, up), with its real
    /// MapMode, sprites and their images.
    /// </summary>
    public class MapTests
    {
        /// <summary>
        /// A real Map whose mouse handlers the test calls.
        /// </summary>
        class MouseMap : Map
        {
            public MouseMap() { Width = 400; Height = 300; }

            static MouseEventArgs Args(MouseButtons button, int clicks, int x, int y, int delta = 0)
            {
                return new MouseEventArgs(button, clicks, x, y, delta);
            }

            /// <summary>
            /// The callback runs after the move and before the release, so a test can inspect the
            /// map while it is mid-drag.
            /// </summary>
            public void Drag(int x0, int y0, int x1, int y1, Action whileDragging)
            {
                OnMouseDown(Args(MouseButtons.Left, 1, x0, y0));
                OnMouseMove(Args(MouseButtons.Left, 0, x1, y1));
                whileDragging();
                OnMouseUp(Args(MouseButtons.Left, 1, x1, y1));
            }

            public void Click(int x, int y)
            {
                OnMouseDown(Args(MouseButtons.Left, 1, x, y));
                OnMouseClick(Args(MouseButtons.Left, 1, x, y));
                OnMouseUp(Args(MouseButtons.Left, 1, x, y));
            }

            public void Wheel(int delta)
            {
                // The wheel event is raised at (200, 150), the centre of the 400 × 300 map.
                OnMouseWheel(Args(MouseButtons.None, 0, 200, 150, delta));
            }
        }

        /// <summary>
        /// A tool that drags on the map, as the edit tools do: it listens to MapMouseDown.
        /// </summary>
        class DraggingTool : IMapButton
        {
            bool _pressed;
            public int Downs;
            public DraggingTool(Map map) { map.MapMouseDown += (s, e) => Downs++; }
            /// <summary>
            /// Setting Pressed raises OnPressedChanged; the tests expect the map to show MapCursor
            /// while pressed and the default cursor once released.
            /// </summary>
            public override bool Pressed { get { return _pressed; } set { _pressed = value; OnPressedChanged(EventArgs.Empty); } }
            public override Cursor MapCursor { get { return Cursors.Cross; } }
            public override void UnregisterMap() { }
            public override void InvalidateCurrentOperation() { }
        }

        /// <summary>
        /// Converting to world and back may lose up to a pixel, so each coordinate is accepted
        /// anywhere in [x − 1, x].
        /// </summary>
        static void AssertScreenWorldBothWays(MapMode mode, int x, int y)
        {
            var world = mode.TransformFromScreenToPixelPoint(new Point(x, y));
            Point back = mode.TransformFromMosaicPixelPointToScene(world.X, world.Y);
            Assert.InRange(back.X, x - 1, x);
            Assert.InRange(back.Y, y - 1, y);
        }

        [Fact]
        public void DraggingAndTheWheelMoveTheExtent()
        {
            var map = new MouseMap();
            map.OrthoZoom = 10;
            Bounds start = map.MapMode.Extent;
            // World units per pixel, r, for the 400-pixel width.
            double resolution = start.Width / 400;
            var world = map.MapMode.TransformFromScreenToPixelPoint(new Point(100, 50));
            Assert.Equal(start.Left + 100 * resolution, world.X, 3);
            // Screen y grows downward and world y upward, so 50 pixels down gives Top − 50r.
            Assert.Equal(start.Top - 50 * resolution, world.Y, 3);
            AssertScreenWorldBothWays(map.MapMode, 100, 50);

            // Dragging 40 right and 30 down brings the map west and north with the mouse.
            map.Drag(200, 150, 240, 180, () =>
            {
                Assert.True(map.IsDragging);
                Assert.Equal(40, map.DraggingOffset.X);
                Assert.Equal(30, map.DraggingOffset.Y);
            });
            Assert.False(map.IsDragging);
            Bounds moved = map.MapMode.Extent;
            Assert.Equal(start.Left - 40 * resolution, moved.Left, 3);
            Assert.Equal(start.Top + 30 * resolution, moved.Top, 3);
            // The world point that was under (100, 50) is now under (140, 80) after the (40, 30)
            // drag, give or take a pixel.
            Point under = map.MapMode.TransformFromMosaicPixelPointToScene(world.X, world.Y);
            Assert.InRange(under.X, 139, 140);
            Assert.InRange(under.Y, 79, 80);

            var zooms = new List<int>();
            map.ZoomChanged += (s, e) => zooms.Add(e.Zoom);
            // One 120 notch raises the zoom from 10 to 11, fires ZoomChanged once, halves the
            // extent width and keeps the centre.
            map.Wheel(120);
            Assert.Equal(11, map.OrthoZoom);
            Assert.Equal(new[] { 11 }, zooms);
            Assert.Equal(moved.Width / 2, map.MapMode.Extent.Width, 3);
            Assert.Equal(moved.Center.X, map.MapMode.Extent.Center.X, 3);
            Assert.Equal(moved.Center.Y, map.MapMode.Extent.Center.Y, 3);

            // At the maximum zoom, a further notch leaves the zoom at 11.
            map.MaximumOrthoZoom = 11;
            map.Wheel(120);
            Assert.Equal(11, map.OrthoZoom);
        }

        [Fact]
        public void TheZoomBarTakesItsClicksAndZooms()
        {
            var map = new MouseMap();
            map.OrthoZoom = 5;
            var bar = new ZoomBarSprite(map, 10, 10);
            map.AddSprite(bar);
            var zooms = new List<int>();
            var clicks = new List<Point>();
            map.ZoomChanged += (s, e) => zooms.Add(e.Zoom);
            map.MapClick += (s, e) => clicks.Add(e.Location);

            Rectangle location = bar.GetLocation(map.Width, map.Height);
            // A click near the top of the bar zooms in (5 to 6) and two near the bottom zoom out
            // (to 5, then 4); none of them reach MapClick.
            map.Click(location.Left + 5, location.Top + 5);
            map.Click(location.Left + 5, location.Bottom - 5);
            map.Click(location.Left + 5, location.Bottom - 5);
            Assert.Equal(new[] { 6, 5, 4 }, zooms);
            Assert.Empty(clicks);

            // A click outside the bar reaches MapClick with its location.
            map.Click(300, 200);
            Assert.Equal(new[] { new Point(300, 200) }, clicks);

            // On a map too short for the bar only the two buttons are left, and the space below
            // them zooms nothing.
            var shortMap = new MouseMap { Height = 120, IntelligentZoomBar = false, OrthoZoom = 5 };
            var shortBar = new ZoomBarSprite(shortMap, 10, 10);
            shortMap.AddSprite(shortBar);
            // The same list collects these zooms, so any zoom from the short map would add to it.
            shortMap.ZoomChanged += (s, e) => zooms.Add(e.Zoom);
            location = shortBar.GetLocation(shortMap.Width, shortMap.Height);
            shortMap.Click(location.Left + 15, location.Top + 100);
            Assert.Equal(new[] { 6, 5, 4 }, zooms);
        }

        [Fact]
        public void TheOrientationSpriteTurnsTheMap()
        {
            var map = new MouseMap();
            map.OrthoZoom = 10;
            map.AddSprite(new ChangeOrientationSprite(map, 10, 10, true, false));
            Bounds north = map.MapMode.Extent;
            var turns = new List<OrientationType>();
            var clicks = 0;
            map.OrientationChanged += (s, e) => turns.Add(e.Orientation);
            map.MapClick += (s, e) => clicks++;

            // The sprite is 75 wide at 10 from the right; its east cell is at (50, 25) inside it.
            map.Click(400 - 10 - 75 + 60, 10 + 35);
            Assert.Equal(OrientationType.East, map.Orientation);
            Assert.Equal(OrientationType.East, map.MapMode.Orientation);
            Assert.Equal(OrientationType.East, Assert.Single(turns));
            Assert.Equal(0, clicks);
            // Turned a quarter, the screen's width spans the world's height.
            Assert.Equal(north.Width * 300 / 400, map.MapMode.Extent.Width, 3);
            AssertScreenWorldBothWays(map.MapMode, 100, 50);

            // A corner of the sprite is no cell: the click goes to the map.
            map.Click(400 - 10 - 75 + 5, 10 + 5);
            Assert.Equal(OrientationType.East, map.Orientation);
            Assert.Equal(1, clicks);
        }

        [Fact]
        public void APressedDraggingToolKeepsTheMapStill()
        {
            var map = new MouseMap();
            var tool = new DraggingTool(map);
            map.AddMapButton(tool);
            tool.Pressed = true;
            Assert.Equal(Cursors.Cross, map.Cursor);
            Bounds start = map.MapMode.Extent;

            // With the tool pressed, the press reaches the tool once, no drag starts, and the left
            // edge stays put to 6 decimals.
            map.Drag(200, 150, 240, 180, () => Assert.False(map.IsDragging));
            Assert.Equal(1, tool.Downs);
            Assert.Equal(start.Left, map.MapMode.Extent.Left, 6);

            tool.Pressed = false;
            Assert.Equal(Cursors.Default, map.Cursor);
            // Once the tool is released, the same drag pans the map and moves the extent.
            map.Drag(200, 150, 240, 180, () => Assert.True(map.IsDragging));
            Assert.NotEqual(start.Left, map.MapMode.Extent.Left, 6);
        }
    }
}
