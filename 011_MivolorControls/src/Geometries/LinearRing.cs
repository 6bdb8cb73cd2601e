/*
 * Represents a closed ring of points and measures it. The constructor closes the ring by appending
 * a copy of the first vertex, and Area gives the planar area in the vertices' own units.
 * MercatorArea converts the vertices from spherical Mercator into one UTM projection chosen from
 * the first vertex before measuring. IsCCW reports the winding direction, and Project returns a
 * projected copy as a new ring, which is closed again by the same constructor.
 */
using System.Collections.Generic;
using System.IO.Ports;
using System;
using System.Windows.Forms;
using System.Drawing;
using System.Security.Cryptography;
using Mivolor.Controls.Geometries;
using Mivolor.Controls.Projections;

namespace Mivolor.Controls.Geometries
{
    public class LinearRing : LineString
    {
        public LinearRing(List<Point> vertices)
            : base(vertices)
        {
            // An empty list stays empty; otherwise the ring ends on a point equal to its start,
            // and that point also carries the first vertex's oblique coordinates.
            if (Vertices.Count > 0)
            {
                //close the ring if the first and last point have different coordinates
                if (!Vertices[Vertices.Count - 1].Equals(Vertices[0]))
                {
                    Point point = new Point(Vertices[0].X, Vertices[0].Y);
                    point.ObliqueX = Vertices[0].ObliqueX;
                    point.ObliqueY = Vertices[0].ObliqueY;
                    Vertices.Add(point);
                }
            }
        }

        public LinearRing()
            : base(new List<Point>())
        {
        }

        /// <summary>
        /// Calculates the area of the polygon in coordinate units
        /// </summary>
        public double Area
        {
            get
            {
                if (Vertices.Count < 3)
                {
                    return 0;
                }

                double a = 0.0;

                double x0 = Vertices[0].X;
                double y0 = Vertices[0].Y;

                // Sums the doubled signed areas of triangles fanned out from vertex 0. For the
                // closed unit square (0,0),(1,0),(1,1),(0,1),(0,0), the passes i = 1, 2, 3 add 1,
                // 1 and 0, so a = 2 and the result is 1; the closing vertex only forms a
                // degenerate triangle, so an open ring gives the same result.
                for (int i = 1; i < Vertices.Count - 1; i++)
                {
                    double x1 = Vertices[i].X;
                    double y1 = Vertices[i].Y;
                    double x2 = Vertices[i + 1].X;
                    double y2 = Vertices[i + 1].Y;
                    a += x0 * y1 - y0 * x1 + y0 * x2 - x0 * y2 + x1 * y2 - x2 * y1;
                }
                return Math.Abs((-a) / 2.0);
            }
        }

        /// <summary>
        /// Calculates the area of the polygon in square meters
        /// </summary>
        public double MercatorArea
        {
            get
            {
                if (Vertices.Count < 3)
                {
                    return 0;
                }

                double a = 0.0;

                bool closePolygon = false;

                // The edge loop below needs the closing edge, so an open ring is closed for the
                // duration of this getter and the extra point is removed again after the loop.
                if (!Vertices[0].Equals(Vertices[Vertices.Count - 1]))
                {
                    Vertices.Add(new Point(Vertices[0]));
                    closePolygon = true;
                }

                XY firstPoint = new XY(Vertices[0].X, Vertices[0].Y);
                XY firstPointLatLon = ProjectionOsr.SphericalMercator.ToLatLon(firstPoint);
                // One UTM projection, picked from the first vertex's converted coordinates, is
                // used for every vertex so all edges are measured in the same metric plane.
                ProjectionOsr prj = ProjectionOsr.UTM(firstPointLatLon.X, firstPointLatLon.Y);
                for (int i = 0; i < Vertices.Count - 1; i++)
                {
                    XY pointA = new XY(Vertices[i].X, Vertices[i].Y);
                    XY pointB= new XY(Vertices[i + 1].X, Vertices[i + 1].Y);
                    XY xyA = ProjectionOsr.SphericalMercator.To(prj, pointA);
                    XY xyB = ProjectionOsr.SphericalMercator.To(prj, pointB);
                    if (xyA.X != xyB.X || xyA.Y != xyB.Y)
                    {
                        // Shoelace term per edge. For the unit square above, the four edges give
                        // 0, -2, 0 and 0, so a = -2 and the result is 1; an edge whose projected
                        // ends coincide would add nothing anyway.
                        a += (xyA.X + xyB.X) * (xyA.Y - xyB.Y);
                    }
                }

                if (closePolygon)
                {
                    Vertices.RemoveAt(Vertices.Count - 1);
                }

                return Math.Abs((a / 2.0));
                
            }
        }

        /// <summary>
        /// Decides the orientation from the turn at the vertex with the largest Y, using the sign
        /// of the cross product of its two neighbours. The ring must be closed, so fewer than four
        /// vertices (a closed triangle) returns false.
        /// </summary>
        public bool IsCCW()
        {
            int nVertices = Vertices.Count;
            // Ref: http://www.faqs.org/faqs/graphics/algorithms-faq/ Subject 2.07

            if (nVertices < 4)
            {
                return false;
            }

            // find bottom-most point

            int iBottom = 0;
            Point ptBottom = Vertices[0];
            Point ptP;
            {
                for (int i = 1; i < nVertices; i++)
                {
                    ptP = Vertices[i];
                    // The strict comparison keeps the first of tied vertices, so the closing
                    // duplicate of vertex 0 is never chosen over vertex 0 itself.
                    if (ptP.Y > ptBottom.Y)
                    {
                        ptBottom = ptP;
                        iBottom = i;
                    }
                }
            }

            // get iPrev and iNext points

            int iPrev = iBottom - 1;
            if (iPrev < 0)
            {
                // The last vertex repeats the first, so the neighbour before vertex 0 is the one
                // before the closing duplicate; likewise the neighbour after the last index is
                // vertex 1.
                iPrev = nVertices - 2;
            }

            int iNext = iBottom + 1;
            if (iNext >= nVertices)
            {
                iNext = 1;
            }

            Point ptPrev = Vertices[iPrev];
            Point ptNext = Vertices[iNext];

            // ccw: bottom point is acute

            double v1x = ptPrev.X - ptBottom.X;
            double v1y = ptPrev.Y - ptBottom.Y;
            double v2x = ptNext.X - ptBottom.X;
            double v2y = ptNext.Y - ptBottom.Y;
            // Example: for the closed square (0,0),(1,0),(1,1),(0,1),(0,0), the chosen vertex is
            // (1,1) at index 2, with prev (1,0) and next (0,1). Then v1 = (0,-1), v2 = (-1,0) and
            // z = 1, so the method returns true.
            double z = v2x * v1y - v2y * v1x;

            // Special case: the two segments at the bottom point form
            // a straight angle; decide by comparing iPrev and iNext.

            if (z == 0.0)
            {
                bool bCCW = ptPrev.X > ptNext.X;
                return bCCW;
            }

            return (z > 0.0);
        }

        public override Geometry Project(ProjectionConverter prjConverter)
        {
            List<Point> vertices = new List<Point>();
            for (int i = 0; i < Vertices.Count; i++)
            {
                // Each vertex is projected on its own; the new ring's constructor appends a
                // closing point if the projected ends differ.
                vertices.Add((Point)Vertices[i].Project(prjConverter));
            }
            return new LinearRing(vertices);
        }
    }
}
