using System;
using System.Collections.Generic;
using System.Drawing;

namespace Mivolor.Controls
{
    /// <summary>
    /// The 256 pixel tiles of one zoom that cover the view, and where each is drawn. Positions are
    /// in the layer's drawing units: the layer scales them by the view scale and adds its
    /// orientation offset (-256, or the view size + 256 on the rotated sides), so the position of
    /// a tile is worked out backwards from where its rotated top-left corner must land on screen.
    /// </summary>
    public class TileGrid
    {
        private const int TILE_SIZE = 256;

        private readonly OrientationType _orientation;
        private readonly int _zoom;
        private readonly XY _pixelPoint;
        private readonly Size _gridSize;
        private readonly float _scale;
        private readonly Size _screenSize;
        /// <summary>
        /// The view size as the unrotated grid sees it: East and West views see the grid turned a
        /// quarter, so its visible width is the view height.
        /// </summary>
        private readonly Size _unrotatedSize;
        private readonly List<TileID> _tiles = new List<TileID>();
        private readonly TileID _centerTile;

        /// <param name="orientation">View orientation; the mosaic is drawn rotated to it</param>
        /// <param name="zoom">Zoom of the tiles</param>
        /// <param name="pixelPoint">Pixel of the whole grid at the view centre</param>
        /// <param name="gridSize">Size in pixels of the whole grid (map or image)</param>
        /// <param name="scale">View scale</param>
        /// <param name="screenSize">View size</param>
        /// <param name="printingScaleFactor">Factor of a print bitmap over the view</param>
        public TileGrid(OrientationType orientation, int zoom, XY pixelPoint, Size gridSize, float scale, Size screenSize, float printingScaleFactor)
        {
            _orientation = orientation;
            _zoom = zoom;
            _pixelPoint = pixelPoint;
            _gridSize = gridSize;
            _scale = scale * printingScaleFactor;
            _screenSize = new Size((int)(screenSize.Width * printingScaleFactor), (int)(screenSize.Height * printingScaleFactor));

            _unrotatedSize = IsQuarterTurn ? new Size(_screenSize.Height, _screenSize.Width) : _screenSize;
            double halfWidth = _unrotatedSize.Width / 2.0 / _scale, halfHeight = _unrotatedSize.Height / 2.0 / _scale;
            int minX = Math.Max(0, (int)Math.Floor((pixelPoint.X - halfWidth) / TILE_SIZE));
            int maxX = Math.Min((gridSize.Width - 1) / TILE_SIZE, (int)Math.Floor((pixelPoint.X + halfWidth) / TILE_SIZE));
            int minY = Math.Max(0, (int)Math.Floor((pixelPoint.Y - halfHeight) / TILE_SIZE));
            int maxY = Math.Min((gridSize.Height - 1) / TILE_SIZE, (int)Math.Floor((pixelPoint.Y + halfHeight) / TILE_SIZE));
            int centerX = (int)Math.Floor(pixelPoint.X / TILE_SIZE), centerY = (int)Math.Floor(pixelPoint.Y / TILE_SIZE);
            _centerTile = new TileID(centerX, centerY, zoom);

            // Spiral order: rings of growing distance from the centre tile.
            int rings = Math.Max(Math.Max(Math.Abs(centerX - minX), Math.Abs(maxX - centerX)), Math.Max(Math.Abs(centerY - minY), Math.Abs(maxY - centerY)));
            for (int ring = 0; ring <= rings; ring++)
                for (int y = centerY - ring; y <= centerY + ring; y++)
                    for (int x = centerX - ring; x <= centerX + ring; x++)
                        if ((Math.Abs(x - centerX) == ring || Math.Abs(y - centerY) == ring)
                            && x >= minX && x <= maxX && y >= minY && y <= maxY)
                            _tiles.Add(new TileID(x, y, zoom));
        }

        private bool IsQuarterTurn
        {
            get { return _orientation == OrientationType.East || _orientation == OrientationType.West; }
        }

        /// <summary>
        /// The tiles that cover the view, the centre tile first.
        /// </summary>
        public IEnumerable<TileID> TileSpiralLoad
        {
            get { return _tiles; }
        }

        /// <summary>
        /// The tile under the view centre.
        /// </summary>
        public TileID CenterTile
        {
            get { return _centerTile; }
        }

        /// <summary>
        /// Where the (rotated) tile is drawn, before the layer's offset and scale.
        /// </summary>
        public RectangleF GetDrawingPosition(TileID tileID)
        {
            float size = TILE_SIZE * _scale;
            // Top-left corner of the tile on the unrotated screen.
            float ux = (float)((tileID.X * TILE_SIZE - _pixelPoint.X) * _scale + _unrotatedSize.Width / 2.0);
            float uy = (float)((tileID.Y * TILE_SIZE - _pixelPoint.Y) * _scale + _unrotatedSize.Height / 2.0);
            int w = _screenSize.Width, h = _screenSize.Height;
            float sx, sy, offsetX = -TILE_SIZE, offsetY = -TILE_SIZE;
            switch (_orientation)
            {
                case OrientationType.South:
                    sx = w - ux - size; sy = h - uy - size;
                    offsetX = w + TILE_SIZE; offsetY = h + TILE_SIZE;
                    break;
                case OrientationType.East:
                    sx = uy; sy = h - ux - size;
                    offsetY = h + TILE_SIZE;
                    break;
                case OrientationType.West:
                    sx = w - uy - size; sy = ux;
                    offsetX = w + TILE_SIZE;
                    break;
                default:
                    sx = ux; sy = uy;
                    break;
            }
            return new RectangleF(sx / _scale - offsetX, sy / _scale - offsetY, TILE_SIZE, TILE_SIZE);
        }
    }
}
