/*
 * Loads vector geometry with OGR from a local file, a URL containing "http" (through the WFS
 * reader), a byte buffer saved to a temporary .gml file, or a single WKT string. The geometry is
 * turned into the control's own point, line and polygon collections, converted to spherical
 * Mercator. Read sends file sources to readFile, which passes each layer through ReportLayer,
 * ReportFeature and getGeometry under the static lockObject; the result lands in _geometries,
 * which DumpIntoLayer copies into a VectorLayer. Attribute reading is a separate path:
 * PrepareAttributesRead keeps a data source open and detects a text encoding, getAttributes looks
 * features up by the FID stored as each geometry's shape id, and FinalizeAttributesRead releases
 * the data source. Static helpers report a file's projection, test whether its extent converts
 * into a bounded range, and delete the temporary files.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Windows.Forms;

using OSGeo.OGR;
using OSGeo.OSR;

using DotSpatial.Topology;

using Mivolor.Utils;

using href.Utils;

namespace Mivolor.Controls
{
    public class VectorFileReader
    {
        /// <summary>
        /// Lock taken only by PerformPrepareAttributesRead. It is a different object from
        /// lockObject, so the attribute preparation does not wait for a geometry read that holds
        /// lockObject.
        /// </summary>
        internal static object GDAL_LOCKER = new object();       

		#region Constructors

        /// <summary>
        /// A null projection is only logged, not rejected. ReportLayer later builds its converter
        /// from whatever projection is stored here.
        /// </summary>
        public VectorFileReader(string filename, ProjectionOsr projection)
        {
            if (projection == null)     ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_INFO, "VectorReader constructor projection is null!");
            _filename   = filename;
            _projection = projection;
        }

        /// <summary>
        /// Leaves the projection null. For a URL source, Read fills it from the WFS reader, and
        /// Bounds and FilterOptions are passed to that reader.
        /// </summary>
        public VectorFileReader(string filename, Bounds bounds, string[] filterOptions)
        {
            _filename       = filename;
            _bounds         = bounds;
            _filterOptions  = filterOptions;
        }

        /// <summary>
        /// Leaves the file name, projection, bounds and filter options at null.
        /// </summary>
        public VectorFileReader() { }

        /// <summary>
        /// Prefix shared by every temporary file the byte-buffer constructor writes.
        /// deleteTempFiles removes files by this prefix.
        /// </summary>
        protected static string tempFileSuffix = "BDKInTemp";
     
        /// <summary>
        /// Instance field initializers run before the constructor body, so this path is already set
        /// when the byte-buffer constructor derives its unique name from it.
        /// </summary>
        string aux_file = Path.GetTempPath() + tempFileSuffix + ".gml";
        /// <summary>
        /// Static lock, so every VectorFileReader instance shares it and OGR reads from different
        /// readers run one at a time. Monitor locks are re-entrant, so the nested locks in
        /// ReportLayer, ReportFeature and getGeometry on the same thread do not block.
        /// </summary>
        static object lockObject = new object();

        /// <summary>
        /// Writes the buffer to a temp file named with eight random characters. Random.Next
        /// excludes its upper bound, so the characters come from the lower constant up to, but not
        /// including, the upper one. For example, the buffer might go to the temp path plus
        /// "BDKInTemp_kqhdmeab.gml". The file is left on disk until deleteTempFiles runs.
        /// </summary>
        public VectorFileReader(byte[] bts, ProjectionOsr projection)
        {
            string asciChars = String.Empty;
            // Seeding from a new Guid hash stops two readers created in the same clock tick from
            // producing the same name.
            Random random = new Random(Guid.NewGuid().GetHashCode());
            for (int i = 0; i < 8; ++i) asciChars += Convert.ToChar(random.Next(ConstantsAscii.ASCII_LOWERCASE_A, ConstantsAscii.ASCII_LOWERCASE_Z));
            _filename = aux_file.Replace(".gml", "_" + asciChars + ".gml");
            _projection = projection;

            FileInfo infoFile = new FileInfo(_filename);
            // OpenWrite does not truncate an existing file, so SetLength trims any longer leftover
            // content after the buffer is written.
            FileStream stream = infoFile.OpenWrite();
            stream.Write(bts, 0, bts.Length);
            stream.SetLength(bts.Length);
            stream.Close();
        }

		#endregion

		#region Events
        /// <summary>
        /// Raised only by the shapefile branch of ReportLayer, with the total feature count and the
        /// index reached.
        /// </summary>
        public event VectorFileReaderProgressUpdateEventHandler VectorFileReaderProgressUpdate;

        /// <summary>
        /// Subclasses may override this to see every progress update before the handlers run.
        /// </summary>
        protected virtual void OnVectorFileReaderProgressUpdate(VectorFileReaderProgressUpdateEventArgs e)
        {
            //Instead of directly calling the event delegates,  
            //Call them from here.  This lets the base class do preprocessing  
            //Some people do the event trigger in a protected virtual method.  
            if (VectorFileReaderProgressUpdate != null)
                VectorFileReaderProgressUpdate(this, e);
        }

        public event ShapeLoadingEventHandler ShapeLoading;
        /// <summary>
        /// Raised by the Projection setter after the data has been re-read in the new projection.
        /// </summary>
        public event ProjectionChangedEventHandler ProjectionChanged;

        protected void OnShapeLoading(ShapeLoadingEventArgs e)
        {
            if (ShapeLoading != null)
                ShapeLoading(this, e);
        }

        protected void OnProjectionChanged(ProjectionEventArgs e)
        {
            if (ProjectionChanged != null)
                ProjectionChanged(this, e);
        }
		#endregion

		#region Public members
        //projection of the file
        protected ProjectionOsr _projection;

        /// <summary>
        /// Read sets _projection directly for URL sources, so the setter's re-read and event do not
        /// run there.
        /// </summary>
        public ProjectionOsr Projection
        {
            get { return _projection; }
            set 
            { 
                // Assigning a different projection re-reads the whole source and then raises
                // ProjectionChanged. Assigning an equal projection does nothing. A reader with no
                // projection yet always takes the new one.
                if (_projection == null || !_projection.Equals(value))
                {
                    _projection = value;
                    Read();
                    OnProjectionChanged(new ProjectionEventArgs(value));
                }
            }
        }

        //attribute names found on the geometry file.
        private List<string> _MetadataFields = new List<string>();
        /// <summary>
        /// LoadMetadataFields returns this list at once when it is non-empty, without touching the
        /// file.
        /// </summary>
        public List<string> MetadataFields { get { return _MetadataFields; } set { _MetadataFields = value; } }

        //bounds within which the file will be read. May be null.
        private Bounds _bounds;
        
        public Bounds Bounds
        {
            get { return _bounds; }
            set { _bounds = value; }
        }

        //array of options to pass to the webservice. May be null.
        private string[] _filterOptions;

        public string[] FilterOptions
        {
            get { return _filterOptions; }
            set { _filterOptions = value; }
        }

        //geometries read from the file
        protected System.Collections.ObjectModel.ReadOnlyCollection<Mivolor.Controls.Geometries.Geometry> _geometries;

        /// <summary>
        /// Retrieves the geometries of the file
        /// </summary>
        public System.Collections.ObjectModel.ReadOnlyCollection<Mivolor.Controls.Geometries.Geometry> Geometries { get { return _geometries; } }

        //File path
        private string _filename;
        /// <summary>
        /// Retrieves the path of the file
        /// </summary>
        public string FilePath { get { return _filename; } }

        /// <summary>
        /// True between a successful PrepareAttributesRead and the next FinalizeAttributesRead. The
        /// two methods refuse to run twice in a row, and getAttributes prepares lazily when this is
        /// false.
        /// </summary>
        private bool _attributesPrepared               = false;

        /// <summary>
        /// Upper limit on how many layers are sampled for encoding detection.
        /// PerformPrepareAttributesRead lowers it to the layer count when there are fewer layers,
        /// and that lower value stays for later calls on this instance.
        /// </summary>
        private int _HOW_MANY_LAYERS_USE_TO_DETERMINE_ENCODING     = 10;
        /// <summary>
        /// At most this many features per sampled layer contribute their string fields to the
        /// encoding sample.
        /// </summary>
        private int _HOW_MANY_FEATURES_USE_TO_DETERMINE_ENCODING   = 40;
        /// <summary>
        /// Maximum number of candidate encodings requested from EncodingTools.DetectInputCodepages.
        /// </summary>
        private int _HOW_MANY_SUGGESTIONS_OF_ENCODING_SEARCH       = 64;

        private Encoding            _DetectedEncoding              = null;
        /// <summary>
        /// The layers and their data source stay open between prepare and finalize. The layers
        /// belong to _attributesPrepared_ds and are cleared together with it in
        /// PerformFinalizeAttributesRead.
        /// </summary>
        private List<OSGeo.OGR.Layer> _attributesPrepared_layers   = new List<OSGeo.OGR.Layer>();
        private DataSource          _attributesPrepared_ds         = null;

        /// <summary>
        /// Set by ReadFromWKT. While true, Read does nothing, so the WKT geometry is not replaced
        /// by a file read, including one triggered by the Projection setter.
        /// </summary>
        private bool _IsLoadedFromWKT = false;
		#endregion
		
        /// <summary>
        /// A case-insensitive "http" anywhere in the path, not only at its start, selects the WFS
        /// reader. Everything else is opened as a file through OGR.
        /// </summary>
        public virtual void Read()
        {
            if (!_IsLoadedFromWKT)
            {
			    if (_filename.ToLower().IndexOf("http") > -1)
			    {
				    Mivolor.Controls.Vector.WFSGdal vectorReader = new Mivolor.Controls.Vector.WFSGdal(_filename, _bounds, _filterOptions);
				    vectorReader.readWFS();
				    _geometries = vectorReader.Geometries;
				    _projection = vectorReader.Projection;
			    }
			    else
			    {
				    readFile();
			    }
            }
        }

        /// <summary>
        /// Parses the WKT in EPSG 4326 and converts it to EPSG 3785. It stores a single geometry
        /// whose shape id is p_GeometryId, sets Bounds to that geometry's bounds, and makes later
        /// Read calls no-ops.
        /// </summary>
        public void ReadFromWKT(string p_WKT, int p_GeometryId)
        {
            lock (lockObject)
            {
                List<Mivolor.Controls.Geometries.Geometry> geometries;
                SpatialReference src = new SpatialReference("");
                src.ImportFromEPSG(4326);
                SpatialReference dst = new SpatialReference("");
                dst.ImportFromEPSG(3785);

                OSGeo.OGR.Geometry geom = Ogr.CreateGeometryFromWkt(ref p_WKT, src);
                geometries = new List<Mivolor.Controls.Geometries.Geometry>();
                // getGeometry returns null when the type is unsupported or projection fails.
                // Indexing geometries[0].Bounds on the next line then throws
                // NullReferenceException.
                geometries.Add(getGeometry(geom, p_GeometryId, new Mivolor.Controls.Projections.ProjectionConverter(src, dst)));
                
                _bounds = geometries[0].Bounds;
                _geometries = geometries.AsReadOnly();

                _IsLoadedFromWKT = true;
            }
        }

        /// <summary>
        /// Opens the source read-only (update flag 0). Every layer is appended to one shared list,
        /// and _geometries is replaced only when all layers finish. Any exception, including the
        /// one ReportLayer throws for a failed non-shapefile feature, is logged, and the previous
        /// geometries are kept.
        /// </summary>
        public void readFile()
        {
            try
            {
                lock (lockObject)
                {
                    // Driver registration must come before Ogr.Open, or no driver can recognise
                    // the file.
                    Ogr.RegisterAll();
                    DataSource ds = Ogr.Open(_filename, 0);
                    if (ds == null)
                    {
                        ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error opening vector file " + _filename);
                        return;
                    }
                    Driver dr = ds.GetDriver();
                    if (dr == null)
                    {
                        ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error loading vector file driver" + _filename);
                        return;
                    }

                    List<Mivolor.Controls.Geometries.Geometry> geometries = new List<Mivolor.Controls.Geometries.Geometry>();

                    for (int iLayer = 0; iLayer < ds.GetLayerCount(); iLayer++)
                    {
                        OSGeo.OGR.Layer l = ds.GetLayerByIndex(iLayer);
                        ReportLayer(geometries, l);
                    }

                    _geometries = geometries.AsReadOnly();
                    ds.Dispose();
                }
            }
            catch (Exception e)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error reading vector file " + _filename + ": " + e.Message);
            }
        }

        /// <summary>
        /// Appends the layer's features to the caller's list as geometries converted from
        /// this.Projection to spherical Mercator. The two branches differ in error handling:
        /// shapefiles skip bad features and log them, while other formats abort at the first
        /// feature that fails to convert.
        /// </summary>
        public void ReportLayer(List<Mivolor.Controls.Geometries.Geometry> geometries, OSGeo.OGR.Layer layer)
        {
            lock (lockObject)
            {
                FeatureDefn layerDef = layer.GetLayerDefn();
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_INFO, "Layer to load: " + layerDef.GetName() + ", Feature Count:" + layer.GetFeatureCount(1));

                Mivolor.Controls.Projections.ProjectionConverter prjConv = new Mivolor.Controls.Projections.ProjectionConverter(this.Projection, ProjectionOsr.SphericalMercator);

                // The check uses the extension of the reader's file name, not the layer's driver,
                // so a .shp path chooses this branch for all its layers.
                if (Path.GetExtension(_filename).ToLower() == ".shp") // for SHP files, get the layer's features sequentially and clear them from memory progressively in order to control memory usage
                {
                    // The loop runs exactly the forced feature count. Each step takes the next
                    // feature, so the feature order follows the reading cursor and not the FID.
                    int layerFeaturesNumber = layer.GetFeatureCount(1);
                    // Progress fires whenever the counter passes this value, which is once every
                    // freqProgressUpdate + 2 features. For example, 250 features give 2, so
                    // updates come at features 3, 7, 11 and so on. Under 100 features it is 0, and
                    // every second feature reports.
                    int freqProgressUpdate = layerFeaturesNumber / 100;
                    int i = 0;
                    for (int iFeature = 0; iFeature < layerFeaturesNumber; iFeature++)
                    {
                        try
                        {
                            OSGeo.OGR.Feature feat = layer.GetNextFeature();
                            Mivolor.Controls.Geometries.Geometry geom = ReportFeature(feat, layerDef, prjConv);
                            if (i > freqProgressUpdate)
                            {
                                i = 0;
                                OnVectorFileReaderProgressUpdate(new VectorFileReaderProgressUpdateEventArgs(layerFeaturesNumber, iFeature));
                            }
                            else i++;
                            feat.Dispose();

                            // A null result raises an exception inside the try, so the catch below
                            // logs it and the loop moves on to the next feature.
                            if (geom != null) geometries.Add(geom);
                            else throw new Exception("Coordinate Reference System transformation error!");
                        }
                        catch (OutOfMemoryException e)
                        {
                            // Memory exhaustion is logged with how many features were loaded. The
                            // loop then continues with the next feature instead of stopping.
                            ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "No enough memory to load all file " + _filename + ": Loaded " + iFeature + " of " + layer.GetFeatureCount(1) + " geometries. " + e.Message);
                        }
                        catch (Exception e)
                        {
                            ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Geometry Error reading vector file " + _filename + ": " + e.Message);
                        }
                    }
                    // A final update reports completion (count of count), whatever happened to
                    // individual features.
                    OnVectorFileReaderProgressUpdate(new VectorFileReaderProgressUpdateEventArgs(layerFeaturesNumber, layerFeaturesNumber));
                    layer.ResetReading();
                }
                else 
                {
                    // Rewinds the cursor first, because an earlier pass over this layer may have
                    // left it at the end.
                    layer.ResetReading();
                    OSGeo.OGR.Feature feat;
                    while ((feat = layer.GetNextFeature()) != null)
                    {
                        // Features with no geometry are skipped silently and do not count as
                        // errors.
                        if (feat.GetGeometryRef() == null) { feat.Dispose(); continue; }
                        Mivolor.Controls.Geometries.Geometry geom = ReportFeature(feat, layerDef, prjConv);
                        feat.Dispose();

                        // Unlike the shapefile branch, this exception is not caught here. It ends
                        // the whole readFile call.
                        if (geom != null) geometries.Add(geom);
                        else throw new Exception("Coordinate Reference System transformation error!");
                    }
                }
            }
        }

        /// <summary>
        /// The feature's FID becomes the geometry's shape id, and getAttributes later uses the same
        /// number to find the feature's attributes again.
        /// </summary>
        public Mivolor.Controls.Geometries.Geometry ReportFeature(OSGeo.OGR.Feature feat, FeatureDefn def, Mivolor.Controls.Projections.ProjectionConverter prjConv)
        {
            lock (lockObject)
            {
                int iShape = feat.GetFID();
                Mivolor.Controls.Geometries.Geometry geom = getGeometry(feat.GetGeometryRef(), iShape, prjConv);
                feat.Dispose();
                return geom;
            }
        }

        /// <summary>
        /// Maps an OGR geometry onto one of the control's collections tagged with iShape and
        /// projects it with prjConv. It returns null when projection fails or when the type is not
        /// in any case, for example a generic geometry collection, and callers treat null as a
        /// transformation error.
        /// </summary>
        public Mivolor.Controls.Geometries.Geometry getGeometry(OSGeo.OGR.Geometry geom, int iShape, Mivolor.Controls.Projections.ProjectionConverter prjConv)
        {
            lock (lockObject)
            {
                OSGeo.OGR.wkbGeometryType geomType = geom.GetGeometryType();

                switch (geomType)
                {
                    // Unknown and None geometries go down the point path, so they are read as
                    // points.
                    case OSGeo.OGR.wkbGeometryType.wkbUnknown:
                    case OSGeo.OGR.wkbGeometryType.wkbNone:
                    case OSGeo.OGR.wkbGeometryType.wkbPoint:
                    case OSGeo.OGR.wkbGeometryType.wkbPoint25D:
                    case OSGeo.OGR.wkbGeometryType.wkbMultiPoint:
                    case OSGeo.OGR.wkbGeometryType.wkbMultiPoint25D:

                        List<Mivolor.Controls.Geometries.Point> auxPointsList = new List<Mivolor.Controls.Geometries.Point>();
                        // For a multipoint, each part contributes its first vertex. A part with no
                        // vertices of its own gives the first vertex of its first sub-geometry
                        // instead. A plain point has no parts and uses its own first vertex.
                        if (geom.GetGeometryCount() > 0)
                        {
                            for (int i = 0; i < geom.GetGeometryCount(); i++)
                            {
                                OSGeo.OGR.Geometry subGeom = geom.GetGeometryRef(i);
                                if (subGeom != null)
                                {
                                    if (subGeom.GetPointCount() > 0) auxPointsList.Add(new Mivolor.Controls.Geometries.Point(subGeom.GetX(0), subGeom.GetY(0)));
                                    else auxPointsList.Add(new Mivolor.Controls.Geometries.Point(subGeom.GetGeometryRef(0).GetX(0), subGeom.GetGeometryRef(0).GetY(0)));
                                }
                            }
                        }
                        else if (geom != null) auxPointsList.Add(new Mivolor.Controls.Geometries.Point(geom.GetX(0), geom.GetY(0)));
                        // All points of one feature form a single collection. A failed projection
                        // discards the whole feature.
                        Mivolor.Controls.Geometries.AbstractGeometryCollection<Mivolor.Controls.Geometries.Point> newPoints = new Mivolor.Controls.Geometries.AbstractGeometryCollection<Mivolor.Controls.Geometries.Point>(auxPointsList, iShape);
                        if (newPoints.ProjectAnUpdate(prjConv)) return newPoints;
                        return null;

                    case OSGeo.OGR.wkbGeometryType.wkbLineString:
                    case OSGeo.OGR.wkbGeometryType.wkbMultiLineString:
                    case OSGeo.OGR.wkbGeometryType.wkbLineString25D:
                    case OSGeo.OGR.wkbGeometryType.wkbMultiLineString25D:
                    // Each part with sub-geometries becomes one LineString made from its vertices.
                    // A plain LineString or LinearRing has no parts, so the else branch builds one
                    // LineString from its own vertices.
                    case OSGeo.OGR.wkbGeometryType.wkbLinearRing:

                        List<Mivolor.Controls.Geometries.LineString> auxLineStringList = new List<Mivolor.Controls.Geometries.LineString>();
                        if (geom.GetGeometryCount() > 0)
                        {
                            for (int i = 0; i < geom.GetGeometryCount(); i++)
                            {
                                OSGeo.OGR.Geometry subGeographic = geom.GetGeometryRef(i);
                                if (subGeographic != null)
                                {
                                    List<Mivolor.Controls.Geometries.Point> auxPointList = new List<Mivolor.Controls.Geometries.Point>();
                                    if (subGeographic.GetPointCount() >= 0)
                                    {
                                        for (int iPoint = 0; iPoint < subGeographic.GetPointCount(); ++iPoint)
                                        {
                                            Mivolor.Controls.Geometries.Point point = new Mivolor.Controls.Geometries.Point(subGeographic.GetX(iPoint), subGeographic.GetY(iPoint));
                                            auxPointList.Add(point);
                                        }
                                    }
                                    else
                                    {
                                        for (int iPoint = 0; iPoint < subGeographic.GetGeometryRef(0).GetPointCount(); ++iPoint)
                                        {
                                            Mivolor.Controls.Geometries.Point point = new Mivolor.Controls.Geometries.Point(subGeographic.GetGeometryRef(0).GetX(iPoint), subGeographic.GetGeometryRef(0).GetY(iPoint));
                                            auxPointList.Add(point);
                                        }
                                    }
                                    auxLineStringList.Add(new Mivolor.Controls.Geometries.LineString(auxPointList));
                                }
                            }
                        }
                        else
                        {
                            List<Mivolor.Controls.Geometries.Point> auxPointList = new List<Mivolor.Controls.Geometries.Point>();
                            for (int iPoint = 0; iPoint < geom.GetPointCount(); iPoint++)
                            {
                                Mivolor.Controls.Geometries.Point point = new Mivolor.Controls.Geometries.Point(geom.GetX(iPoint), geom.GetY(iPoint));
                                auxPointList.Add(point);
                            }
                            auxLineStringList.Add(new Mivolor.Controls.Geometries.LineString(auxPointList));
                        }
                        Mivolor.Controls.Geometries.AbstractGeometryCollection<Mivolor.Controls.Geometries.LineString> newLines = new Mivolor.Controls.Geometries.AbstractGeometryCollection<Mivolor.Controls.Geometries.LineString>(auxLineStringList, iShape);
                        if (newLines.ProjectAnUpdate(prjConv)) return newLines;
                        return null;

                    // Ring 0 is the outer boundary and every later ring is a hole. A polygon with
                    // no rings reaches the Polygon constructor with a null perimeter.
                    case OSGeo.OGR.wkbGeometryType.wkbPolygon:
                    case OSGeo.OGR.wkbGeometryType.wkbPolygon25D:

                        List<Mivolor.Controls.Geometries.Polygon> auxPolygonList = new List<Mivolor.Controls.Geometries.Polygon>();
                        List<Mivolor.Controls.Geometries.LinearRing> internalRings = new List<Mivolor.Controls.Geometries.LinearRing>();
                        Mivolor.Controls.Geometries.LinearRing perimeterRing = null;
                        if (geom.GetGeometryCount() >= 0)
                        {
                            for (int i = 0; i < geom.GetGeometryCount(); i++)
                            {
                                OSGeo.OGR.Geometry subGeographic = geom.GetGeometryRef(i);
                                if (subGeographic != null)
                                {
                                    List<Mivolor.Controls.Geometries.Point> auxPointList = new List<Mivolor.Controls.Geometries.Point>();
                                    for (int iPoint = 0; iPoint < subGeographic.GetPointCount(); ++iPoint)
                                    {
                                        Mivolor.Controls.Geometries.Point point = new Mivolor.Controls.Geometries.Point(subGeographic.GetX(iPoint), subGeographic.GetY(iPoint));
                                        auxPointList.Add(point);
                                    }
                                    if (i == 0) perimeterRing = new Mivolor.Controls.Geometries.LinearRing(auxPointList);
                                    else internalRings.Add(new Mivolor.Controls.Geometries.LinearRing(auxPointList));
                                }
                            }
                        }
                        else if (geom != null)
                        {
                            List<Mivolor.Controls.Geometries.Point> auxPointList = new List<Mivolor.Controls.Geometries.Point>();
                            for (int iPoint = 0; iPoint < geom.GetPointCount(); ++iPoint)
                            {
                                Mivolor.Controls.Geometries.Point point = new Mivolor.Controls.Geometries.Point(geom.GetX(iPoint), geom.GetY(iPoint));
                                auxPointList.Add(point);
                            }
                            perimeterRing = new Mivolor.Controls.Geometries.LinearRing(auxPointList);
                        }
                        Mivolor.Controls.Geometries.Polygon auxPolygon = null;

                        if (internalRings.Count > 0) auxPolygon = new Mivolor.Controls.Geometries.Polygon(perimeterRing, internalRings, iShape);
                        else auxPolygon = new Mivolor.Controls.Geometries.Polygon(perimeterRing, iShape);
                        // Here the polygon is projected before it is wrapped. The one-element
                        // collection is built only when that projection succeeds.
                        if (auxPolygon.ProjectAnUpdate(prjConv))
                        {
                            auxPolygonList.Add(auxPolygon);
                            return new Mivolor.Controls.Geometries.AbstractGeometryCollection<Mivolor.Controls.Geometries.Polygon>(auxPolygonList, iShape);
                        }
                        return null;

                    // Rebuilds the polygons from rings instead of keeping OGR's part structure.
                    // Shells and holes are sorted into two pools, and holes are then matched to
                    // shells by containment, so a hole can end up on a shell of another part.
                    case OSGeo.OGR.wkbGeometryType.wkbMultiPolygon:
                    case OSGeo.OGR.wkbGeometryType.wkbMultiPolygon25D:

                        List<Mivolor.Controls.Geometries.Polygon> auxMPolygonList = new List<Mivolor.Controls.Geometries.Polygon>();
                        List<Mivolor.Controls.Geometries.LinearRing> internalSubRing = new List<Mivolor.Controls.Geometries.LinearRing>();
                        List<Mivolor.Controls.Geometries.LinearRing> perimeterSubRing = new List<Mivolor.Controls.Geometries.LinearRing>();

                        // Winding of the first part's exterior ring. Every later exterior ring is
                        // compared against it.
                        bool isCCW = false;

                        for (int i = 0; i < geom.GetGeometryCount(); i++)
                        {
                            OSGeo.OGR.Geometry subGeographic = geom.GetGeometryRef(i);
                            if (subGeographic != null)
                            {
                                List<Mivolor.Controls.Geometries.Point> auxPointList = new List<Mivolor.Controls.Geometries.Point>();
                                // Only the exterior ring (index 0) of each part is read here. The
                                // part's interior rings are handled by the loop further down.
                                for (int iPoint = 0; iPoint < subGeographic.GetGeometryRef(0).GetPointCount(); ++iPoint)
                                {
                                    Mivolor.Controls.Geometries.Point point = new Mivolor.Controls.Geometries.Point(subGeographic.GetGeometryRef(0).GetX(iPoint), subGeographic.GetGeometryRef(0).GetY(iPoint));
                                    auxPointList.Add(point);
                                }
                                if (i == 0)
                                {
                                    Mivolor.Controls.Geometries.LinearRing auxSubRing = new Mivolor.Controls.Geometries.LinearRing(auxPointList);
                                    isCCW = auxSubRing.IsCCW();
                                    perimeterSubRing.Add(auxSubRing);
                                }
                                else
                                {
                                    Mivolor.Controls.Geometries.LinearRing auxInSubRing = new Mivolor.Controls.Geometries.LinearRing(auxPointList);
                                    // Rings are split by winding. Rings wound the same way as the
                                    // first ring are taken as outer shells, and rings with the
                                    // opposite winding are taken as holes. The interior rings of
                                    // each part are added as holes below.
                                    if (auxInSubRing.IsCCW() == isCCW) perimeterSubRing.Add(auxInSubRing);
                                    else internalSubRing.Add(auxInSubRing);
                                }
                                // Interior rings of every part go into the hole pool without a
                                // winding test.
                                for (int iRing = 1; iRing < subGeographic.GetGeometryCount(); ++iRing)
                                {
                                    OSGeo.OGR.Geometry holeGeom = subGeographic.GetGeometryRef(iRing);
                                    List<Mivolor.Controls.Geometries.Point> holePoints = new List<Mivolor.Controls.Geometries.Point>();
                                    for (int iPoint = 0; iPoint < holeGeom.GetPointCount(); ++iPoint)
                                    {
                                        holePoints.Add(new Mivolor.Controls.Geometries.Point(holeGeom.GetX(iPoint), holeGeom.GetY(iPoint)));
                                    }
                                    internalSubRing.Add(new Mivolor.Controls.Geometries.LinearRing(holePoints));
                                }
                            }
                        }
                        foreach (Mivolor.Controls.Geometries.LinearRing ring in perimeterSubRing)
                        {
                            Mivolor.Controls.Geometries.Polygon auxPoly = null;
                            // Both the shell and the candidate hole are rebuilt as DotSpatial
                            // rings from their X and Y values, so only 2D coordinates take part in
                            // the Covers test.
                            DotSpatial.Topology.Polygon extent = new DotSpatial.Topology.Polygon(new DotSpatial.Topology.LinearRing(getCoordinates(ring.Vertices)));
                            List<Mivolor.Controls.Geometries.LinearRing> internalRingsContained = new List<Mivolor.Controls.Geometries.LinearRing>();
                            foreach (Mivolor.Controls.Geometries.LinearRing internalRing in internalSubRing)
                            {
                                DotSpatial.Topology.LinearRing other = new DotSpatial.Topology.LinearRing(getCoordinates(internalRing.Vertices));
                                // A hole is attached to every shell whose area covers it, using
                                // DotSpatial topology on the unprojected coordinates. A hole that
                                // no shell covers is dropped.
                                if (extent.Covers(other)) internalRingsContained.Add(internalRing);
                            }

                            if (internalRingsContained.Count > 0) auxPoly = new Mivolor.Controls.Geometries.Polygon(ring, internalRingsContained, iShape);
                            else auxPoly = new Mivolor.Controls.Geometries.Polygon(ring, iShape);
                            auxMPolygonList.Add(auxPoly);
                        }
                        // All rebuilt polygons share this feature's shape id and are projected
                        // together. If that projection fails, the whole feature is dropped.
                        Mivolor.Controls.Geometries.AbstractGeometryCollection<Mivolor.Controls.Geometries.Polygon> newPolygons = new Mivolor.Controls.Geometries.AbstractGeometryCollection<Mivolor.Controls.Geometries.Polygon>(auxMPolygonList, iShape);
                        if (newPolygons.ProjectAnUpdate(prjConv)) return newPolygons;
                        return null;
                }
                return null;
            }
        }

        /// <summary>
        /// Returns 0 on success and -1 on failure. A second call without FinalizeAttributesRead in
        /// between is refused with -1 and leaves the open data source as it is.
        /// </summary>
        public int PrepareAttributesRead() 
        {
            if (!_attributesPrepared)
            {
                if (PerformPrepareAttributesRead() != 0) return -1;
                _attributesPrepared = true;
                return 0;
            }
            else
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "FinalizeAttributesRead: Attributes were already prepared" + _filename);
                return -1;
            }
        }
        
        /// <summary>
        /// Closes the data source opened by PrepareAttributesRead and resets the flag. Calling it
        /// when nothing is prepared only logs.
        /// </summary>
        public void FinalizeAttributesRead()
        {
            if (_attributesPrepared)
            {
                PerformFinalizeAttributesRead();
                _attributesPrepared = false;
            }
            else ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "FinalizeAttributesRead: Attributes are not prepared" + _filename);
        }

        /// <summary>
        /// Opens the file just to list field names and closes it again. It uses neither lockObject
        /// nor the prepared data source.
        /// </summary>
        public List<string> LoadMetadataFields()
        {
            // When MetadataFields already holds names, they are returned without opening the file.
            if (MetadataFields.Count > 0) return MetadataFields;
  
            List<string> metadataFields = new List<string>();
            try
            {
                Ogr.RegisterAll();
                DataSource metaDs = Ogr.Open(_filename, 0);

                if (metaDs == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error opening shapefile " + _filename);
                    // On this failure path and the ones below, the empty list is stored as well as
                    // returned. It is still empty, so the next call tries the file again.
                    MetadataFields = metadataFields;
                    return metadataFields;
                }
                Driver dr = metaDs.GetDriver();
                if (dr == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error loading shapefile driver" + _filename);
                    metaDs.Dispose();
                    MetadataFields = metadataFields;
                    return metadataFields;
                }
                if (metaDs.GetLayerCount() > 0)
                {
                    for (int iLayer = 0; iLayer < metaDs.GetLayerCount(); iLayer++)
                    {
                        OSGeo.OGR.Layer layer = metaDs.GetLayerByIndex(iLayer);
                        layer.ResetReading();
                        OSGeo.OGR.Feature feat = layer.GetNextFeature();
                        FeatureDefn layerDef = layer.GetLayerDefn();
                        // Field names come from the definition of each layer, so names repeated
                        // across layers appear more than once. The combined list is sorted.
                        for (int iField = 0; iField < layerDef.GetFieldCount(); iField++)
                        {
                            FieldDefn fdef = layerDef.GetFieldDefn(iField);
                            metadataFields.Add(fdef.GetNameRef());
                        }
                    }
                }
                metaDs.Dispose();
                // Sorting uses the current culture's string comparison.
                metadataFields.Sort();
                return metadataFields;
            }
            catch (Exception e)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, e.ToString());
                MetadataFields = metadataFields;
                return metadataFields;
            }
        }

        /// <summary>
        /// Opens the data source that getAttributes keeps using and decides on one encoding for its
        /// text. The sample is the UTF-8 bytes of string fields from up to 10 layers and 40
        /// features each. Returns 0 when at least one layer exists and -1 otherwise.
        /// </summary>
        public int PerformPrepareAttributesRead()
        {
            try
            {
                lock (GDAL_LOCKER)  
                {
                    Ogr.RegisterAll();
                    _attributesPrepared_ds = Ogr.Open(_filename, 0);

                    if (_attributesPrepared_ds == null)
                    {
                        ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error opening shapefile " + _filename);
                        _attributesPrepared_layers.Clear();
                        _DetectedEncoding = null;
                        _attributesPrepared_ds = null;
                        return -1;
                    }
                    Driver dr = _attributesPrepared_ds.GetDriver();
                    if (dr == null)
                    {
                        ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error loading shapefile driver" + _filename);
                        _attributesPrepared_layers.Clear();
                        _DetectedEncoding = null;
                        _attributesPrepared_ds = null;
                        return -1;
                    }
                    if (_attributesPrepared_ds.GetLayerCount() > 0)
                    {
                        for (int iLayer = 0; iLayer < _attributesPrepared_ds.GetLayerCount(); iLayer++)
                        {
                            _attributesPrepared_layers.Add(_attributesPrepared_ds.GetLayerByIndex(iLayer));
                        }
                        
                        // For example, a file with 3 layers lowers the limit from 10 to 3, so
                        // indexing the layer list below stays in range.
                        if (_attributesPrepared_layers.Count < _HOW_MANY_LAYERS_USE_TO_DETERMINE_ENCODING) _HOW_MANY_LAYERS_USE_TO_DETERMINE_ENCODING = _attributesPrepared_layers.Count;

                        List<byte> sampleBytes = new List<byte>();

                        for (int iLayer = 0; iLayer < _HOW_MANY_LAYERS_USE_TO_DETERMINE_ENCODING; ++iLayer)
                        {
                            _attributesPrepared_layers[iLayer].ResetReading();
                            bool keepGoing = true;
                            int iFeat = 0;
                            OSGeo.OGR.Feature feat;
                            while ((feat = _attributesPrepared_layers[iLayer].GetNextFeature()) != null && keepGoing != false)
                            {
                                FeatureDefn layerDef = _attributesPrepared_layers[iLayer].GetLayerDefn();

                                if (feat != null)
                                {
                                    for (int iField = 0; iField < feat.GetFieldCount(); iField++)
                                    {
                                        FieldDefn fdef = layerDef.GetFieldDefn(iField);

                                        if (fdef.GetFieldType() == OSGeo.OGR.FieldType.OFTString)
                                        {
                                            string orig = feat.GetFieldAsString(iField);
                                            // OGR gives back decoded strings, so the sample is
                                            // their re-encoding as UTF-8 bytes, not the raw bytes
                                            // stored in the file.
                                            sampleBytes.AddRange(System.Text.Encoding.UTF8.GetBytes(orig));
                                        }
                                    }
                                    iFeat++;
                                    if (_HOW_MANY_FEATURES_USE_TO_DETERMINE_ENCODING <= iFeat) keepGoing = false;
                                }
                            }
                        }
                        _DetectedEncoding = null;
                        // UTF-8 is chosen whenever it is among the suggestions, however it ranks.
                        // Otherwise the single best guess is used, and UTF-8 is the last default,
                        // so _DetectedEncoding is never null after success.
                        Encoding[] allEnc = EncodingTools.DetectInputCodepages(sampleBytes.ToArray(), _HOW_MANY_SUGGESTIONS_OF_ENCODING_SEARCH);
                        foreach (Encoding enc in allEnc)
                        {
                            ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_INFO, "Valid encodings founded: " + enc.EncodingName + "," + enc.CodePage + "," + enc.BodyName);
                            // This compares references against the shared Encoding.UTF8 instance,
                            // so it matches only if the detector returns that same object.
                            if (enc == System.Text.Encoding.UTF8)
                            {
                                _DetectedEncoding = enc;
                            }
                        }
                        if (_DetectedEncoding == null) _DetectedEncoding = EncodingTools.DetectInputCodepage(sampleBytes.ToArray());
                        if (_DetectedEncoding == null) _DetectedEncoding = Encoding.UTF8;
                        ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_INFO, "Determine codification for vector: " + _DetectedEncoding.EncodingName + "," + _DetectedEncoding.CodePage + "," + _DetectedEncoding.BodyName);
                        return 0;
                    }
                    // A data source with no layers resets the prepared state and reports failure.
                    _attributesPrepared_layers.Clear();
                    _DetectedEncoding = null;
                    _attributesPrepared_ds = null;
                    return -1;
                }
            }
            catch(Exception e)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, e.ToString());
                return -1;
            }
        }

        /// <summary>
        /// Safe to call when nothing is open. It disposes the data source only if one exists, and
        /// always clears the layer list and encoding.
        /// </summary>
        public void PerformFinalizeAttributesRead()
        {
            if (_attributesPrepared_ds != null) _attributesPrepared_ds.Dispose();
            _attributesPrepared_layers.Clear();
            _DetectedEncoding = null;
            _attributesPrepared_ds = null;
        }

        /// <summary>
        /// Looks up the feature whose FID equals iShape, the shape id getGeometry stored. Layers
        /// are tried in order, and the first one that returns a feature supplies the attributes.
        /// Returns null if preparation fails, no layer has that FID, or an exception occurs.
        /// </summary>
        public List<Mivolor.Controls.Vector.Parameter> getAttributes(int iShape)
        {
            try
            {
				
				if (!_attributesPrepared)
				{
					if (this.PrepareAttributesRead() != 0) return null;
				}

				if (_attributesPrepared_layers.Count == 0) return null;

                for (int iLayer = 0; iLayer < _attributesPrepared_layers.Count; iLayer++)
                {
                    _attributesPrepared_layers[iLayer].ResetReading();
                    FeatureDefn layerDef = _attributesPrepared_layers[iLayer].GetLayerDefn();
                    // Random access by FID. The ResetReading before it keeps the layer's
                    // sequential cursor from affecting the lookup.
                    OSGeo.OGR.Feature feat = _attributesPrepared_layers[iLayer].GetFeature(iShape);

                    if (feat != null)
                    {
                        List<Mivolor.Controls.Vector.Parameter> res = new List<Mivolor.Controls.Vector.Parameter>();

                        int iField;
                        int nFields = feat.GetFieldCount();
                        // One Parameter per field, in the layer's field order, named after the
                        // field definition.
                        for (iField = 0; iField < nFields; iField++)
                        {
                            FieldDefn fdef = layerDef.GetFieldDefn(iField);

                            Mivolor.Controls.Vector.Parameter param = new Mivolor.Controls.Vector.Parameter(fdef.GetNameRef());

                            OSGeo.OGR.FieldType result = fdef.GetFieldType();
                            if (result == OSGeo.OGR.FieldType.OFTString)
                            {
                                param.TYPE = Mivolor.Controls.Vector.ParameterType.STRINGTYPE;
                                string orig = feat.GetFieldAsString(iField);
                                // OGR hands the text over already decoded, so it is kept as it
                                // is; the detected encoding is only reported.
                                param.VALUE = orig;
                            }
                            else if (result == OSGeo.OGR.FieldType.OFTInteger)
                            {
                                param.TYPE = Mivolor.Controls.Vector.ParameterType.INTEGERTYPE;
                                string dat = feat.GetFieldAsString(iField);
                                int tmp = 0;
                                // Empty or unparsable integer text becomes "0". For example, ""
                                // and "12a" both give "0", and "42" stays "42".
                                if (dat == string.Empty || int.TryParse(dat, out tmp) == false) param.VALUE = "0";
                                else param.VALUE = dat;
                            }
                            else if (result == OSGeo.OGR.FieldType.OFTReal)
                            {
                                param.TYPE = Mivolor.Controls.Vector.ParameterType.DOUBLETYPE;
                                double dato = feat.GetFieldAsDouble(iField);
                                // double.ToString uses the current culture, so 1.5 can come out as
                                // "1,5" where the decimal separator is a comma.
                                param.VALUE = dato.ToString();
                            }
                            else if (result == OSGeo.OGR.FieldType.OFTDate)
                            {
                                param.TYPE = Mivolor.Controls.Vector.ParameterType.DATETYPE;
                                string dato = feat.GetFieldAsString(iField);
                                param.VALUE = dato;
                            }
                            else
                            {
                                param.TYPE = Mivolor.Controls.Vector.ParameterType.INVALIDTYPE;
                                param.VALUE = feat.GetFieldAsString(iField);
                            }
                            res.Add(param);
                        }
						if (!_attributesPrepared)
						{
							this.PerformFinalizeAttributesRead();
						}						
                        return res;
                    }
                }
                // Reached when prepared layers exist but none of them has a feature with this FID.
                return null;
            }
            catch (Exception e)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error reading shapefile " + _filename + ": " + e.Message);
                return null;
            }
        }

        /// <summary>
        /// Returns the spatial reference of the first layer that has one, as a PROJ.4-based
        /// ProjectionOsr. Returns null when no layer has a reference, the file cannot be opened, or
        /// OGR throws.
        /// </summary>
        public static ProjectionOsr fileProjection(string _filename)
        {
            try
            {
                ProjectionOsr proj = null;
                lock (lockObject)
                {
                    Ogr.RegisterAll();
                    DataSource ds = Ogr.Open(_filename, 0);
                    if (ds == null)
                    {
                        ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error opening vector file " + _filename);
                        return null;
                    }
                    Driver dr = ds.GetDriver();
                    if (dr == null)
                    {
                        ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error loading vector file driver" + _filename);
                        return null;
                    }
                    for (int iLayer = 0; iLayer < ds.GetLayerCount(); iLayer++)
                    {
                        OSGeo.OGR.Layer l = ds.GetLayerByIndex(iLayer);
                        SpatialReference src = l.GetSpatialRef();
                        if (src != null)
                        {
                            string proj4Str = "";
                            src.ExportToProj4(out proj4Str);
                            proj = new ProjectionOsr(ProjectionOsr.DefType.PROJ4, proj4Str);
                            break;
                        }
                    }
                    ds.Dispose();
                }
                return proj;
            }
            catch (Exception e)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error reading vector file " + _filename + ": " + e.Message);
                return null;
            }
        }

        /// <summary>
        /// Converts the first layer's extent corners to spherical Mercator. It returns OVERFLOW
        /// when either corner falls outside the accepted range, EXCEPTION when the file cannot be
        /// opened or something throws, and SUCCESS otherwise.
        /// </summary>
        public static Mivolor.Controls.OperationResult checkVectorProjection (string _filename, ProjectionOsr srcPrj)
        {
            try
            {
                lock (lockObject)
                {
                    Ogr.RegisterAll();
                    DataSource ds = Ogr.Open(_filename, 0);
                    if (ds == null)
                    {
                        ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error opening vector file " + _filename);
                        return OperationResult.EXCEPTION;
                    }
                    Driver dr = ds.GetDriver();
                    if (dr == null)
                    {
                        ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error loading vector file driver" + _filename);
                        return OperationResult.EXCEPTION;
                    }

                    // Only layer 0 is examined. Other layers of the file are not checked.
                    OSGeo.OGR.Layer l = ds.GetLayerByIndex(0);
                    OSGeo.OGR.Envelope ext = new OSGeo.OGR.Envelope();
                    l.GetExtent(ext, 0);
                    
                    DotSpatial.Topology.Coordinate coor = new DotSpatial.Topology.Coordinate(ext.MinX, ext.MinY, 0);

                    // The maximum corner is tested only if the minimum corner passed, so one
                    // failing corner is enough for OVERFLOW.
                    bool check = VectorFileReader.checkProjection(coor, srcPrj);
                    if (check)
                    {
                        coor = new DotSpatial.Topology.Coordinate(ext.MaxX, ext.MaxY, 0);
                        check = VectorFileReader.checkProjection(coor, srcPrj);
                    }
                    ds.Dispose();
                    if (!check) return OperationResult.OVERFLOW;
                }
                return OperationResult.SUCCESS;
            }
            catch (Exception e)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error checking vector file " + _filename + " projection " + srcPrj.Proj4 + ": " + e.Message);
                return OperationResult.EXCEPTION;
            }
        }

        /// <summary>
        /// Copies only X and Y. Any Z in the coordinates is not carried over.
        /// </summary>
        public static List<Mivolor.Controls.Geometries.Point> getPoints(Coordinate[] coors)
        {
            List<Mivolor.Controls.Geometries.Point> list = new List<Mivolor.Controls.Geometries.Point>();
            foreach (Coordinate coor in coors)
            {
                list.Add(new Mivolor.Controls.Geometries.Point(coor.X, coor.Y));
            }
            return list;
        }

        /// <summary>
        /// Builds DotSpatial coordinates from X and Y only, with Z left at the Coordinate default.
        /// getGeometry uses this for the containment test between rings.
        /// </summary>
        public static Coordinate[] getCoordinates (List<Mivolor.Controls.Geometries.Point> pts)
        {
            Coordinate[] a = new Coordinate[pts.Count];
            for (int i = 0; i < pts.Count; i++)
            {
                a[i] = new Coordinate(pts[i].X, pts[i].Y);
            }
            return a;
        }

        /// <summary>
        /// True only if conversion succeeds and both converted values are within 2e+07 in absolute
        /// value. For example, a result of (1e6, 3e7) gives false because |3e7| &gt; 2e+07. Any
        /// conversion exception also gives false.
        /// </summary>
        protected static bool checkProjection(Coordinate coor, ProjectionOsr srcProj)
        {
            try
            {
                Mivolor.Controls.Projections.ProjectionConverter pp = new Mivolor.Controls.Projections.ProjectionConverter(srcProj, ProjectionOsr.SphericalMercator);
                double[] coorCheck = new double[3] { coor.X, coor.Y, 0 };
                coorCheck = pp.convert(coorCheck);
                pp.Dispose();

                if (Math.Abs(coorCheck[0]) > 2e+07 || Math.Abs(coorCheck[1]) > 2e+07) return false;
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Returns false as soon as one character takes 2 bytes in UTF-8 and more than 2 in
        /// GB18030. Otherwise it returns true, including for an empty string.
        /// </summary>
        public static bool IsUnicode(string input)
        {
            foreach (Char c in input)
            {
                string charStr = c.ToString();
                Encoding u16 = Encoding.GetEncoding("UTF-8");
                Encoding u32 = Encoding.GetEncoding("GB18030");

                if (u16.GetByteCount(charStr) == 2 && u32.GetByteCount(charStr) > 2) return false;
            }
            return true;
        }
        /// <summary>
        /// Runs on the layer's thread through Invoke with a WinForms MethodInvoker. The layer's
        /// features are always deleted first, even when Geometries is null. Each geometry becomes a
        /// Feature that refers back to this reader, and a repaint is requested at the end.
        /// </summary>
        public void DumpIntoLayer(VectorLayer layer)
        {
            layer.Invoke(new MethodInvoker(delegate
            {
                layer.DeleteAllFeatures();

                System.Collections.ObjectModel.ReadOnlyCollection<Mivolor.Controls.Geometries.Geometry> geoms = this.Geometries;
                if (geoms != null)
                {
                    foreach (Mivolor.Controls.Geometries.Geometry g in geoms)
                    {
                        layer.AddFeature(new Feature(g, this));
                    }
                }
                layer.EmitRequestRepaint();
            }));
        }

        /// <summary>
        /// Deletes every file in the temp directory whose name starts with the prefix, including
        /// files from other readers or processes. A file that raises IOException, for example one
        /// still open, is skipped, but other exceptions such as UnauthorizedAccessException
        /// propagate.
        /// </summary>
        public static void deleteTempFiles()
        {
            string[] files = Directory.GetFiles(System.IO.Path.GetTempPath(), tempFileSuffix + "*");
            for (int i = 0; i < files.Length; i++)
            {
                try
                {
                    FileInfo info = new FileInfo(files[i]);
                    info.Delete();
                }
                catch (IOException) { }
            }
        }
    }
}
