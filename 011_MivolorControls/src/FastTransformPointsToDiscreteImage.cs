/*
 * Approximates a point transform by running it once on a regular grid of sample points and
 * interpolating between the samples. InitializeData lays (columns+1)x(rows+1) nodes over the image
 * bounds grown by GetExpandedBounds(20) and passes them to the image's
 * TransformPointsToDiscreteImage. It records whether that call returned 0.
 * TransformPointToDiscreteImage finds the cell a point falls in and fetches the four corner nodes
 * through GetPoint, which extrapolates linearly past the grid edges. It blends them bilinearly
 * into ObliqueX and ObliqueY, and until InitializeData has run no point is transformed.
 */
using System;

namespace Mivolor.Controls
{
    public class FastTransformPointsToDiscreteImage
    {
        double[] _points;
        Int32 _columns = 10;
        Int32 _rows = 10;
        /// <summary>
        /// This is the target node count; the two-argument InitializeData overload takes its square
        /// root as the grid size.
        /// </summary>
        Int32 _densityObliqueOverlay = 100;

        public FastTransformPointsToDiscreteImage()
        {
        }

        public Int32 DensityObliqueOverlay
        {
            get { return _densityObliqueOverlay; }
        }

        public void SetDensityObliqueOverlay(Int32 value)
        {
            // Values outside 4..400 are ignored without error, which keeps the derived grid size
            // between 2 and 20.
            if (value < 4)
                return;

            if (value > 400)
                return;

            _densityObliqueOverlay = value;
        }

        double _boundsLeft;
        double _boundsBottom;
        double _cellSizeX;
        double _cellSizeY;
        bool _enabled;
        public void InitializeData(Int32 columns, Int32 rows, DiscreteImageInfo discreteImage, string projectionName)
        {
            Bounds bounds = discreteImage.Bounds.GetExpandedBounds(20);
            _columns = columns;
            _rows = rows;
            _cellSizeX = bounds.Width / _columns;
            _cellSizeY = bounds.Height / _rows;

            _boundsLeft = bounds.Left;
            _boundsBottom = bounds.Bottom;

            // Nodes are stored row by row as interleaved X,Y pairs, and X and Y later read the
            // grid back from this same array.
            _points = new double[(_rows + 1) * (_columns + 1) * 2];
            int counter = 0;
            for (int j = 0; j <= _rows; j++)
            {
                for (int i = 0; i <= _columns; i++)
                {
                    _points[counter++] = _boundsLeft + _cellSizeX * i;
                    _points[counter++] = _boundsBottom + _cellSizeY * j;
                }
            }

            // Enabled reflects only the transform's return code, whereas Ready already holds once
            // _points is filled, and TransformPointToDiscreteImage checks the same condition as
            // Ready, not Enabled.
            _enabled = discreteImage.TransformPointsToDiscreteImage(_points, projectionName, true) == 0;
        }

        public void InitializeData(DiscreteImageInfo obInfo, string projectionName)
        {
            // Convert.ToInt32 rounds the root to the nearest integer: the default 100 gives a
            // 10x10 grid, and 50 gives 7.07 and so a 7x7 grid.
            Int32 gridSize = System.Convert.ToInt32(System.Math.Sqrt(DensityObliqueOverlay));
            this.InitializeData(gridSize, gridSize, obInfo, projectionName);
        }

        public bool Enabled
        {
            get { return _enabled; }
        }

        public bool Ready
        {
            get { return _points != null && _points.Length > 0 ? true : false; }
        }

        public bool TransformPointToDiscreteImage(Geometries.Point point)
        {
            if (_points == null || _points.Length == 0)
                return false;

            // gx and gy are fractional cell coordinates. With left 0, cell width 10 and X 35, gx
            // is 3.5, so i is 3 and the point lies halfway between columns 3 and 4.
            double gx = (point.X - _boundsLeft) / _cellSizeX;
            double gy = (point.Y - _boundsBottom) / _cellSizeY;
            int i = (int)System.Math.Floor(gx);
            int j = (int)System.Math.Floor(gy);
            int i1 = i + 1;
            int j1 = j + 1;

            XY p00 = GetPoint(i, j);
            XY p01 = GetPoint(i, j1);
            XY p10 = GetPoint(i1, j);
            XY p11 = GetPoint(i1, j1);

            // val1 and val2 are the offsets inside the cell, from 0 to below 1, and they weight
            // the four corners bilinearly; at 0,0 the result is exactly p00.
            double val1 = gx - i;
            double val2 = gy - j;
            double pX = (1 - val1) * (1 - val2) * p00.X + (1 - val1) * val2 * p01.X + val1 * (1 - val2) * p10.X + val1 * val2 * p11.X;
            double pY = (1 - val1) * (1 - val2) * p00.Y + (1 - val1) * val2 * p01.Y + val1 * (1 - val2) * p10.Y + val1 * val2 * p11.Y;

            // Results beyond plus or minus 2,000,000 are rejected and leave the point's oblique
            // coordinates untouched, and the limit also keeps the Int32 conversion in range.
            if (pX < -2000000 || pY < -2000000 || pX > 2000000 || pY > 2000000)
                return false;

            point.ObliqueX = Convert.ToInt32(pX);
            point.ObliqueY = Convert.ToInt32(pY);

            return true;
        }

