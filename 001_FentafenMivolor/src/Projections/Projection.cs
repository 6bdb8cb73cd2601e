/*
 * Wraps a DotSpatial ProjectionInfo and keeps derived identity data beside it: EPSG code, proj4
 * string, a human-readable name and the projection-system name; it also reprojects points between
 * coordinate systems. Instances are created from an EPSG code, an ESRI prj string or a proj4
 * string, and three static instances (spherical Mercator, WGS84 lat/lon and the OSGB 1936 grid)
 * serve as shared references; ToLatLon and FromLatLon always go through the WGS84 one.
 * Reprojection, the UTM factories and the (DefType, string) constructor all lock on the Projection
 * type, so that work runs one call at a time across every instance. The UTM helpers derive a WGS84
 * UTM EPSG code from a longitude and hemisphere.
 */
using Fentafen.Mivolor.Controls;
using DotSpatial.Projections;
using System;

namespace Fentafen.Mivolor.Projections
{
	/// <summary>
	/// This class is a wrapper of the libaray which speaks about the "Coordinate System"
	/// </summary>
	public class Projection : IEquatable<Projection>
	{
       
        /// <summary>
        /// Chooses how the constructor reads its string argument: as a numeric EPSG code, as ESRI
        /// prj text or as a proj4 definition.
        /// </summary>
        public enum DefType {EPSG= 0,PRJFILE,PROJ4};
		/// <summary>
		/// These proj4 definitions feed the three static instances declared below.
		/// </summary>
		private const string _sphericalMercatorString = "+proj=merc +a=6378137 +b=6378137 +lat_ts=0.0 +lon_0=0.0 +x_0=0.0 +y_0=0 +units=m +k=1.0 +nadgrids=@null +no_defs"; 
		private const string _WGS84LatLonString = "+proj=longlat +ellps=WGS84 +datum=WGS84 +no_defs";
		private const string _OSGB1936_OSTN02String = "+proj=tmerc +lat_0=49 +lon_0=-2 +k=0.9996012717 +x_0=400000 +y_0=-100000 +ellps=airy +datum=OSGB36 +units=m +no_defs";

