/*
 * Maps points to discrete-image coordinates through a coarse lookup grid instead of transforming
 * each point exactly. InitializeData lays out a grid over the image's expanded bounds and passes
 * its nodes to DiscreteImageInfo.TransformPointsToDiscreteImage. The same array is later read back
 * as image coordinates. TransformPointToDiscreteImage finds the cell holding a point and blends
 * the four corner nodes bilinearly, extrapolating linearly outside the grid. InitializeData must
 * run first, or the transform returns false.
 */
using System;

namespace Fentafen.Mivolor
{
    /// <summary>
    /// Fast transform of oblique point to nadir point.
    /// </summary>
    public class FastTransformPointsToDiscreteImage
    {
        /// <summary>
        /// The defaults of 10×10 match the default density of 100 and are overwritten by
        /// InitializeData.
        /// </summary>
        private int _columns = 10;
        private int _rows = 10;
        /// <summary>
        /// Number if points and thus number of malformed quadrangles
        /// </summary>
        private int _densityObliqueOverlay = 100;
        /// <summary>
        /// Interleaved x,y pairs in row-major order, with (rows+1)·(columns+1) nodes. Node (i, j)
        /// means column i, row j.
        /// </summary>
        private double[] _points;
        private double _boundsLeft;
        private double _boundsBottom;
        private double _cellSizeX;
        private double _cellSizeY;

        /// <summary>
        /// True only when TransformPointsToDiscreteImage returned 0; Ready does not check this.
        /// </summary>
        private bool _enabled;


        #region Properties

        /// <summary>
        /// Number of malformed quadrangles to use.
        /// </summary>
        /// <remarks>Default value is 100.</remarks>
        public int DensityObliqueOverlay
        {
            get { return _densityObliqueOverlay; }
        }

        /// <summary>
        /// Set the number of malformed quadrangles to use.
        /// </summary>
        /// <remarks>Must Range from 4 (2x2) to 400 (20x20). Default is 100.</remarks>
        /// <param name="value">Value to set. Must Range from 4 (2x2) to 400 (20x20). </param>
        public void SetDensityObliqueOverlay(int value)
        {
            // Values out of range are ignored without any error. A new value takes effect only at
            // the next call to the two-argument InitializeData.
            if (value < 4 || value > 400)
            {
                return;
            }

            _densityObliqueOverlay = value;
        }

        #endregion


        public void InitializeData(int columns, int rows, DiscreteImageInfo discreteImage, string projectionName)
        {
            // Cell sizes and the origin come from the expanded bounds, so the grid reaches past
            // the image edge. With 10 columns and 10 rows the array holds 11·11 nodes, or 242
            // doubles.
            Bounds expandedBounds = discreteImage.Bounds.GetExpandedBounds(20.0);
            _columns = columns;
            _rows = rows;
            _cellSizeX = expandedBounds.Width / _columns;
            _cellSizeY = expandedBounds.Height / _rows;
            _boundsLeft = expandedBounds.Left;
            _boundsBottom = expandedBounds.Bottom;

            _points = new double[2 * (_rows + 1) * (_columns + 1)];
            int nnn = 0;
            for (int j = 0; j <= _rows; j++)
            {
                for (int i = 0; i <= _columns; i++)
                {
                    _points[nnn++] = _boundsLeft + _cellSizeX * i;
                    _points[nnn++] = _boundsBottom + _cellSizeY * j;
                }
            }

            _enabled = discreteImage.TransformPointsToDiscreteImage(_points, projectionName, true) == 0 ? true : false;
        }


        public void InitializeData(DiscreteImageInfo obInfo, string projectionName)
        {
            // No if the data size is square, only since the above implementation didn't deal with rectangular data, and this function called that one.
            int xnxn = System.Convert.ToInt32(Math.Sqrt(_densityObliqueOverlay));
            InitializeData(xnxn, xnxn, obInfo, projectionName);
        }




        public bool Enabled
        {
            get { return _enabled; }
        }

        /// <summary>
        /// True once an array has been allocated, even if the transform call failed.
        /// </summary>
        public bool Ready
        {
            get
            {
                return (_points != null && _points.Length > 0);
            }
        }

        private double X(int i, int j)
        {
            // Row-major index: with 10 columns, node (3, 2) gives nn = 2·11 + 3 = 25, so x is at
            // 50 and y at 51.
            int nn = j * (_columns + 1) + i;
            return _points[2 * nn];
        }

        private double Y(int i, int j)
        {
            int nn = j * (_columns + 1) + i;
            return _points[2 * nn + 1];
        }


