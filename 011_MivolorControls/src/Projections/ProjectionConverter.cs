/*
 * Converts coordinates between two spatial references using GDAL OSR coordinate transformations.
 * The Proj4-based constructor also recognises OSGB 1936 transverse Mercator sources. For those it
 * prepares a two-step chain through WGS84 latitude/longitude into EPSG:3785, which
 * convert(double[]) uses instead of the direct transform. Single points go through
 * convert(double[]), which chooses the OSGB chain, the direct transform or the Monte Mario chain
 * according to the flags; point lists always go through the direct transform as one batch. Dispose
 * releases native handles, and the two test methods only print sample conversions to the console.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OSGeo.OSR;
using Mivolor.Controls.Geometries;

namespace Mivolor.Controls.Projections
{
    #region ProjectionConverter Class
    /// <summary>
    /// ProjectionConverter
    /// </summary>
    public class ProjectionConverter
    {
        #region Attributes

        /// <summary>
        /// Source and target references, owned by this instance and released in Dispose.
        /// </summary>
        public SpatialReference srcSrid;
        public SpatialReference tgtSrid;

        /// <summary>
        /// Direct source-to-target transform, built by both constructors and used whenever neither
        /// special path applies.
        /// </summary>
        public CoordinateTransformation cTransform;
        /// <summary>
        /// Set only by the Proj4 constructor, when the source is detected as OSGB 1936 transverse
        /// Mercator.
        /// </summary>
        public bool isOSGBProj;
        /// <summary>
        /// OSGB grid to WGS84 latitude/longitude; the first step of convertOSGB.
        /// </summary>
        CoordinateTransformation osgbTogeoTransform;
        /// <summary>
        /// EPSG:4326 to EPSG:3785; the last step of both convertOSGB and convertMonteMarioItaly.
        /// </summary>
        CoordinateTransformation wgs84ToMsTransform;

        CoordinateTransformation monteMarioZone1Transform;
        CoordinateTransformation monteMarioZone2Transform;

        CoordinateTransformation roma40ToGeoTransform;

        #region boga
        public bool is3003;//gauss bogammann
        public bool is3004;//gauss bogamman

        private static object lockObject = new object();

        #endregion
        #endregion

        #region Constructor

        /// <summary>
        /// ProjectionConverter
        /// </summary>
        /// <param name="_srcSrid"></param>
        /// <param name="_tgtSrid"></param>
        public ProjectionConverter(SpatialReference _srcSrid, SpatialReference _tgtSrid)
        {
            // Takes ownership of the given references, which Dispose releases.
            srcSrid = _srcSrid;
            tgtSrid = _tgtSrid;
            cTransform = new CoordinateTransformation(srcSrid, tgtSrid);
        }

        public ProjectionConverter(ProjectionOsr _srcProj, ProjectionOsr _tgtProj)
        {
            // Both references are built from the Proj4 strings of the given projections.
            srcSrid = new SpatialReference("");
            srcSrid.ImportFromProj4(_srcProj.Proj4);

            tgtSrid = new SpatialReference("");
            tgtSrid.ImportFromProj4(_tgtProj.Proj4);

            // The DATUM and PROJECTION attribute values drive the OSGB detection below.
            string datum = srcSrid.GetAttrValue("DATUM", 0);
            string proj = srcSrid.GetAttrValue("PROJECTION", 0);

            int sridSrc = _srcProj.EPSG;
            int sridTgt = _tgtProj.EPSG;

            // OSGB is detected when the projection name contains both TRANSVERSE and MERCATOR
            // (case-insensitive) and either the datum or the human-readable name contains both
            // OSGB and 1936 (case-sensitive).
            if ((datum.IndexOf("OSGB") > -1 && datum.IndexOf("1936") > -1 && proj.ToUpper().IndexOf("TRANSVERSE") > -1 && proj.ToUpper().IndexOf("MERCATOR") > -1)
                || (_srcProj.HumanName.IndexOf("OSGB") > -1 && _srcProj.HumanName.IndexOf("1936") > -1 && proj.ToUpper().IndexOf("TRANSVERSE") > -1 && proj.ToUpper().IndexOf("MERCATOR") > -1))
            {
                {
                    // Sets the process-wide working directory to the assembly's folder, because
                    // the grid shift file in the Proj4 string below is given as a relative ./
                    // path. Uri.LocalPath turns the URI-form CodeBase directory into a plain path.
                    string exeDir;
                    string codeBase = System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase;
                    exeDir = System.IO.Path.GetDirectoryName(codeBase);
                    Uri exeUri = new Uri(exeDir);
                    System.Environment.CurrentDirectory = exeUri.LocalPath;
                }
                SpatialReference osgbSRS = new SpatialReference("");
                osgbSRS.ImportFromProj4("+proj=tmerc +lat_0=49 +lon_0=-2 +k=0.9996012717 +x_0=400000 +y_0=-100000 +ellps=airy +towgs84=446.448,-125.157,542.060,0.1502,0.2470,0.8421,-20.4894 +nadgrids=./OSTN02_NTv2.gsb +units=m +no_defs");

                SpatialReference geoSRS = new SpatialReference("");
                geoSRS.ImportFromProj4("+proj=latlong +ellps=WGS84 +towgs84=0,0,0 +nodefs");

                // A separate EPSG:4326 reference serves as the source of the second step, whose
                // target EPSG:3785 is a spherical Mercator in metres.
                SpatialReference wsg84SRS = new SpatialReference("");
                wsg84SRS.ImportFromEPSG(4326);

                SpatialReference msSRS = new SpatialReference("");
                msSRS.ImportFromEPSG(3785);

                osgbTogeoTransform = new CoordinateTransformation(osgbSRS, geoSRS);
                wgs84ToMsTransform = new CoordinateTransformation(wsg84SRS, msSRS);

                // In this case convert(double[]) returns EPSG:3785 coordinates whatever target
                // projection was passed in.
                isOSGBProj = true;
            }
            // The direct transform is built in every case, so the list overload also works for
            // OSGB sources, without the grid chain.
            cTransform = new CoordinateTransformation(srcSrid, tgtSrid);
        }
        #endregion


        #region Public methods
        /// <summary>
        /// Converts a coordinate array with the given source and target projections
        /// </summary>
        /// <param name="coordinate"></param>
        /// <returns></returns>
        public double[] convert(double[] coordinate)
        {
            // Results always have three elements (x, y, z); any z in the input is ignored and 0 is
            // used instead.
            double[] retArray = new double[3];
            if (coordinate == null)
            {
                return null;
            }
            // Path order: the OSGB chain first, then the direct transform unless is3003 or is3004
            // is set, then the Monte Mario chain.
            if (isOSGBProj)
            {
                retArray = convertOSGB(coordinate);
            }
            else if (!is3003 && !is3004)
            {
                cTransform.TransformPoint(retArray, coordinate[0], coordinate[1], 0);
            }
            else
            {
                retArray = convertMonteMarioItaly(coordinate);
            }

            return retArray;
        }

        /// <summary>
        /// Transforms the list in place as one batch through cTransform only, ignoring the OSGB and
        /// Monte Mario flags. Each entry is replaced by a new Point built from the transformed x
        /// and y, and z is dropped.
        /// </summary>
        public void convert(List<Point> vertices)
        {
            double[] x = new double[vertices.Count];
            double[] y = new double[vertices.Count];
            double[] z = new double[vertices.Count];

            for (int iCount = 0; iCount < vertices.Count; iCount++)
            {
                x[iCount] = vertices[iCount].X;
                y[iCount] = vertices[iCount].Y;
                z[iCount] = 0;
            }
            // TransformPoints overwrites the x, y and z arrays with the results.
            cTransform.TransformPoints(vertices.Count, x, y, z);

            for (int iCount = 0; iCount < vertices.Count; iCount++)
            {
                vertices[iCount] = new Point(x[iCount], y[iCount]);
            }
        }

        public double[] convertOSGB(double[] coordinate)
        {
            double[] retArray = new double[3];
            double[] geoArray = new double[3];
            if (coordinate == null)
            {
                return null;
            }
            // Two steps: grid coordinates to WGS84 latitude/longitude, then into EPSG:3785 metres.
            // The intermediate z is discarded.
            osgbTogeoTransform.TransformPoint(geoArray, coordinate[0], coordinate[1], 0);
            wgs84ToMsTransform.TransformPoint(retArray, geoArray[0], geoArray[1], 0);
            return retArray;
        }

        public double[] convertMonteMarioItaly(double[] coordinate)
        {
            double[] retArray = new double[3];
            double[] cartArray = new double[3];
            double[] geoArray = new double[3];
            if (coordinate == null)
            {
                return null;
            }

            // Each zone uses its own first step, followed by the shared roma40 and Mercator steps.
            // With neither flag set, the result stays all zeros.
            if (is3003)
            {
                monteMarioZone1Transform.TransformPoint(cartArray, coordinate[0], coordinate[1], 0);
                roma40ToGeoTransform.TransformPoint(geoArray, cartArray[0], cartArray[1], 0);
                wgs84ToMsTransform.TransformPoint(retArray, geoArray[0], geoArray[1], 0);
            }
            else if (is3004)
            {
                monteMarioZone2Transform.TransformPoint(cartArray, coordinate[0], coordinate[1], 0);
                roma40ToGeoTransform.TransformPoint(geoArray, cartArray[0], cartArray[1], 0);
                wgs84ToMsTransform.TransformPoint(retArray, geoArray[0], geoArray[1], 0);
            }

            return retArray;
        }

        /// <summary>
        /// Console-only check: converts three fixed grid points to latitude/longitude and prints
        /// them. It then transforms those printed values from EPSG:4326 back into the OSGB grid and
        /// prints them again for comparison.
        /// </summary>
        public void testOSGB()
        {
            SpatialReference osgbSRS = new SpatialReference("");
            osgbSRS.ImportFromProj4("+proj=tmerc +lat_0=49 +lon_0=-2 +k=0.9996012717 +x_0=400000 +y_0=-100000 +ellps=airy +towgs84=446.448,-125.157,542.060,0.1502,0.2470,0.8421,-20.4894 +nadgrids=./OSTN02_NTv2.gsb +units=m +no_defs");

            SpatialReference geoSRS = new SpatialReference("");
            geoSRS.ImportFromProj4("+proj=latlong +ellps=WGS84 +towgs84=0,0,0 +nodefs");

            SpatialReference msSRS = new SpatialReference("");
            msSRS.ImportFromProj4("+proj=merc +lon_0=0 +k=1 +x_0=0 +y_0=0 +a=6378137 +b=6378137 +towgs84=0,0,0 +units=m +no_defs");

            CoordinateTransformation osgbTogeoTransform = new CoordinateTransformation(osgbSRS, geoSRS);

            double[] tmp1 = new double[3] { 491048.561,
186181.32, 0};
            double[] tmp2 = new double[3] { 506461.484,
180575.594, 0};
            double[] tmp3 = new double[3] { 489272.796,
180243.466, 0};
            // This overload writes the result back into the same array.
            osgbTogeoTransform.TransformPoint(tmp1);
            osgbTogeoTransform.TransformPoint(tmp2);
            osgbTogeoTransform.TransformPoint(tmp3);
            Console.WriteLine(tmp1[0] + ", " + tmp1[1]);
            Console.WriteLine(tmp2[0] + ", " + tmp2[1]);
            Console.WriteLine(tmp3[0] + ", " + tmp3[1]);


            SpatialReference wsg84SRS = new SpatialReference("");
            wsg84SRS.ImportFromEPSG(4326);
            CoordinateTransformation wgs84ToRD = new CoordinateTransformation(wsg84SRS, osgbSRS);
            wgs84ToRD.TransformPoint(tmp1);
            wgs84ToRD.TransformPoint(tmp2);
            wgs84ToRD.TransformPoint(tmp3);
            Console.WriteLine(tmp1[0] + ", " + tmp1[1]);
            Console.WriteLine(tmp2[0] + ", " + tmp2[1]);
            Console.WriteLine(tmp3[0] + ", " + tmp3[1]);

        }

        /// <summary>
        /// Console-only check of the east and west zone chains. Each sample point goes from its
        /// transverse Mercator zone to Rome-meridian latitude/longitude, then through the
        /// grid-shift reference to WGS84, and the results are printed.
        /// </summary>
        public void testGaussBoaga()
        {
            {
                // Same working-directory change as the OSGB constructor path, so that the relative
                // grid file paths resolve.
                string exeDir;
                string codeBase = System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase;
                exeDir = System.IO.Path.GetDirectoryName(codeBase);
                Uri exeUri = new Uri(exeDir);
                System.Environment.CurrentDirectory = exeUri.LocalPath;
            }

            String gauss003 = "+proj=tmerc +lat_0=0 +lon_0=9 +k=0.999600 +x_0=1500000 +y_0=0 +ellps=intl +units=m";
            String gauss004 = "+proj=tmerc +lat_0=0 +lon_0=15 +k=0.999600 +x_0=2520000 +y_0=0 +ellps=intl +units=m";
            String geo = "+proj=latlong +pm=rome +ellps=intl";
            String gridEast = "+proj=longlat +ellps=intl +pm=rome +no_defs +nadgrids=./3516616_47271844_R40_E89.gsb";
            String gridWest = "+proj=longlat +ellps=intl +pm=rome +no_defs +nadgrids=./3516616_47271844_R40_E89.gsb";
            String wgs84 = "+proj=latlong +ellps=WGS84 +nodefs";

            SpatialReference eastSrid = new SpatialReference("");
            eastSrid.ImportFromProj4(gauss004);

            SpatialReference westSrid = new SpatialReference("");
            westSrid.ImportFromProj4(gauss003);

            SpatialReference geoSrid = new SpatialReference("");
            geoSrid.ImportFromProj4(geo);

            SpatialReference gridEastSrid = new SpatialReference("");
            gridEastSrid.ImportFromProj4(gridEast);

            SpatialReference gridWestSrid = new SpatialReference("");
            gridWestSrid.ImportFromProj4(gridWest);

            SpatialReference wgs84Srid = new SpatialReference("");
            wgs84Srid.ImportFromProj4(wgs84);

            SpatialReference msSrid = new SpatialReference("");
            msSrid.ImportFromProj4("+proj=merc +lon_0=0 +k=1 +x_0=0 +y_0=0 +a=6378137 +b=6378137 +towgs84=0,0,0 +units=m +no_defs");

            CoordinateTransformation eastTogeoTransform = new CoordinateTransformation(eastSrid, geoSrid);
            CoordinateTransformation westTogeoTransform = new CoordinateTransformation(westSrid, geoSrid);
            CoordinateTransformation gridEastTowgs84Transform = new CoordinateTransformation(gridEastSrid, wgs84Srid);
            CoordinateTransformation gridWestTowgs84Transform = new CoordinateTransformation(gridWestSrid, wgs84Srid);
            CoordinateTransformation wgs84ToMs = new CoordinateTransformation(wgs84Srid, msSrid);

            double[] projEast = new double[2] { 2789841.000, 4471128.000 };
            double[] projWest = new double[2] { 1392345.000, 4990282.000 };

            eastTogeoTransform.TransformPoint(projEast);
            gridEastTowgs84Transform.TransformPoint(projEast);
            westTogeoTransform.TransformPoint(projWest);
            gridWestTowgs84Transform.TransformPoint(projWest);

            Console.WriteLine("east:" + projEast[0] + ", " + projEast[1]);
            Console.WriteLine("west:" + projWest[0] + ", " + projWest[1]);
        }
        /// <summary>
        /// Releases each listed native handle that is non-null.
        /// </summary>
        public void Dispose()
        {
            if (cTransform != null)
            {
                cTransform.Dispose();
            }

            if (osgbTogeoTransform != null)
            {
                osgbTogeoTransform.Dispose();
            }

            if (wgs84ToMsTransform != null)
            {
                wgs84ToMsTransform.Dispose();
            }

            if (srcSrid != null)
            {
                srcSrid.Dispose();
            }

            if (tgtSrid != null)
            {
                tgtSrid.Dispose();
            }


        }


        #endregion
    }
    #endregion ProjectionConverter Class
}