        #region constructors
        /// <summary>
        /// Any exception raised here, including a bad EPSG number or an unknown DefType, is logged
        /// and swallowed, so the object still exists with whatever fields were set before the
        /// failure, possibly a null projection, an EPSG of 0 and null names.
        /// </summary>
        public Projection(DefType defType, string prj)
        {
            lock (typeof(Projection))
            {
                try
                {
                    switch (defType)
                    {
                        case DefType.PRJFILE:
                            // init from prj file                         
                            _projection = ProjectionInfo.FromEsriString(prj);
                            // ESRI definitions recognised as web Mercator or OSGB 1936 transverse
                            // Mercator are swapped for the EPSG 3785 or 27700 definitions; if the
                            // check fails it returns null, and the next line throws into the catch
                            // below.
                            _projection = checkGMProjections(_projection);
                            _epsg = _projection.EpsgCode;
                            _proj4 = _projection.ToProj4String();
                            string projectionSystem = null;
                            if (_projection.Transform != null)
                            {
                                // Keeps only the text before the first ';' and then turns
                                // underscores into spaces, so a transform named
                                // "Transverse_Mercator" is stored as "Transverse Mercator".
                                projectionSystem = _projection.Transform.Name.Contains(";") ? _projection.Transform.Name.Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries)[0] : _projection.Transform.Name;
                            }
                            _projectionSystem = projectionSystem == null ? null : projectionSystem.Replace("_", " ");
                            _humanName = getHumanName(_projection);
                            break;

                        case DefType.PROJ4:
                            _projection = ProjectionInfo.FromProj4String(prj);
                            string projectionSystem1 = null;
                            if (_projection.Transform != null)
                            {
                                projectionSystem1 = _projection.Transform.Name.Contains(";") ? _projection.Transform.Name.Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries)[0] : _projection.Transform.Name;
                            }
                            _projectionSystem = projectionSystem1 == null ? null : projectionSystem1.Replace("_", " ");
                            _proj4 = prj;
                            // A proj4 string gives no EPSG code here, so -1 is stored and Name
                            // reports "EPSG:-1".
                            _epsg = -1;
                            _humanName = getHumanName(_projection);
                            break;

                        case DefType.EPSG:
                            // A non-numeric string makes int.Parse throw, which the catch logs.
                            int epsgN = int.Parse(prj);
                            _projection = ProjectionInfo.FromEpsgCode(epsgN);
                            string projectionSystem2 = null;
                            if (_projection.Transform != null)
                            {
                                projectionSystem2 = _projection.Transform.Name.Contains(";") ? _projection.Transform.Name.Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries)[0] : _projection.Transform.Name;
                            }
                            _projectionSystem = projectionSystem2 == null ? null : projectionSystem2.Replace("_", " ");
                            _epsg = epsgN;
                            _proj4 = _projection.ToProj4String();
                            _humanName = getHumanName(_projection);
                            break;

                        default:
                            throw new Exception();
                    }
                }
                catch (Exception ex)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "ERROR projection osr - prj/proj4 [" + prj + "] " + ex.Message);
                }
            }
        }

        /// <summary>
        /// Unlike the other constructor, this one takes no lock and catches nothing, and it stores
        /// the given human name and EPSG code as they are rather than deriving them. The static
        /// instances below are built with it.
        /// </summary>
        public Projection(string prj4, string human_name, int epsg)
        {
            _projection = ProjectionInfo.FromProj4String(prj4);
            string projectionSystem1 = null;
            if (_projection.Transform != null)
            {
                projectionSystem1 = _projection.Transform.Name.Contains(";") ? _projection.Transform.Name.Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries)[0] : _projection.Transform.Name;
            }
            _projectionSystem = projectionSystem1 == null ? null : projectionSystem1.Replace("_", " ");
            _proj4 = prj4;
            _epsg = epsg;
            _humanName = human_name;
        }
        #endregion

        #region Expanded methods
        public static Fentafen.Mivolor.Projections.Projection SphericalMercator
        {
            get { return _sphericalMercator; }
        }

        /// <summary>
        /// Registered as 3785, the same code checkGMProjections substitutes for definitions named
        /// 3857 or 3785.
        /// </summary>
        private static Projection _sphericalMercator = new Projection(_sphericalMercatorString, "Spherical Mercator", 3785);
        public static Fentafen.Mivolor.Projections.Projection WGS84LatLon
        {
            get { return _WGS84LatLon; }
        }

        private static Projection _WGS84LatLon = new Projection(_WGS84LatLonString, "WGS84 LatLon", 4326);

        public static Fentafen.Mivolor.Projections.Projection OSGB1936_OSTN02
        {
            get { return _OSGB1936_OSTN02; }
        }
        private static Projection _OSGB1936_OSTN02 = new Projection(_OSGB1936_OSTN02String, "OSGB1936_OSTN02", 27700);

        /// <summary>
        /// Returns the prj's corrected.
        /// </summary>
        /// <param name="prj"></param>
        /// <returns></returns>
        public static ProjectionInfo checkGMProjections(ProjectionInfo prj)
        {
            try
            {
                string name = prj.Name;
                string datumName = prj.GeographicInfo.Name;
                string geogDatum = prj.GeographicInfo.Datum.Name;
                string transformName = string.Empty;
                if (prj.Transform != null)
                {
                    transformName = prj.Transform.Name.Contains(";") ? prj.Transform.Name.Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries)[0] : prj.Transform.Name;
                }
                // && binds tighter than ||, so there are three alternatives: the
                // major-auxiliary-sphere datum with a transform named exactly Mercator, a datum
                // containing GOOGLE with a transform containing MERCATOR, or a projection named
                // "3785" or "3857".
                if (geogDatum.ToUpper() == "D_WGS_1984_MAJOR_AUXILIARY_SPHERE" && transformName.ToUpper() == "MERCATOR" || (geogDatum.ToUpper().IndexOf("GOOGLE") > -1 && transformName.ToUpper().IndexOf("MERCATOR") > -1) || (name == "3785" || name == "3857"))
                {
                    prj = ProjectionInfo.FromEpsgCode(3785);
                    prj.Authority = "EPSG";
                }
                else if (geogDatum.ToUpper().IndexOf("D_OSGB_1936") > -1 && transformName.ToUpper().IndexOf("TRANSVERSE") > -1 && transformName.ToUpper().IndexOf("MERCATOR") > -1)
                {
                    // Reached when the datum contains D_OSGB_1936 and the transform name contains
                    // both TRANSVERSE and MERCATOR.
                    prj = ProjectionInfo.FromEpsgCode(27700);
                    prj.Authority = "EPSG";
                }
                else
                {
                    // Other projections are returned unchanged apart from their authority being
                    // set to EPSG.
                    prj.Authority = "EPSG";
                }
                return prj;
            }
            catch (Exception ex)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "ERROR projection -checking projection : " + ex.Message);
                // Callers get null instead of an exception, so they have to handle a null result.
                return null;
            }
        }

        /// <summary>
        /// Tranformation to LatLon WGS84
        /// </summary>
        /// <param name="p"></param>
        /// <returns></returns>
        public XY ToLatLon(XY p)
        {
            if (p == null)
                return null;

            // ReprojectPoints works in place: it overwrites xy[0] and xy[1], which are then read
            // back as the result, and the z array carries a fixed elevation of 1000 for the single
            // point.
            double[] xy = new double[] { p.X, p.Y, 0 };
            double[] z = new double[] { 1000 };

            lock (typeof(Projection))
            {
                Reproject.ReprojectPoints(xy, z, this._projection, _WGS84LatLon._projection, 0, 1);
            }
            // A new XY is returned; the caller's point is not modified.
            return new XY(xy[0], xy[1]);
        }


        /// <summary>
        /// Tranformation from LatLon WGS84
        /// </summary>
        /// <param name="p"></param>
        /// <returns></returns>
        public XY FromLatLon(XY p)
        {
            if (p == null)
                return null;

            double[] xy = new double[] { p.X, p.Y, 0 };
            double[] z = new double[] { 1000 };

            lock (typeof(Projection))
            {
                Reproject.ReprojectPoints(xy, z, _WGS84LatLon._projection, this._projection, 0, 1);
            }
            return new XY(xy[0], xy[1]);
        }

        /// <summary>
        /// Tranformation
        /// </summary>
        /// <param name="projection"></param>
        /// <param name="p"></param>
        /// <returns></returns>
        public XY To(Projection projection, XY p)
        {
            if (p == null)
                return null;

            double[] xy = new double[] { p.X, p.Y, 0 };
            lock (typeof(Projection))
            {
                // A new converter is built on every call, and the result is read from the array it
                // returns.
                ProjectionConverter c = new ProjectionConverter(this._projection, projection._projection);
                xy = c.convert(xy);
            }
            return new XY(xy[0], xy[1]);
        }

        public void To(Projection _outProjection, double[] coordinate)
        {
            // A null coordinate array returns without doing anything.
            if (coordinate == null)
                return;
            lock (typeof(Projection))
            {
                ProjectionConverter c = new ProjectionConverter(this._projection, _outProjection._projection);
                coordinate = c.convert(coordinate);
            }
        }
        #endregion

        /// <summary>
        /// Returns true when both wrap an equal projection.
        /// </summary>
        /// <param name="other"></param>
        /// <returns></returns>
        public bool Equals(Projection other)
        {
            // Equality is left to ProjectionInfo.Equals; the cached EPSG code, proj4 string and
            // names play no part.
            return Convert.ToBoolean(_projection.Equals(other._projection));
        }

        #region Capsules
        ProjectionInfo _projection;
        int _epsg;
        string _humanName;
        string _proj4;
        string _projectionSystem;
        public ProjectionInfo ProjectionInfo
        {
            get { return _projection; }
        }

        public string HumanName
        {
            get { return _humanName; }
        }

        public string Name
        {
            // For example, 4326 gives "EPSG:4326", and a projection built from a proj4 string
            // alone gives "EPSG:-1".
            get { return "EPSG:" + _epsg; }
        }

        public string ProjectionSystem
        {
            get { return _projectionSystem; }
        }

        public int EPSG
        {
            get { return _epsg; }
        }
        public string Proj4
        {
            get { return _proj4; }
        }
        private string getHumanName(ProjectionInfo pi)
        {
            // Takes the text between the first two double quotes of the ESRI WKT, which is the
            // name of the outermost PROJCS or GEOGCS; GEOGCS["GCS_WGS_1984",...] gives
            // "GCS_WGS_1984".
            string prj = pi.ToEsriString();
            int start = prj.IndexOf("\"") + 1;
            int end = prj.IndexOf("\"", start);
            string humanName = prj.Substring(start, end - start);
            return humanName;
        }

        #endregion

        #region UTM methods ;-)
        /// <summary>
        /// Returns the UTM projection for the given longitude and latitude
        /// </summary>
        /// <param name="longitude"></param>
        /// <param name="latitude"></param>
        /// <returns></returns>
        public static Projection UTM(double longitude, double latitude)
        {
            Projection p;
            lock (typeof(Projection))
            {
                // Zone is floor(lon/6 + 31): longitude -3.7 gives floor(30.38) = 30. With latitude
                // 40.4 the code becomes 32000 + 600 + 30 = 32630, and a southern latitude would
                // give 32730.
                int husoN = Convert.ToInt32(Math.Floor((double)longitude / 6.0 + 31.0));
                // A latitude of exactly 0 counts as northern.
                int part = latitude >= 0 ? 600 : 700;
                p = new Projection(DefType.EPSG, (32000 + part + husoN).ToString());
            }
            return p;
        }
        /// <summary>
        /// Returns the UTM Zone simply by the longitude
        /// </summary>
        /// <param name="longitude"></param>
        /// <returns></returns>
        public static int GetUTMZone(double longitude)
        {
            // Uses the same formula as UTM(longitude, latitude); for example, longitude 2 gives
            // floor(31.33) = 31.
            return Convert.ToInt32(Math.Floor((double)longitude / 6.0 + 31.0));
        }

        /// <summary>
        /// Returns is pointlatitude is north or south
        /// </summary>
        /// <param name="latitude"></param>
        /// <returns></returns>
        public static bool IsNorthernUTM(double latitude)
        {
            return latitude >= 0 ? true : false;
        }

        /// <summary>
        /// Creats a UTM Projection by providing huso and northern flag. BE aware of the obselete status of this method!
        /// </summary>
        /// <param name="huso"></param>
        /// <param name="northern"></param>
        /// <returns></returns>
        [Obsolete]
        public static Projection UTM(int huso, bool northern)
        {
            Projection p;
            lock (typeof(Projection))
            {
                int part = northern ? 600 : 700;
                // The zone number is added as given, with no range check.
                p = new Projection(DefType.EPSG, (32000 + part + huso).ToString());
            }
            return p;
        }
        #endregion
	}
}