        /// <summary>
        /// Returns node (i, j) inside 0..columns and 0..rows; outside that range it continues the
        /// edge cell's slope linearly. With i = -1 and j inside, the result is X(0,j) minus the
        /// step X(1,j)-X(0,j). Corners first extrapolate along j for the two edge columns, then
        /// along i. At least one row and one column are needed, which the 4..400 range ensures for
        /// the short overload.
        /// </summary>
        private XY GetPoint(Int32 i, Int32 j)
        {
            if (i < 0)
            {
                if (j < 0)
                {
                    var pX1 = X(1, 0) + j * (X(1, 1) - X(1, 0));
                    var pX0 = X(0, 0) + j * (X(0, 1) - X(0, 0));
                    var pY1 = Y(1, 0) + j * (Y(1, 1) - Y(1, 0));
                    var pY0 = Y(0, 0) + j * (Y(0, 1) - Y(0, 0));
                    return new XY(pX0 + i * (pX1 - pX0), pY0 + i * (pY1 - pY0));
                }
                if (j >= 0 && j <= _rows)
                    return new XY(X(0, j) + i * (X(1, j) - X(0, j)), Y(0, j) + i * (Y(1, j) - Y(0, j)));
                    
                var qX1 = X(1, _rows) + (j - _rows) * (X(1, _rows) - X(1, _rows - 1));
                var qX0 = X(0, _rows) + (j - _rows) * (X(0, _rows) - X(0, _rows - 1));
                var qY1 = Y(1, _rows) + (j - _rows) * (Y(1, _rows) - Y(1, _rows - 1));
                var qY0 = Y(0, _rows) + (j - _rows) * (Y(0, _rows) - Y(0, _rows - 1));
                return new XY(qX0 + i * (qX1 - qX0), qY0 + i * (qY1 - qY0));
            }

            if (i >= 0 && i <= _columns)
            {
                if (j < 0)
                    return new XY(X(i, 0) + j * (X(i, 1) - X(i, 0)), Y(i, 0) + j * (Y(i, 1) - Y(i, 0)));
                if (j >= 0 && j <= _rows)
                    return new XY(X(i, j), Y(i, j));
                return new XY(X(i, _rows) + (j - _rows) * (X(i, _rows) - X(i, _rows - 1)), Y(i, _rows) + (j - _rows) * (Y(i, _rows) - Y(i, _rows - 1)));
            }

            if (j < 0)
            {
                var pX1 = X(_columns - 1, 0) + j * (X(_columns - 1, 1) - X(_columns - 1, 0));
                var pX0 = X(_columns, 0) + j * (X(_columns, 1) - X(_columns, 0));
                var pY1 = Y(_columns - 1, 0) + j * (Y(_columns - 1, 1) - Y(_columns - 1, 0));
                var pY0 = Y(_columns, 0) + j * (Y(_columns, 1) - Y(_columns, 0));
                return new XY(pX0 + (i - _columns) * (pX0 - pX1), pY0 + (i - _columns) * (pY0 - pY1));
            }

            if (j >= 0 && j <= _rows)
                return new XY(X(_columns, j) + (i - _columns) * (X(_columns, j) - X(_columns - 1, j)), Y(_columns, j) + (i - _columns) * (Y(_columns, j) - Y(_columns - 1, j)));

            var qX11 = X(_columns - 1, _rows) + (j - _rows) * (X(_columns - 1, _rows) - X(_columns - 1, _rows - 1));
            var qX00 = X(_columns, _rows) + (j - _rows) * (X(_columns, _rows) - X(_columns, _rows - 1));
            var qY11 = Y(_columns - 1, _rows) + (j - _rows) * (Y(_columns - 1, _rows) - Y(_columns - 1, _rows - 1));
            var qY00 = Y(_columns, _rows) + (j - _rows) * (Y(_columns, _rows) - Y(_columns, _rows - 1));
            return new XY(qX00 + (i - _columns) * (qX00 - qX11), qY00 + (i - _columns) * (qY00 - qY11));
        }

        private double X(int i, int j)
        {
            // Row-major index: with 10 columns, node (3, 2) is index 2*11+3 = 25, so its X sits at
            // _points[50] and its Y at _points[51].
            int index = j * (_columns + 1) + i;
            return _points[2 * index];
        }

        private double Y(int i, int j)
        {
            int index = j * (_columns + 1) + i;
            return _points[2 * index + 1];
        }
    }
}
