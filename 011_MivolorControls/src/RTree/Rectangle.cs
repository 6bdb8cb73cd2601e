using System;

namespace Mivolor.Controls.RTree
{
    /// <summary>
    /// Axis-aligned box of the spatial index, in three dimensions. Each pair of constructor
    /// arguments gives two opposite corners; their order does not matter.
    /// </summary>
    public class Rectangle
    {
        private readonly double[] _min = new double[3];
        private readonly double[] _max = new double[3];

        public Rectangle(double x1, double y1, double x2, double y2, double z1, double z2)
        {
            _min[0] = Math.Min(x1, x2);
            _max[0] = Math.Max(x1, x2);
            _min[1] = Math.Min(y1, y2);
            _max[1] = Math.Max(y1, y2);
            _min[2] = Math.Min(z1, z2);
            _max[2] = Math.Max(z1, z2);
        }

        /// <summary>
        /// True when both boxes share at least one point (touching edges count).
        /// </summary>
        public bool Intersects(Rectangle other)
        {
            for (int i = 0; i < 3; i++)
            {
                if (_max[i] < other._min[i] || _min[i] > other._max[i])
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// True when both boxes have the same corners.
        /// </summary>
        public bool SameAs(Rectangle other)
        {
            for (int i = 0; i < 3; i++)
            {
                if (_min[i] != other._min[i] || _max[i] != other._max[i])
                {
                    return false;
                }
            }
            return true;
        }
    }
}
