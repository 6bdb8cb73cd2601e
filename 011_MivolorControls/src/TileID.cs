using System;

namespace Mivolor.Controls
{
    /// <summary>
    /// Immutable class implementing a tile ID as a value. Defines all the string codings used for a tile.
    /// </summary>   
    public class TileID : IEquatable<TileID>, IComparable<TileID>
    {
        private readonly int _x;
        private readonly int _y;
        private readonly int _zoom;

        /// <summary>
        /// Creates a TileID from a quadkey. Parsing stops at the first character that is not a quadkey digit.
        /// </summary>
        /// <param name="mosaicQuadTreeKey">The quadkey</param>
        public TileID(string mosaicQuadTreeKey)
        {
            // Zoom is the key length, one digit per level. Example: "213" gives x=3, y=5, zoom 3.
            _zoom = mosaicQuadTreeKey.Length;
            _x = 0;
            _y = 0;
            // The last digit is the least significant bit, and mask doubles moving left. Digit bit
            // 1 sets an x bit and digit bit 2 sets a y bit.
            for (int i = _zoom - 1, mask = 1; i >= 0; mask <<= 1, i--)
            {
                switch (mosaicQuadTreeKey[i])
                {
                    case '0':
                        break;
                    case '1':
                        _x += mask;
                        break;
                    case '2':
                        _y += mask;
                        break;
                    case '3':
                        _x += mask;
                        _y += mask;
                        break;
                    default:
                        return;
                }
            }
        }

        /// <summary>
        /// Creates a tile from x (col), y (row) and zoom
        /// </summary>
        /// <param name="x">x col</param>
        /// <param name="y">y row</param>
        /// <param name="zoom">level</param>
        public TileID(int x, int y, int zoom)
        {
            _x = x;
            _y = y;
            _zoom = zoom;
        }
       
        public int X { get { return _x; } }
        public int Y { get { return _y; } }
        public int Zoom { get { return _zoom; } }

        /// <summary>
        /// Quadkeys are described at: http://msdn.microsoft.com/en-us/library/bb259689.aspx
        /// </summary>
        public string MosaicQuadTreeKey
        {
            get
            {
                var quad = "";
                // Most significant bit first, the inverse of the string constructor: x=3, y=5,
                // zoom 3 gives "213".
                for (var i = _zoom; i > 0; i--)
                {
                    int mask = 1 << (i - 1);
                    int cell = 0;
                    if ((_x & mask) != 0)
                        cell++;
                    if ((_y & mask) != 0)
                        cell += 2;
                    quad += cell;
                }
                return quad;
            }
        }

        public TileID GetParentQuadTreeKey()
        {
            // Halving drops the lowest bit of x and y, so the parent's quadkey is this key without
            // its last digit.
            return new TileID((_x / 2), (_y / 2), _zoom - 1);
        }

        public int WhichChild()
        {
            // The result, 0 to 3, equals the last quadkey digit. GetChild with this value on the
            // parent returns this tile.
            int child = 0;
            if ((_x & 1) != 0)
                child++;
            if ((_y & 1) != 0)
                child += 2;
            return child;
        }

        public TileID GetChild(int child)
        {
            int newX = 2 * _x;
            int newY = 2 * _y;
            if ((child & 1) != 0)
                newX += 1;
            if (child >= 2)
                newY += 1;
            return new TileID(newX, newY, _zoom + 1);
        }

        public Bounds Bounds
        {
            get { return null; }
        }

        public bool Equals(TileID other)
        {
            return _x == other._x && _y == other._y && _zoom == other._zoom;
        }

        public int CompareTo(TileID other)
        {
            // Ordered by x, then y, then zoom. The result is 0 exactly when Equals is true.
            if (_x != other._x)
                return _x - other._x;
            if (_y != other._y)
                return _y - other._y;
            if (_zoom != other._zoom)
                return _zoom - other._zoom;
            return 0;
        }
    }
}
