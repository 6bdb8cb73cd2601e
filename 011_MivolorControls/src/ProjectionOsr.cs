namespace Mivolor.Controls
{
  using System;

  /// <summary>
  /// Object for transforms
  /// </summary>
  public class ProjectionOsr : IEquatable<ProjectionOsr>
    {
        /// <summary>
        /// Defaults definition types.
        /// </summary>
        public enum DefType
        {
            /// <summary>
            /// By ESPG number
            /// </summary>
            EPSG,
            /// <summary>
            /// By prjfile
            /// </summary>
            PRJFILE,
            /// <summary>
            /// By proj4
            /// </summary>
            PROJ4
        }

        private OSGeo.OSR.SpatialReference _projection;
        private OSGeo.OSR.CoordinateTransformation _tolatlonTransformation;
    private OSGeo.OSR.CoordinateTransformation _fromlatlonTransformation;
    private int _epsg;
        private string _humanName;
        private string _proj4;
        private string _projectionSystem;
        /// <summary>
        /// These instances are built during type initialisation through the public constructor, so
        /// they take the same type-wide lock. ToLatLon and FromLatLon rely on _WGS84LatLon holding
        /// a valid 4326 definition.
        /// </summary>
        private static ProjectionOsr _sphericalMercator =new ProjectionOsr(DefType.EPSG, "3785");
    private static ProjectionOsr _WGS84LatLon =new ProjectionOsr(DefType.EPSG, "4326");
    private static ProjectionOsr _OSGB1936_OSTN02 = new ProjectionOsr(DefType.EPSG, "27700");

    /// <summary>
    /// Returns the installations folder of GDAL
    /// </summary>
    public string GdalDataDirectory
        {
            get
            {
                // CodeBase is a file URI, so its path is unescaped before the directory is taken;
                // for example "%20" becomes a space. The result is the folder that holds this
                // assembly.
                string strAssemblyCodeBase = System.Reflection.Assembly.GetExecutingAssembly().CodeBase;
                UriBuilder uri = new UriBuilder(strAssemblyCodeBase);
                string strAssemblyPath = Uri.UnescapeDataString(uri.Path);

                string strGdalDirectory = System.IO.Path.GetDirectoryName(strAssemblyPath);
                return strGdalDirectory;
            }
        }
    /// <summary>
    /// Builder of a ProjectionOsr
    /// </summary>
    /// <param name="defType">how is ProjectionOsr constructed</param>
    /// <param name="prj">data</param>
    public ProjectionOsr(DefType defType, string prj)
        {

            // This type-wide lock serialises the OSR work done by this class: construction,
            // transforms and UTM lookup all wait on it.
            lock (typeof(ProjectionOsr))
            {


                try
                {
                    string projectionName;

                    switch (defType)
                    {
                        case DefType.PRJFILE:
                            _projection = new OSGeo.OSR.SpatialReference("");
                            _projection.ImportFromWkt(ref prj);
                            // Normalisation runs before the authority code is read. Web-mercator
                            // variants then report 3785, British grid variants report 27700, and
                            // anything else reports the -1 set by checkGMProjections.
                            _projection = checkGMProjections(_projection);
                            if(!int.TryParse(_projection.GetAuthorityCode("PROJCS"), out _epsg))
                                _epsg = -1;
                            _projection.ExportToProj4(out _proj4);

                            projectionName = _projection.GetAttrValue("PROJECTION", 0);
                            _projectionSystem = projectionName != null ? projectionName.Replace("_", " ") : null;

                            // Validate returns an OGR error code, and any nonzero result is taken
                            // as failure, which is thrown to the caller like any other.
                            if (Convert.ToBoolean(_projection.Validate()))
                            {
                                _projection = null;
                                throw new Exception("invalid projection");
                            }
                            _humanName = getHumanName(_projection);
                            break;

                        case DefType.PROJ4:
                            _projection = new OSGeo.OSR.SpatialReference("");
                            _projection.ImportFromProj4(prj);
                            projectionName = _projection.GetAttrValue("PROJECTION", 0);
                            _projectionSystem = projectionName != null ? projectionName.Replace("_", " ") : null;
                            if (Convert.ToBoolean(_projection.Validate()))
                            {
                                _projection = null;
                                throw new Exception("invalid projection");
                            }
                            // A PROJ.4 definition carries no EPSG code, so EPSG is always -1 here
                            // and Name reads "EPSG:-1".
                            _proj4 = prj;
                            _epsg = -1;
                            _humanName = getHumanName(_projection);
                            break;

                        case DefType.EPSG:

                            // A non-numeric code throws here. Like every failure in this
                            // constructor, it is logged and thrown on to the caller.
                            int epsgvalue = Int32.Parse(prj);
                            _projection = new OSGeo.OSR.SpatialReference("");
                            _projection.ImportFromEPSG(epsgvalue);
                            projectionName = _projection.GetAttrValue("PROJECTION", 0);
                            _projectionSystem = projectionName != null ? projectionName.Replace("_", " ") : null;
                            if (Convert.ToBoolean(_projection.Validate()))
                            {
                                _projection = null;
                                throw new Exception("invalid projection");
                            }
                            _epsg = epsgvalue;
                            _projection.ExportToProj4(out _proj4);
                            _humanName = getHumanName(_projection);

                            break;
                        default:
                            throw new Exception();
                    }
                }
                catch (Exception e)
                {
                    // The failure is rethrown, so no caller gets an instance without a projection.
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "ERROR projection osr - prj/proj4 [" + prj + "] " + e.Message);
                    throw;
                }


            }
        }
    /// <summary>
    /// Constructs a osr projection
    /// </summary>
    /// <param name="prj4"></param>
    /// <param name="humman_name"></param>
    /// <param name="epsg"></param>
    public ProjectionOsr(string prj4, string humman_name, int epsg)
    {
      // The name and code are taken as given and are not checked against the PROJ.4 text. Unlike
      // the other constructor, this one takes no lock and lets exceptions through.
      _projection = new OSGeo.OSR.SpatialReference("");
      _projection.ImportFromProj4(prj4);

      if (Convert.ToBoolean(_projection.Validate()))
      {
        _projection = null;
        return;
      }
      string projectionName = _projection.GetAttrValue("PROJECTION", 0);
      _projectionSystem = projectionName != null ? projectionName.Replace("_", " ") : null;
      _proj4 = prj4;
      _epsg = epsg;
      _humanName = humman_name;
    }


  /// <summary>
  /// Checks some specific projections that where define by Google but not by EPSG.
  /// </summary>
  /// <param name="srid"></param>
  /// http://gis.stackexchange.com/questions/48949/epsg-3857-or-3785-validity-as-a-street-map
  /// http://en.wikipedia.org/wiki/Web_Mercator
  /// <returns></returns>
  public static OSGeo.OSR.SpatialReference checkGMProjections(OSGeo.OSR.SpatialReference srid)
        {
            try
            {
                string authorityCode = srid.GetAuthorityCode("PROJCS");
                string authorityGeo = srid.GetAuthorityCode("GEOGCS");
                string datum = srid.GetAttrValue("DATUM", 0);
                string projection = srid.GetAttrValue("PROJECTION", 0);

                // This matches the ESRI auxiliary-sphere datum with Mercator, any Google datum
                // with a Mercator projection, or an existing 3785/3857 authority.
                if ((datum.ToUpper() == "D_WGS_1984_MAJOR_AUXILIARY_SPHERE" && projection.ToUpper() == "MERCATOR") || 
                    (datum.ToUpper().IndexOf("GOOGLE")> -1 && projection.ToUpper().IndexOf("MERCATOR") > -1)||
                    authorityCode == "3785" || authorityCode == "3857"
                    )
                {
                    // Re-importing replaces the whole definition with EPSG 3785, so any parameters
                    // from the input are discarded. The authority is then set explicitly so that
                    // GetAuthorityCode("PROJCS") returns 3785.
                    srid.ImportFromEPSG(3785);
                    srid.SetAuthority("PROJCS", "EPSG", 3785);
                }
                else
                {
                    if (datum.ToUpper().IndexOf("D_OSGB_1936") > -1 &&
                        projection.ToUpper().IndexOf("TRANSVERSE") > -1 &&
                        projection.ToUpper().IndexOf("MERCATOR") > -1)
                    {
                        srid.ImportFromEPSG(27700);
                        srid.SetAuthority("PROJCS", "EPSG", 27700);
                    }
                    else
                    {
                        // Every other definition is marked with code -1, so the caller's authority
                        // lookup parses as -1 rather than keeping a code from the input.
                        srid.SetAuthority("PROJCS", "EPSG", -1);
                    }
                }
                return srid;
            }
            catch (Exception e)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "ERROR projection osr -checking projection : " + e.Message);
                // A missing DATUM or PROJECTION attribute makes the string calls above throw, and
                // the caller then receives null.
                return null;
            }

        }
    /// <summary>
    /// Transorm to latlon
    /// </summary>
    /// <param name="p">point</param>
    /// <returns></returns>
    public XY ToLatLon(XY p)
    {
      if (p == null)
            {
                return null;
            }
            
      double[] point;
      lock(typeof(ProjectionOsr)) {
        // Height is passed in as 0 and is dropped from the result.
        double[] tmpArray = new double[3] { p.X, p.Y,0  };
        point = tmpArray;
        // The transformation is created on first use and cached per instance. Its creation stays
        // inside the lock together with the transform call.
        if (_tolatlonTransformation == null)
          _tolatlonTransformation = new OSGeo.OSR.CoordinateTransformation(this._projection, ProjectionOsr._WGS84LatLon._projection);
        _tolatlonTransformation.TransformPoint(point);

      }
      return new XY(point[0], point[1]);
    }

    /// <summary>
    /// Transform from latlon
    /// </summary>
    /// <param name="p">point</param>
    /// <returns></returns>
    public XY FromLatLon(XY p)
    {
      if (p == null)
      {
        return null;
      }

      double[] point;
      lock (typeof(ProjectionOsr))
      {
        double[] tmpArray = new double[3] { p.X, p.Y, 0 };
        point = tmpArray;
        if (_fromlatlonTransformation == null)
          _fromlatlonTransformation = new OSGeo.OSR.CoordinateTransformation(ProjectionOsr._WGS84LatLon._projection, this._projection);
        _fromlatlonTransformation.TransformPoint(point);

      }
      return new XY(point[0], point[1]);
    }

    /// <summary>
    /// Transform a point to another projection
    /// </summary>
    /// <param name="projection">projection</param>
    /// <param name="p">point</param>
    /// <returns></returns>
    public XY To(ProjectionOsr projection, XY p)
        {
            if (p == null)
            {
                return null;
            }
      // Points of projection coordenate transformer
      double[] punto;

      lock (typeof(ProjectionOsr))
      {
        punto = new double[3] { p.X, p.Y,0  };
        Projections.ProjectionConverter proj;

        // A new converter is built on every call; nothing is cached here as it is in ToLatLon.
        proj = new Projections.ProjectionConverter(this._projection, projection._projection);
        punto = proj.convert(punto);

      }
      return new XY(punto[0], punto[1]);
    }

    /// <summary>
    /// Transorm a point to an other projection
    /// </summary>
    /// <param name="_outProjection">projection</param>
    /// <param name="coordinate">point</param>
    public void To(ProjectionOsr _outProjection, double[] coordinate)
        {
            if (coordinate == null)
            {
                return;
            }
      lock (typeof(ProjectionOsr))
      {
        Projections.ProjectionConverter proj = new Projections.ProjectionConverter(this._projection, _outProjection._projection);
        coordinate = proj.convert(coordinate);

      }
    }

    /// <summary>
    /// Check whater this projection is equals to other
    /// </summary>
    /// <param name="other">other projection</param>
    /// <returns></returns>
    public bool Equals(ProjectionOsr other)
        {
            return Convert.ToBoolean(this._projection.IsSame(other._projection));
        }

    /// <summary>
    /// Get human string, readable
    /// </summary>
    public string HumanName
        {
            get
            {
                return this._humanName;
            }
        }

    /// <summary>
    /// Get name of projection
    /// </summary>
    public string Name
        {
            get
            {
                // Definitions without an EPSG code yield "EPSG:-1".
                return "EPSG:" + this._epsg;
            }
        }

    /// <summary>
    /// Get projection system name
    /// </summary>
    public string ProjectionSystem
        {
            get
            {
                return _projectionSystem;
            }
        }
    /// <summary>
    /// Get esp code
    /// </summary>
    public int EPSG
        {
            get
            {
                return this._epsg;
            }
        }

    /// <summary>
    /// Get proj4
    /// </summary>
    public string Proj4
        {
            get
            {
                return this._proj4;
            }
        }
    
    private string getHumanName(OSGeo.OSR.SpatialReference sr)
        {
            string wkt="";
            sr.ExportToPrettyWkt(out wkt,1);

            // This takes the first quoted text of the pretty WKT, which is the name of the
            // outermost node. For example, PROJCS["WGS 84 / UTM zone 30N",...] gives "WGS 84 / UTM
            // zone 30N". If the WKT has no quote, Substring throws.
            int a = wkt.IndexOf("\"") + 1;
            int b = wkt.IndexOf("\"", a);
            return wkt.Substring(a, b - a);
        }
    /// <summary>
    /// Returns a UTM projection given coordinates London -3.2000 => huso30
    /// </summary>
    public static ProjectionOsr UTM(double longitude, double latitude)
    {
      lock (typeof(ProjectionOsr))
      {
        // Zones are 6 degrees wide and start at -180. For example, -3.2 / 6 + 31 = 30.47, which
        // floors to 30. Longitudes in [-180, 180) give zones 1 to 60.
        int huso = Convert.ToInt32(Math.Floor((longitude / 6) + 31));
        int hemisphereOffset = latitude >= 0 ? 600 : 700; //600 north, 700 south
        // WGS 84 UTM codes are 32600 + zone in the north and 32700 + zone in the south, so zone 30
        // north is 32630.
        return new ProjectionOsr(DefType.EPSG, "" + (32000 + hemisphereOffset + huso));
      }
    }

    /// <summary>
    /// Returns a UTM zone given coordinates London -3.2000 => huso30
    /// </summary>
    public static int GetUTMZone(double longitude)
    {
      return Convert.ToInt32(Math.Floor((longitude / 6) + 31));
    }

    /// <summary>
    /// true if coordinantes are in the northern hemisphere
    /// </summary>
    public static bool IsNorthernUTM(double latitude)
    {
      return latitude >= 0;
    }

    /// <summary>
    /// Return the UTM proj with the huso, and north or south
    /// </summary>
    [Obsolete]
    public static ProjectionOsr UTM(int huso, bool northern)
    {
      lock (typeof(ProjectionOsr))
      {
        int hemisphereOffset = northern ? 600 : 700; //600 north, 700 south
        return new ProjectionOsr(DefType.EPSG, "" + (32000 + hemisphereOffset + huso));
      }
    }

    /// <summary>
    /// Returns the spherical mercator projection
    /// </summary>
    public static ProjectionOsr SphericalMercator
    {
      get
      {
        return _sphericalMercator;
      }
    }

    /// <summary>
    /// Returns the  Latlon projection
    /// </summary>
    public static ProjectionOsr WGS84LatLon
    {
      get
      {
        return _WGS84LatLon;
      }
    }
  }
}
