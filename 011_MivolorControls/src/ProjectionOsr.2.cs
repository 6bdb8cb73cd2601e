/*
 * Wraps a GDAL/OGR SpatialReference so map code can build a projection from an EPSG code, a WKT
 * .prj text or a PROJ.4 string, and then convert points between projections or to and from WGS84
 * latitude/longitude. Each constructor fills the cached EPSG code, PROJ.4 text, display name and
 * projection type, which the read-only properties return. Almost every call into GDAL runs under a
 * lock on typeof(ProjectionOsr), so construction and point conversion from different threads,
 * across all instances, run one at a time. The static WGS84 instance is the fixed source and
 * target of the lat/lon conversions.
 */
using System;
using OSGeo.OSR;
using System.Reflection;
using System.IO;
using Mivolor.Controls.Projections;

namespace Mivolor.Controls
{
    public class ProjectionOsr : IEquatable<ProjectionOsr>
    {
        /// <summary>
        /// Null after a failed Validate in the PROJ.4 constructor, and the source of every
        /// transformation below.
        /// </summary>
        private SpatialReference _projection;
        /// <summary>
        /// Built on the first ToLatLon call, then reused for later calls on this instance.
        /// </summary>
        private CoordinateTransformation _tolatlonTransformation;
        private CoordinateTransformation _fromlatlonTransformation;

        /// <summary>
        /// Holds -1 when no numeric EPSG code is known, as in every PROJ.4 construction.
        /// </summary>
        private int _epsg;
        private string _humanName;
        private string _proj4;
        private string _projectionSystem;

        /// <summary>
        /// These are built in the static initializer, so a failed EPSG lookup here makes the first
        /// use of the type throw a TypeInitializationException.
        /// </summary>
        private static ProjectionOsr _sphericalMercator = new ProjectionOsr(DefType.EPSG, "3785");
        private static ProjectionOsr _WGS84LatLon = new ProjectionOsr(DefType.EPSG, "4326");
        private static ProjectionOsr _OSGB1936_OSTN02 = new ProjectionOsr(DefType.EPSG, "27700");

        /// <summary>
        /// Gives the folder that holds this assembly's file: the code-base URI is unescaped, so %20
        /// becomes a space, and the file name is cut off.
        /// </summary>
        public string GdalDataDirectory
        {
            get
            {
                string codeBase = Assembly.GetExecutingAssembly().CodeBase;
                UriBuilder uri = new UriBuilder(codeBase);
                string path = Uri.UnescapeDataString(uri.Path);
                return Path.GetDirectoryName(path);
            }
        }

        public enum DefType
        {
            EPSG,
            PRJFILE,
            PROJ4
        }