        /// <summary>
        /// Returns grid node (i, j). Outside 0..columns or 0..rows it extrapolates linearly, using
        /// the difference across the nearest edge cell. Corners extrapolate in j first, then in i.
        /// Indices 1, rows−1 and columns−1 are read, so the grid needs at least one cell in each
        /// direction.
        /// </summary>
        private XY GetPoint(int i, int j)
        {
            double x = 0;
            double y = 0;

            try
            {
                if (i < 0) //first column
                {
                    if (j < 0)
                    {
                        double x10 = X(1, 0) + j * (X(1, 1) - X(1, 0));
                        double x00 = X(0, 0) + j * (X(0, 1) - X(0, 0));

                        double y10 = Y(1, 0) + j * (Y(1, 1) - Y(1, 0));
                        double y00 = Y(0, 0) + j * (Y(0, 1) - Y(0, 0));

                        x = x00 + i * (x10 - x00);
                        y = y00 + i * (y10 - y00);
                    }
                    else if (j >= 0 && j <= _rows)
                    {
                        // i is negative here. For example, with i = -1 the result is X(0,j) −
                        // (X(1,j) − X(0,j)), one cell-width before the first column.
                        x = X(0, j) + i * (X(1, j) - X(0, j));
                        y = Y(0, j) + i * (Y(1, j) - Y(0, j));
                    }
                    else
                    {
                        double x1n = X(1, _rows) + (j - _rows) * (X(1, _rows) - X(1, _rows - 1));
                        double xn0 = X(0, _rows) + (j - _rows) * (X(0, _rows) - X(0, _rows - 1));

                        double y1n = Y(1, _rows) + (j - _rows) * (Y(1, _rows) - Y(1, _rows - 1));
                        double yn0 = Y(0, _rows) + (j - _rows) * (Y(0, _rows) - Y(0, _rows - 1));

                        x = xn0 + i * (x1n - xn0);
                        y = yn0 + i * (y1n - yn0);
                    }
                }
                else if (i >= 0 && i <= _columns) //middle column
                {
                    if (j < 0)
                    {
                        x = X(i, 0) + j * (X(i, 1) - X(i, 0));
                        y = Y(i, 0) + j * (Y(i, 1) - Y(i, 0));
                    }
                    else if (j >= 0 && j <= _rows)
                    {
                        x = X(i, j);
                        y = Y(i, j);
                    }
                    else
                    {
                        x = X(i, _rows) + (j - _rows) * (X(i, _rows) - X(i, _rows - 1));
                        y = Y(i, _rows) + (j - _rows) * (Y(i, _rows) - Y(i, _rows - 1));
                    }
                }
                else // last column
                {
                    if (j < 0)
                    {
                        double x_n10 = X(_columns - 1, 0) + j * (X(_columns - 1, 1) - X(_columns - 1, 0));
                        double xn00 = X(_columns, 0) + j * (X(_columns, 1) - X(_columns, 0));

                        double y_n10 = Y(_columns - 1, 0) + j * (Y(_columns - 1, 1) - Y(_columns - 1, 0));
                        double yn00 = Y(_columns, 0) + j * (Y(_columns, 1) - Y(_columns, 0));

                        x = xn00 + (i - _columns) * (xn00 - x_n10);
                        y = yn00 + (i - _columns) * (yn00 - y_n10);
                    }
                    else if (j >= 0 && j <= _rows)
                    {
                        // The offset past the last column (i − columns) scales the last cell's
                        // difference; for i = columns+1 the last step is added once more.
                        x = X(_columns, j) + (i - _columns) * (X(_columns, j) - X(_columns - 1, j));
                        y = Y(_columns, j) + (i - _columns) * (Y(_columns, j) - Y(_columns - 1, j));
                    }
                    else
                    {
                        double x_n_n = X(_columns - 1, _rows) + (j - _rows) * (X(_columns - 1, _rows) - X(_columns - 1, _rows - 1));
                        double xnn = X(_columns, _rows) + (j - _rows) * (X(_columns, _rows) - X(_columns, _rows - 1));

                        double y_n_n = Y(_columns - 1, _rows) + (j - _rows) * (Y(_columns - 1, _rows) - Y(_columns - 1, _rows - 1));
                        double ynn = Y(_columns, _rows) + (j - _rows) * (Y(_columns, _rows) - Y(_columns, _rows - 1));

                        x = xnn + (i - _columns) * (xnn - x_n_n);
                        y = ynn + (i - _columns) * (ynn - y_n_n);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return new XY(x, y);

        }


        /// <summary>
        /// Writes the interpolated result into point.ObliqueX and ObliqueY and returns true. It
        /// returns false, leaving the point untouched, when no grid exists or the result falls
        /// outside ±2e6.
        /// </summary>
        public bool TransformPointToDiscreteImage(Fentafen.Mivolor.Geometries.Point point)
        {
            if (_points == null || _points.Length == 0)
                return false;

            try
            {
                double X = point.X;
                double Y = point.Y;


                // Despite the names, longitude is the fractional column and latitude the
                // fractional row. For example, with left 0, cell width 10 and X = 35, it gives
                // 3.5, so column 3 with weight 0.5.
                double longitude = (X - _boundsLeft) / _cellSizeX;
                double latitude = (Y - _boundsBottom) / _cellSizeY;

                int j = (int)System.Math.Floor(longitude); //column
                int i = (int)System.Math.Floor(latitude); //row
                int j1 = j + 1;
                int i1 = i + 1;

                // GetPoint takes the column first, so the arguments are (column, row); neighbours
                // can lie outside the grid and are then extrapolated.
                XY point00 = GetPoint(j, i);
                XY point01 = GetPoint(j, i1);
                XY point10 = GetPoint(j1, i);
                XY point11 = GetPoint(j1, i1);

                double tLat = longitude - j;
                double tLon = latitude - i;

                // Bilinear blend: the four weights always add up to 1, and at tLat = tLon = 0 the
                // result is point00 exactly.
                double oiX = (1 - tLat) * (1 - tLon) * point00.X + (1 - tLat) * tLon * point01.X + tLat * (1 - tLon) * point10.X + tLat * tLon * point11.X;
                double oiY = (1 - tLat) * (1 - tLon) * point00.Y + (1 - tLat) * tLon * point01.Y + tLat * (1 - tLon) * point10.Y + tLat * tLon * point11.Y;

                if (oiX < -2e6 || oiY < -2e6 || oiX > 2e6 || oiY > 2e6)
                    return false;

                // Convert.ToInt32 rounds to the nearest value, and a .5 tie goes to the even
                // number.
                point.ObliqueX = System.Convert.ToInt32(oiX);
                point.ObliqueY = System.Convert.ToInt32(oiY);

                return true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

    }
}