        /// <summary>
        /// All three definition kinds create an empty SpatialReference, import into it and run
        /// Validate. The constructor throws on bad input, and logs the input text before
        /// rethrowing.
        /// </summary>
        public ProjectionOsr(DefType defType, string prj)
        {
            lock (typeof(ProjectionOsr))
            {
                try
                {

                    switch (defType)
                    {
                        case DefType.PRJFILE:
                            this._projection = new SpatialReference("");
                            this._projection.ImportFromWkt(ref prj);

                            // Turns known Web Mercator and OSGB 1936 definitions into EPSG 3785 or
                            // 27700, and gives all other definitions a PROJCS authority code of
                            // -1. The numeric code read on the next line comes from that result.
                            this._projection = checkGMProjections(this._projection);

                            if (!int.TryParse(this._projection.GetAuthorityCode("PROJCS"), out this._epsg)) this._epsg = -1;
                            this._projection.ExportToProj4(out this._proj4);
                            // The PROJECTION attribute with underscores turned into spaces, e.g.
                            // "Transverse_Mercator" becomes "Transverse Mercator". It stays null
                            // when the definition has no PROJECTION node.
                            this._projectionSystem = this._projection.GetAttrValue("PROJECTION", 0)?.Replace("_", " ");

                            // A nonzero result from Validate is treated as failure and thrown to
                            // the caller.
                            if (Convert.ToBoolean(this._projection.Validate()))
                            {
                                this._projection = null;
                                throw new Exception("invalid projection");
                            }
                            this._humanName = getHumanName(this._projection);
                            break;
                        case DefType.PROJ4:
                            this._projection = new SpatialReference("");
                            this._projection.ImportFromProj4(prj);

                            this._projectionSystem = this._projection.GetAttrValue("PROJECTION", 0)?.Replace("_", " ");
                            if (Convert.ToBoolean(this._projection.Validate()))
                            {
                                this._projection = null;
                                throw new Exception("invalid projection");
                            }

                            // The caller's PROJ.4 text is kept as given, not re-exported from
                            // GDAL.
                            this._proj4 = prj;
                            this._epsg = -1;
                            this._humanName = getHumanName(this._projection);
                            break;
                        case DefType.EPSG:
                            // A non-numeric code throws here; it is logged and thrown on to the
                            // caller.
                            int epsg = int.Parse(prj);
                            this._projection = new SpatialReference("");
                            this._projection.ImportFromEPSG(epsg);

                            this._projectionSystem = this._projection.GetAttrValue("PROJECTION", 0)?.Replace("_", " ");

                            if (Convert.ToBoolean(this._projection.Validate()))
                            {
                                this._projection = null;
                                throw new Exception("invalid projection");
                            }
                            this._epsg = epsg;
                            this._projection.ExportToProj4(out this._proj4);
                            this._humanName = getHumanName(this._projection);
                            break;
                        default:
                            throw new Exception();
                    }




                }
                catch (Exception error)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "ERROR projection osr - prj/proj4 [" + prj + "] " + error.Message);
                    // A bare throw keeps the original exception type and stack trace for the
                    // caller.
                    throw;
                }
            }
        }

        /// <summary>
        /// Unlike the other constructor, this one takes no lock and never throws on invalid input.
        /// When Validate fails it leaves _projection null and every cached field unset, and
        /// returns.
        /// </summary>
        public ProjectionOsr(string prj4, string humman_name, int epsg)
        {
            this._projection = new SpatialReference("");
            this._projection.ImportFromProj4(prj4);

            if (Convert.ToBoolean(this._projection.Validate()))
            {
                this._projection = null;
                return;
            }
            this._projectionSystem = this._projection.GetAttrValue("PROJECTION", 0)?.Replace("_", " ");
            this._proj4 = prj4;
            this._epsg = epsg;
            this._humanName = humman_name;

        }

        #region GoogleMaps Corecction

        /// <summary>
        /// Corrección de las proyecciones GoogleMaps
        /// </summary>
        public static SpatialReference checkGMProjections(SpatialReference srid)
        {
            // Any exception, such as a definition with no DATUM or PROJECTION value, is logged and
            // turned into a null return.
            try
            {
                string authorityCode = srid.GetAuthorityCode("PROJCS");
                string authority = srid.GetAuthorityCode("GEOGCS");
                string datum = srid.GetAttrValue("DATUM", 0);
                string proj = srid.GetAttrValue("PROJECTION", 0);
                // The test matches three cases: an auxiliary-sphere datum with a Mercator
                // projection; a datum containing "GOOGLE" with a projection containing "MERCATOR";
                // or a PROJCS code already equal to 3785 or 3857.
                if (((datum.ToUpper() == "D_WGS_1984_MAJOR_AUXILIARY_SPHERE") &&
                   (proj.ToUpper() == "MERCATOR")) ||
                   ((datum.ToUpper().IndexOf("GOOGLE") > -1) &&
                    (proj.ToUpper().IndexOf("MERCATOR") > -1)) ||
                    (authorityCode == "3785" || authorityCode == "3857"))
                {
                    // Replaces the whole definition in place with EPSG 3785, so the caller's
                    // object is changed and returned.
                    srid.ImportFromEPSG(3785);
                    srid.SetAuthority("PROJCS", "EPSG", 3785);
                }
                else if (datum.ToUpper().IndexOf("D_OSGB_1936") > -1 &&
                    proj.ToUpper().IndexOf("TRANSVERSE") > -1 &&
                    proj.ToUpper().IndexOf("MERCATOR") > -1)
                {
                    srid.ImportFromEPSG(27700);
                    srid.SetAuthority("PROJCS", "EPSG", 27700);
                }
                else
                {
                    srid.SetAuthority("PROJCS", "EPSG", -1);
                }
                return srid;
            }
            catch (Exception error)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "ERROR projection osr -checking projection : " + error.Message);
                return null;
            }
        }
        #endregion

        #region Methods
        /// <returns>the latitud longitud in wgs84, (lat,lon), can be <code>null</code></returns>
        public XY ToLatLon(XY p)
        {
            if (p == null) return null;
            double[] c = new double[3] { p.X, p.Y, 0 };
            lock (typeof(ProjectionOsr))
            {
                // The WGS84 instance's SpatialReference is the target, and the transformation is
                // cached on this instance.
                if (this._tolatlonTransformation == null) this._tolatlonTransformation = new CoordinateTransformation(this._projection, _WGS84LatLon._projection);
                // The z value starts at 0 and is thrown away. Only x and y go into the returned
                // XY.
                this._tolatlonTransformation.TransformPoint(c);
            }
            return new XY(c[0], c[1]);
        }

        /// <param name="p">the latitud longitud in wgs84</param>
        /// <returns>can be <code>null</code></returns>
        public XY FromLatLon(XY p)
        {
            if (p == null) return null;
            double[] c = new double[3] { p.X, p.Y, 0 };
            lock (typeof(ProjectionOsr))
            {
                if (this._fromlatlonTransformation == null) this._fromlatlonTransformation = new CoordinateTransformation(_WGS84LatLon._projection, this._projection);
                this._fromlatlonTransformation.TransformPoint(c);
            }
            return new XY(c[0], c[1]);
        }

        /// <param name="p">xy in this projection, can be <code>null</code></param>
        /// <returns>the xy un projection, can be <code>null</code></returns>
        public XY To(ProjectionOsr projection, XY p)
        {
            if (p == null) return null;
            double[] c = new double[3] { p.X, p.Y, 0 };
            lock (typeof(ProjectionOsr))
            {
                // A new converter is built on every call and not cached, unlike the lat/lon
                // transformations.
                Mivolor.Controls.Projections.ProjectionConverter projectionConverter = new Mivolor.Controls.Projections.ProjectionConverter(this._projection, projection._projection);
                c = projectionConverter.convert(c);
            }
            return new XY(c[0], c[1]);
        }

        /// <param name="coordinate">xy in this projection, can be <code>null</code></param>
        public void To(ProjectionOsr _outProjection, double[] coordinate)
        {
            if (coordinate == null) return;
            lock (typeof(ProjectionOsr))
            {
                Mivolor.Controls.Projections.ProjectionConverter projectionConverter = new Mivolor.Controls.Projections.ProjectionConverter(this._projection, _outProjection._projection);
                // The converted array goes into the local parameter.
                coordinate = projectionConverter.convert(coordinate);
            }
        }

        #endregion

        #region Statics

        public static ProjectionOsr SphericalMercator
        {
            get
            {
                return _sphericalMercator;
            }
        }

        public static ProjectionOsr WGS84LatLon
        {
            get
            {
                return _WGS84LatLon;
            }
        }

        #endregion

        #region Properties

        public bool Equals(ProjectionOsr other)
        {
            // True when GDAL's IsSame reports a nonzero result.
            return Convert.ToBoolean(this._projection.IsSame(other._projection));
        }

        public string HumanName
        {
            get
            {
                return this._humanName;
            }
        }

        public string Name
        {
            get
            {
                // Projections without a known code give "EPSG:-1".
                return "EPSG:" + this._epsg;
            }
        }

        public string ProjectionSystem
        {
            get
            {
                return this._projectionSystem;
            }
        }

        public int EPSG
        {
            get
            {
                return this._epsg;
            }
        }

        public string Proj4
        {
            get
            {
                return this._proj4;
            }
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Takes the text between the first pair of double quotes in the pretty WKT, e.g.
        /// PROJCS["My Grid",... gives My Grid.
        /// </summary>
        private string getHumanName(SpatialReference sr)
        {
            string wkt = "";
            sr.ExportToPrettyWkt(out wkt, 1);
            int abre = wkt.IndexOf("\"") + 1;
            int cierra = wkt.IndexOf("\"", abre);
            string titulo = wkt.Substring(abre, cierra - abre);
            return titulo;
        }

        #endregion

        /// <summary>
        /// Genera una proyección UTM con el meridiano central a partir de una longitud dada,
        /// 31 por defecto para 0
        /// </summary>
        /// <param name="longitude">longitud</param>
        /// <param name="latitude">latitud</param>
        /// <returns>UTM proyección</returns>
        public static ProjectionOsr UTM(double longitude, double latitude)
        {
            lock (typeof(ProjectionOsr))
            {
                // Zone = floor(longitude / 6 + 31). For example, longitude -3 gives floor(30.5) =
                // 30, longitude 0 gives 31 and longitude 179 gives 60.
                int huso = Convert.ToInt32(Math.Floor(longitude / 6 + 31));

                // Se que no es un numero representativo...
                int band = latitude >= 0 ? 600 : 700;

                // Longitude -3 and latitude 40 give zone 30 and band 600, so EPSG code "32630".
                // The same point at latitude -40 gives "32730".
                return new ProjectionOsr(DefType.EPSG, (32000 + band + huso) + "");
            }
        }
        /// <summary>
        /// Accol a la projecció UTM, entre 0 i 60
        /// </summary>
        public static int GetUTMZone(double longitude)
        {
            // The same zone formula as UTM(longitude, latitude), without building a projection.
            return Convert.ToInt32(Math.Floor(longitude / 6 + 31));
        }

        /// <summary>
        /// Indica si la latitud pertany a l'hemisferi nord de la projecció UTM
        /// </summary>
        public static bool IsNorthernUTM(double latitude)
        {
            // The equator, latitude 0, counts as northern, the same as the band choice in UTM.
            return latitude >= 0;
        }

        /// <summary>
        /// Genera una proyección UTM con el meridiano central a partir de un huso
        /// </summary>
        [Obsolete()]
        public static ProjectionOsr UTM(int huso, bool northern)
        {
            lock (typeof(ProjectionOsr))
            {
                int band = northern ? 600 : 700;
                return new ProjectionOsr(DefType.EPSG, (32000 + band + huso) + "");
            }
        }
    }
}
