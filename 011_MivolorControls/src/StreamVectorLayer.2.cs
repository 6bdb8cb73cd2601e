/*
 * Shows a vector file read through GDAL/OGR as a map layer, keeping in memory only an R-tree of
 * feature envelopes and the styling lists, not the geometries. OpenVectorFile must run first: it
 * records the path, projection and encoding from the reader, indexes every feature's envelope by
 * FID in the file's own coordinates, and derives the layer bounds in spherical Mercator. On each
 * paint, PaintLayer turns the visible extent back into file coordinates, queries the tree,
 * refetches each hit feature from the file, reprojects it to spherical Mercator through
 * ConvertGeometry and hands it to VectorLayerDrawing, skipping features in the selection list. A
 * double click selects through the same tree plus a buffered intersection test, and the shared
 * lock keeps painting and selection changes from running at the same time. ReadDataFile and
 * ReadDataFile2 build attribute tables, and WriteToFile exports every layer to another format with
 * reprojection and progress events.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Text;
using System.Windows.Media.Imaging;

using Mivolor.Controls.Geometries;
using Mivolor.Controls.Projections;
using Mivolor.Controls.RTree;
using Mivolor.Controls.Utils;
using Mivolor.Controls.Vector;

using href.Utils;

using OSGeo.OGR;
using OSGeo.OSR;

namespace Mivolor.Controls
{
    /// <summary>
    /// The layer rereads geometry and attributes from disk on every paint, selection or table
    /// request; between calls the file is not held open.
    /// </summary>
    public class StreamVectorLayer : VolatileLayer
    {
        #region variables

        /// <summary>
        /// Layer extent in spherical Mercator, returned by ServiceBounds; it is an empty Bounds
        /// until OpenVectorFile or a projection change sets it.
        /// </summary>
        private Bounds _bounds = new Bounds();

        private readonly Map _map;

        /// <summary>
        /// Path passed to Ogr.Open by every reading method; GetGeometryBounds and Intersects return
        /// empty results while it is null.
        /// </summary>
        private string _filename;

        /// <summary>
        /// DotSpatial view of the same file, used by ReadDataFile and to replace label text in
        /// PaintFeatures when present.
        /// </summary>
        private DotSpatial.Data.AttributeTable _attributeTable;

        /// <summary>
        /// Coordinate system of the file; source of every converter to spherical Mercator and
        /// target when map extents are converted back for R-tree queries.
        /// </summary>
        private ProjectionOsr _projection;

        /// <summary>
        /// Union of the layer extents in the file's own coordinates, kept so a projection change
        /// can recompute _bounds without reopening the file; the ProjectionChanged handler does
        /// nothing while it is null.
        /// </summary>
        private Bounds _boundsInFileProj;

        /// <summary>
        /// Lock taken by PaintLayer, SelectGeometries, SelectGeometry and ClearSelection, so a
        /// drawing pass and a change to the selection list do not overlap.
        /// </summary>
        private readonly object _semaphore = new object();

        private RenderTargetBitmap _rtbCache;

        private RenderTargetBitmap _rtbCacheLabels;

        /// <summary>
        /// Name of an integer or real field giving each feature's label rotation; empty by default.
        /// </summary>
        private string _rotationAngleColumn = string.Empty;

        /// <summary>
        /// Label rectangles already placed in the current pass; PaintFeatures starts it afresh and
        /// TextCollision appends to it.
        /// </summary>
        private List<System.Drawing.RectangleF> _rectangleTextCollisions = new List<RectangleF>();

        /// <summary>
        /// Spatial index from feature envelopes, in file coordinates, to FIDs; filled by
        /// OpenVectorFile and queried by PaintFeatures and SelectGeometries.
        /// </summary>
        private RTree<int> _featIndexes = new RTree<int>();

        /// <summary>
        /// The System.Drawing style lists are handed whole to VectorLayerDrawing.DrawGeometry; the
        /// WPF lists further down are converted copies of them.
        /// </summary>
        private List<System.Drawing.Pen> _linePens = new List<System.Drawing.Pen>();

        private List<System.Drawing.Pen> _polygonPens = new List<System.Drawing.Pen>();

        private List<System.Drawing.Brush> _brushes = new List<System.Drawing.Brush>();

        private List<Symbol> _symbols = new List<Symbol>();

        private TextStyle _textStyle = new TextStyle();

        private string _captionColumn;

        private readonly bool _precise;

        private StreamVectorFileReader _vectorFileReader;

        /// <summary>
        /// WPF counterparts of the GDI+ lists; only their first entries are used, through _pen,
        /// _ppen and _brush.
        /// </summary>
        private List<System.Windows.Media.Pen> _advancedLinePens = new List<System.Windows.Media.Pen>();

        private List<System.Windows.Media.Pen> _advancedPolygonPens = new List<System.Windows.Media.Pen>();

        private List<System.Windows.Media.Brush> _advancedBrushes = new List<System.Windows.Media.Brush>();

        /// <summary>
        /// Taken from the reader in OpenVectorFile; ReadDataFile2 runs its own detection only while
        /// this is still null.
        /// </summary>
        private Encoding _DetectedEncoding;

        /// <summary>
        /// Caps on how much text is sampled for encoding detection: up to 10 layers and 40 features
        /// from each; ReadDataFile2 lowers the layer cap to the file's layer count, and the lowered
        /// value stays in the field.
        /// </summary>
        private int _HOW_MANY_LAYERS_USE_TO_DETERMINE_ENCODING = 10;

        private int _HOW_MANY_FEATURES_USE_TO_DETERMINE_ENCODING = 40;

        /// <summary>
        /// Number of candidate encodings requested from EncodingTools.DetectInputCodepages.
        /// </summary>
        private int _HOW_MANY_SUGGESTIONS_OF_ENCODING_SEARCH = 64;

        /// <summary>
        /// Frozen first entries of the WPF line pen, polygon pen and brush lists; freezing makes a
        /// WPF Freezable read-only and usable from other threads.
        /// </summary>
        private System.Windows.Media.Pen _pen;

        private System.Windows.Media.Pen _ppen;

        private System.Windows.Media.Brush _brush;

        /// <summary>
        /// FIDs of selected features; PaintFeatures does not draw them, SelectGeometries replaces
        /// the list and SelectGeometry adds to it.
        /// </summary>
        private List<int> _selfeatIndexes = new List<int>();

        private List<int> _cachedselfeatIndexes = new List<int>();

        /// <summary>
        /// Raised from MapDoubleClick, and only when the click selected at least one feature.
        /// </summary>
        public event FeatureIDSelectedHandler FeatureIDSelectedEvent;

        /// <summary>
        /// Raised from PaintFeatures only while drawing a single-layer .shp file.
        /// </summary>
        public event VectorLayerDrawingProgressUpdateEventHandler VectorLayerDrawingProgressUpdate;

        #endregion

        #region constructor

        /// <summary>
        /// Default styles are chosen from the number of layers already in the map, so consecutive
        /// layers get different colours: with 3 layers present, index 3 gives an Indigo pen and a
        /// translucent Indigo brush.
        /// </summary>
        public StreamVectorLayer(Map map, bool precise)
            : base(map.MapContext)
        {
            _map = map;
            _precise = precise;

            int i = map.GetLayerCount();

            _linePens.Add(GetDefaultPen(i));
            _polygonPens.Add(GetDefaultPen(i));
            _brushes.Add(GetDefaultBrush(i));
            _symbols.Add(GetDefaultSymbol(i));

            // One converted WPF pen goes into both the line and polygon lists, so _pen and _ppen
            // below refer to the same object.
            System.Windows.Media.Pen tpen = DrawingUtils.ConvertPen(GetDefaultPen(i));
            if (tpen != null)
            {
                _advancedLinePens.Add(tpen);
            }
            if (tpen != null)
            {
                _advancedPolygonPens.Add(tpen);
            }
            System.Windows.Media.Brush tbrush = DrawingUtils.ConvertBrush(GetDefaultBrush(i));
            if (tbrush != null)
            {
                _advancedBrushes.Add(tbrush);
            }
            // Indexing [0] relies on the conversions above having succeeded; a null conversion
            // leaves the list empty and this line throws ArgumentOutOfRangeException.
            _pen = _advancedLinePens[0];
            _pen.Freeze();
            _ppen = _advancedPolygonPens[0];
            _ppen.Freeze();
            _brush = _advancedBrushes[0];
            _brush.Freeze();
            // With antialiasing on, PaintLayer switches GDI+ to bilinear interpolation and
            // high-quality smoothing.
            ApplyAntialiasing = true;
        }

        /// <summary>
        /// Caller lists replace the defaults only when non-null and non-empty, and textStyle only
        /// when non-null. The fields are assigned directly, so the WPF lists and _pen, _ppen and
        /// _brush keep the defaults for index i; assign through LinePens, PolygonPens or Brushes to
        /// have the caller's styles converted.
        /// </summary>
        public StreamVectorLayer(string layername, Map map, List<System.Drawing.Pen> linePens, List<System.Drawing.Pen> polygonPens, List<System.Drawing.Brush> brushes, List<Symbol> symbols, TextStyle textStyle, bool precise)
            : base(map.MapContext)
        {
            int i = map.GetLayerCount();

            _map = map;
            _precise = precise;

            _linePens.Add(GetDefaultPen(i));
            _polygonPens.Add(GetDefaultPen(i));
            _brushes.Add(GetDefaultBrush(i));
            _symbols.Add(GetDefaultSymbol(i));

            System.Windows.Media.Pen tpen = DrawingUtils.ConvertPen(GetDefaultPen(i));
            if (tpen != null)
            {
                _advancedLinePens.Add(tpen);
            }
            if (tpen != null)
            {
                _advancedPolygonPens.Add(tpen);
            }
            System.Windows.Media.Brush tbrush = DrawingUtils.ConvertBrush(GetDefaultBrush(i));
            if (tbrush != null)
            {
                _advancedBrushes.Add(tbrush);
            }
            ApplyAntialiasing = true;

            if (linePens != null && linePens.Count > 0)
            {
                _linePens = linePens;
            }
            if (polygonPens != null && polygonPens.Count > 0)
            {
                _polygonPens = polygonPens;
            }
            if (brushes != null && brushes.Count > 0)
            {
                _brushes = brushes;
            }
            if (symbols != null && symbols.Count > 0)
            {
                _symbols = symbols;
            }
            if (textStyle != null)
            {
                _textStyle = textStyle;
            }

            _pen = _advancedLinePens[0];
            _pen.Freeze();
            _ppen = _advancedPolygonPens[0];
            _ppen.Freeze();
            _brush = _advancedBrushes[0];
            _brush.Freeze();
        }


        #endregion


        /// <summary>
        /// Subscribes to the map's double click so MapDoubleClick can select features; Uninitialize
        /// removes the same handler, so the two calls are meant to be paired.
        /// </summary>
        public override void Initialize()
        {
            
            _map.MapDoubleClick += MapDoubleClick;
        }
        
        public override void Uninitialize()
        {
            _map.MapDoubleClick -= MapDoubleClick;
        }
        
        #region opening and writing

        /// <summary>
        /// Detaches from the reader's ProjectionChanged event, if a reader was ever assigned.
        /// </summary>
        ~StreamVectorLayer()
        {
            if (_vectorFileReader != null)
            {
                _vectorFileReader.ProjectionChanged -= streamVectorFileReader_ProjectionChanged;
            }
        }

        /// <summary>
        /// Returns null for every argument; the path is not read.
        /// </summary>
        public StreamVectorFileReader TryOpenCachedVectorFile(string shapeFile)
        {
            return null;
        }

        public void OpenVectorFile(WFSGdal vectorFileReader)
        {
        }

        /// <summary>
        /// Must run before painting, selection, GetGeometryBounds or ReadDataFile2, since they all
        /// rely on the path, projection and R-tree set here. A reopened file adds its envelopes to
        /// the existing tree, because nothing here clears it.
        /// </summary>
        public void OpenVectorFile(StreamVectorFileReader streamVectorFileReader)
        {
            _vectorFileReader = streamVectorFileReader;
            // From now on a projection change on the reader recomputes _bounds through
            // streamVectorFileReader_ProjectionChanged.
            _vectorFileReader.ProjectionChanged += streamVectorFileReader_ProjectionChanged;
            _filename = streamVectorFileReader.FilePath;
            _projection = streamVectorFileReader.Projection;
            _DetectedEncoding = streamVectorFileReader.DetectedEncoding;
            if (_filename != null) _attributeTable = new DotSpatial.Data.AttributeTable(_filename);

            try
            {
                // OGR needs its drivers registered before Ogr.Open can recognise a format, so
                // every method that opens the file calls this first.
                Ogr.RegisterAll();

                // The second argument 0 opens the data source read-only.
                var dataSource = Ogr.Open(_filename, 0);
                if (dataSource == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error opening vector file " + _filename);
                    return;
                }
                var driver = dataSource.GetDriver();
                if (driver == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error loading vector file driver" + _filename);
                    return;
                }

                
                // The first layer whose GetExtent succeeds seeds the bounds and later ones expand
                // them; when no layer reports an extent the default Bounds is kept.
                bool first=true;
                Bounds bounds= new Bounds();

                for (int i = 0; i < dataSource.GetLayerCount(); i++)
                {
                    var layer0 = dataSource.GetLayerByIndex(i);

                    var envelope0 = new Envelope();
                    var e = layer0.GetExtent(envelope0, -1);
                    // GetExtent returns 0 (OGRERR_NONE) on success; a layer whose extent fails is
                    // still indexed below, it just adds nothing to the bounds.
                    if (e == 0)
                    {
                        if (first)
                        {
                            bounds = new Bounds(envelope0.MinX, envelope0.MinY, envelope0.MaxX, envelope0.MaxY);
                            first = false;
                        }
                        else
                        {
                            bounds.Expand(new Bounds(envelope0.MinX, envelope0.MinY, envelope0.MaxX, envelope0.MaxY));
                        }
                    }

                    // Rewinding and clearing any spatial filter makes the loop visit every feature
                    // of the layer from the start.
                    layer0.ResetReading();
                    layer0.SetSpatialFilter(null);
                    int id = 0;
                    OSGeo.OGR.Feature feat;
                    while ((feat = layer0.GetNextFeature()) != null)
                    {
                        // The FID is the only key stored in the tree, so features from all layers
                        // share one index with no record of which layer they came from.
                        id = feat.GetFID();
                        Envelope envelope = new Envelope();
                        OSGeo.OGR.Geometry geom = feat.GetGeometryRef();
                        // Features with no geometry are not indexed, so they are never drawn or
                        // hit by selection.
                        if (geom != null)
                        {
                            geom.GetEnvelope(envelope);
                            AddToRTree(id, new Bounds(envelope.MinX, envelope.MinY, envelope.MaxX, envelope.MaxY));
                        }
                        // Releases the native feature at once rather than waiting for
                        // finalisation.
                        feat.Dispose();
                    }
                }
                dataSource.Dispose();
                // Only the lower-left and upper-right corners are converted, each on its own, so
                // the Mercator bounds are the box spanned by those two converted points.
                _boundsInFileProj = new Bounds(bounds);
                var converter = new ProjectionConverter(streamVectorFileReader.Projection,
                                                        ProjectionOsr.SphericalMercator);
                double[] lb = converter.convert(new[] { bounds.Left, bounds.Bottom });
                double[] rt = converter.convert(new[] { bounds.Right, bounds.Top });
                _bounds = new Bounds(lb[0],
                                     lb[1],
                                     rt[0],
                                     rt[1]);
            }
            catch (Exception e)
            {
                // Errors are logged and swallowed: the tree keeps whatever envelopes were added
                // before the failure and _bounds keeps its previous value.
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error reading vector file " + _filename + ": " + e.Message);
            }


        }


        /// <summary>
        /// Acts only after OpenVectorFile has stored _boundsInFileProj. It adopts the sender and
        /// its new projection, and recomputes _bounds from the stored file-coordinate box; the
        /// R-tree keeps its file coordinates, and later extent conversions use the new projection.
        /// </summary>
        private void streamVectorFileReader_ProjectionChanged(object sender, ProjectionEventArgs e)
        {
            if (_boundsInFileProj != null)
            {
                _vectorFileReader = sender as StreamVectorFileReader;
                _projection = e.Projection;
                var converter = new ProjectionConverter(_projection,
                                                        ProjectionOsr.SphericalMercator);
                double[] lb = converter.convert(new[] { _boundsInFileProj.Left, _boundsInFileProj.Bottom });
                double[] rt = converter.convert(new[] { _boundsInFileProj.Right, _boundsInFileProj.Top });
                _bounds = new Bounds(lb[0],
                                     lb[1],
                                     rt[0],
                                     rt[1]);
            }
        }

        /// <summary>
        /// Builds the table from the DotSpatial attribute table. Column 0 holds the zero-based row
        /// position, not the OGR FID, and IDList is matched against that position. A null or blank
        /// filter keeps every row; otherwise a row is kept when the text of any column contains the
        /// filter, ignoring case, so "ma" keeps a row holding "Madrid".
        /// </summary>
        public DataTable ReadDataFile(string filter, List<int> IDList)
        {
            DataTable result = new DataTable("GeometryProperties");
            try
            {
                // Creates the attribute table here when OpenVectorFile did not.
                if (_attributeTable == null)
                {
                    _attributeTable = new DotSpatial.Data.AttributeTable(_filename);
                }
                var column1 = new DataColumn();
                column1.DataType = typeof(int);
                column1.ColumnName = "Geometry ID";
                column1.AutoIncrement = false;
                column1.Caption = "Geometry ID";
                column1.ReadOnly = false;
                column1.Unique = false;
                result.Columns.Add(column1);

                // Copies name, type and caption of each source column; every copy is writable and
                // non-unique so rows can be added without constraint checks.
                foreach (DataColumn col in _attributeTable.Table.Columns)
                {
                    var column = new DataColumn();
                    column.DataType = col.DataType;
                    column.ColumnName = col.ColumnName;
                    column.AutoIncrement = false;
                    column.Caption = col.Caption;
                    column.ReadOnly = false;
                    column.Unique = false;
                    result.Columns.Add(column);
                }
                bool test = true;
                int i = 0;
                foreach (DataRow row in _attributeTable.Table.Rows)
                {
                    test = true;
                    // i counts rows in table order and serves both as the IDList key and as the
                    // value written to column 0.
                    if (IDList != null && !IDList.Contains(i))
                    {
                        test = false;
                    }
                    if (test)
                    {
                        bool filtering = filter != null && !(filter.Trim() == string.Empty);
                        bool insertarRegistro = false;
                        if (filtering)
                        {
                            for (int j = 0; j < _attributeTable.Table.Columns.Count; j++)
                            {
                                string a = row[j].ToString();
                                // ToUpper here uses the current culture, whereas ReadDataFile2
                                // compares with ToUpperInvariant.
                                if (row[j].ToString().ToUpper().Contains(filter.ToUpper()))
                                {
                                    insertarRegistro = true;
                                    break;
                                }
                            }
                        }
                        else insertarRegistro = true;

                        if (insertarRegistro)
                        {
                            var dataRow = result.NewRow();
                            // Column 0 takes the row position, so source column j lands in result
                            // column j + 1.
                            dataRow[0] = i;
                            for (int j = 0; j < _attributeTable.Table.Columns.Count; j++)
                            {
                                dataRow[j + 1] = row[j];
                            }
                            result.Rows.Add(dataRow);
                        }
                    }
                    i++;
                }
            }
            catch (Exception e)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error reading data of vector file " + _filename + ": " + e.Message);
                // After logging, the exception is rethrown, so callers see the failure instead of
                // a partial table.
                throw;
            }
            return result;
        }

        /// <summary>
        /// Reads attributes straight through OGR across every layer, with column 0 holding each
        /// feature's FID and IDList matched against FIDs. filter must not be null, since
        /// ToUpperInvariant is called on it. An empty filter keeps every row; otherwise a row is
        /// kept when its FID text or any field value contains the filter, ignoring case, so "12"
        /// keeps FID 112 even if no field contains "12".
        /// </summary>
        public DataTable ReadDataFile2(string filter, List<int> IDList)
        {
            DataTable result = new DataTable("GeometryProperties");
            try
            {
                var column1 = new DataColumn();
                column1.DataType = typeof(int);
                column1.ColumnName = "Geometry ID";
                column1.AutoIncrement = false;
                column1.Caption = "Geometry ID";
                column1.ReadOnly = false;
                column1.Unique = false;
                result.Columns.Add(column1);

                Ogr.RegisterAll();

                var dataSource = Ogr.Open(_filename, 0);
                if (dataSource == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error opening data vector file " + _filename);
                    return result;
                }
                var driver = dataSource.GetDriver();
                if (driver == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error loading data vector file driver" + _filename);
                    return result;
                }

                // A data source with no layers returns a table holding only the ID column.
                if (dataSource.GetLayerCount() > 0)
                {
                    if (_DetectedEncoding == null)
                    {
                        if (dataSource.GetLayerCount() < _HOW_MANY_LAYERS_USE_TO_DETERMINE_ENCODING)
                        {
                            _HOW_MANY_LAYERS_USE_TO_DETERMINE_ENCODING = dataSource.GetLayerCount();
                        }

                        // The sample is the UTF-8 bytes of string fields from the first layers and
                        // features, gathered for the encoding detector.
                        List<byte> fieldStrings = new List<byte>();
                        for (int w = 0; w < _HOW_MANY_LAYERS_USE_TO_DETERMINE_ENCODING; w++)
                        {
                            dataSource.GetLayerByIndex(w).ResetReading();
                            bool continueFeatures = true;
                            int n = 0;
                            OSGeo.OGR.Feature feat0;
                            while ((feat0 = dataSource.GetLayerByIndex(w).GetNextFeature()) != null && continueFeatures != false)
                            {
                                FeatureDefn defn0 = dataSource.GetLayerByIndex(w).GetLayerDefn();
                                if (feat0 != null)
                                {
                                    for (int field0 = 0; field0 < feat0.GetFieldCount(); field0++)
                                    {
                                        FieldDefn fd0 = defn0.GetFieldDefn(field0);
                                        if (fd0.GetFieldType() == FieldType.OFTString)
                                        {
                                            string str = feat0.GetFieldAsString(field0);
                                            fieldStrings.AddRange(Encoding.UTF8.GetBytes(str));
                                        }
                                    }
                                    n++;
                                    // n counts features within this layer only; reaching 40 stops
                                    // sampling it and moves on to the next layer.
                                    if (_HOW_MANY_FEATURES_USE_TO_DETERMINE_ENCODING <= n)
                                    {
                                        continueFeatures = false;
                                    }
                                }
                            }
                        }



                        // Every candidate is logged, and UTF-8 is chosen whenever it appears among
                        // them, whatever its position in the list.
                        var auxEncodings = EncodingTools.DetectInputCodepages(fieldStrings.ToArray(), _HOW_MANY_SUGGESTIONS_OF_ENCODING_SEARCH);
                        foreach (var e in auxEncodings)
                        {
                            ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_INFO, string.Format("Valid encodings founded: {0},{1},{2}", e.EncodingName, e.CodePage, e.BodyName));
                            if (e == Encoding.UTF8)
                            {
                                _DetectedEncoding = e;
                            }
                        }

                        // Without UTF-8 among the candidates, the detector's single best guess is
                        // taken, and UTF-8 is the final default if that is also null.
                        if (_DetectedEncoding == null)
                        {
                            _DetectedEncoding = EncodingTools.DetectInputCodepage(fieldStrings.ToArray());
                        }

                        if (_DetectedEncoding == null)
                        {
                            _DetectedEncoding = Encoding.UTF8;
                        }
                        ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_INFO, string.Format("Determine codification for vector: {0},{1},{2}", _DetectedEncoding.EncodingName, _DetectedEncoding.CodePage, _DetectedEncoding.BodyName));


                    }

                    // Columns are added for every layer's fields in turn, and the field list is
                    // taken from each layer's definition. A name repeated in a later layer shares
                    // the first layer's column, and each value goes to the column of its name.
                    for (int u = 0; u < dataSource.GetLayerCount(); u++)
                    {
                        dataSource.GetLayerByIndex(u).ResetReading();
                        OSGeo.OGR.Feature feat = dataSource.GetLayerByIndex(u).GetNextFeature();
                        FeatureDefn defn = dataSource.GetLayerByIndex(u).GetLayerDefn();
                        for (int field = 0; field < defn.GetFieldCount();field++)
                        {
                            FieldDefn fd = defn.GetFieldDefn(field);
                            // Columns already present from an earlier layer are skipped, so a
                            // field name creates one column only.
                            if (result.Columns.Contains(fd.GetNameRef())) continue;
                            var column = new DataColumn();
                            var ct = fd.GetFieldType();
                            // OGR string, integer, real and date-time fields map to string, int,
                            // double and DateTime columns; every other OGR type is stored as a
                            // string.
                            if (ct == FieldType.OFTString)
                            {
                                column.DataType = typeof(string);
                            }
                            else if (ct == FieldType.OFTInteger)
                            {
                                column.DataType = typeof(int);
                            }
                            else if (ct == FieldType.OFTReal)
                            {
                                column.DataType = typeof(double);
                            }
                            else if (ct == FieldType.OFTDateTime)
                            {
                                column.DataType = typeof(DateTime);
                            }
                            else
                            {
                                column.DataType = typeof(string);
                            }
                            column.ColumnName = fd.GetNameRef();
                            column.AutoIncrement = false;
                            column.Caption = fd.GetNameRef();
                            column.ReadOnly = false;
                            column.Unique = false;
                            result.Columns.Add(column);                            
                        }
                    }

                    // Upper-cased once here so each comparison below does not repeat it.
                    string filterUp = filter.ToUpperInvariant();
                    for (int i = 0; i < dataSource.GetLayerCount(); i++)
                    {
                        dataSource.GetLayerByIndex(i).ResetReading();
                        FeatureDefn defn = dataSource.GetLayerByIndex(i).GetLayerDefn();
                        bool test = true;
                        OSGeo.OGR.Feature feat;
                        while ((feat = dataSource.GetLayerByIndex(i).GetNextFeature()) != null)
                        {
                            int fid = feat.GetFID();
                            test = true;
                            // Here IDList is matched against FIDs, whereas ReadDataFile matches it
                            // against row positions.
                            if (IDList != null && !IDList.Contains(fid))
                            {
                                test = false;
                            }
                            if (test)
                            {
                                int iFields = feat.GetFieldCount();
                                // OGR reports -1 for a feature without an FID, so only features
                                // with a real FID become rows.
                                if (fid >= 0)
                                {
                                    // filtering set to true means the row will be kept; it starts
                                    // true only for an empty filter.
                                    bool filtering = filter == string.Empty;
                                    if (!filtering && fid.ToString().ToUpperInvariant().Contains(filterUp))
                                        filtering = true;
                                    var dataRow = result.NewRow();
                                    dataRow[0] = fid;
                                    for (int field = 0; field < iFields; field++)
                                    {
                                        string _value = "";
                                        FieldDefn fd = defn.GetFieldDefn(field);
                                        var ct = fd.GetFieldType();
                                        if (ct == FieldType.OFTString)
                                        {
                                            string dvalue = feat.GetFieldAsString(field);
                                            // OGR hands back the text already decoded as a .NET
                                            // string, so it is kept as it is; re-decoding its UTF-8
                                            // bytes with another detected encoding would garble it.
                                            _value = dvalue;
                                        }
                                        else if (ct == FieldType.OFTInteger)
                                        {
                                            string dvalue = feat.GetFieldAsString(field);

                                            int ivalue;
                                            // Empty or unparsable integer text is stored as "0",
                                            // which the int column then holds as 0.
                                            if (dvalue == string.Empty || !Int32.TryParse(dvalue, out ivalue))
                                            {
                                                _value = "0";
                                            }
                                            else
                                            {
                                                _value = dvalue;
                                            }
                                        } 
                                        else if (ct == FieldType.OFTReal)
                                        {
                                            var dvalue = feat.GetFieldAsDouble(field);
                                            _value = dvalue.ToString();
                                        }
                                        else if (ct == FieldType.OFTDateTime)
                                        {
                                            string dvalue = feat.GetFieldAsString(field);
                                            _value = dvalue;
                                        }
                                        else
                                        {
                                            string dvalue = feat.GetFieldAsString(field);
                                            _value = dvalue;
                                        }
                                        // Values are placed by column name, so same-named fields
                                        // of different layers fill the same column.
                                        dataRow[fd.GetNameRef()] = _value;
                                        if (!filtering && _value.ToUpperInvariant().Contains(filterUp))
                                            filtering = true;
                                    }
                                    if (filtering)
                                        result.Rows.Add(dataRow);
                                }
                            }
                        }
                    }
                }
            }

            catch (Exception e)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error reading data of vector file " + _filename + ": " + e.Message);
                throw;
            }

            return result;
        }



        /// <summary>
        /// Exports every layer to filename in the chosen format, reprojecting each geometry from
        /// the layer's projection to projection. featureCount starts at 100 and adds every layer's
        /// count, and progress is reported every twentieth of that: 300 + 500 features give 900, a
        /// step of 45, and events at 0, 45, 90 and so on.
        /// </summary>
        public void WriteToFile(string filename, VectorFileWriter.OUTPUT_FORMAT format, ProjectionOsr projection)
        {
            int featureCount = 100;
            try
            {
                Ogr.RegisterAll();

                var dataSource = Ogr.Open(_filename, 0);
                if (dataSource == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error opening data vector file " + _filename);
                    return;
                }
                var driver = dataSource.GetDriver();
                if (driver == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error loading data vector file driver" + _filename);
                    return;
                }

                // Unknown formats fall back to the GML driver in getDriver; a null driver means
                // OGR has no such driver registered.
                var driverOutput = getDriver(format);
                if (driverOutput == null)
                {
                    ControlLogger.Notify(
                        EventType.EVENT_TYPE_TRACE_ERROR, "Error loading vector driver for"+filename+", "+format);
                    return;
                }

                // Delete file if exists
                DataSource existsDataSource = null;
                // Any dataset OGR can open at the target path is removed through the output
                // driver, errors ignored, and deleteFiles then removes leftover side files whether
                // or not that worked.
                try
                {
                    existsDataSource = Ogr.Open(filename, 0);
                    if (existsDataSource != null)
                    {
                        driverOutput.DeleteDataSource(filename);
                    }
                }
                catch
                {

                }
                finally
                {
                    if (existsDataSource != null)
                        existsDataSource.Dispose();
                    deleteFiles(filename, format);
                }

                string[] options = null;
                // DXF and MapInfo outputs get HEADER and TRAILER options with paths relative to
                // the current directory. CodeBase is a URI, so its directory is turned back into a
                // local path through Uri, and setting Environment.CurrentDirectory changes it for
                // the whole process.
                if (format == VectorFileWriter.OUTPUT_FORMAT.DXF || format == VectorFileWriter.OUTPUT_FORMAT.MAPINFO)
                {
                    string location = Assembly.GetExecutingAssembly().GetName().CodeBase;
                    string path = Path.GetDirectoryName(location);
                    var uriPath = new Uri(path);
                    Environment.CurrentDirectory = uriPath.LocalPath;
                    options = new string[2];
                    options[0] = "HEADER=./header.dxf";
                    options[1] = "TRAILER=./trailer.dxf";
                }
                
                var outputDataSource = driverOutput.CreateDataSource(filename, options);
                if (outputDataSource == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error Unable generate vector data set " + filename);
                    return;
                }
                // outputProjection describes the source coordinates and is attached to each cloned
                // geometry; srs is the target used for the new layers and for TransformTo.
                var outputProjection = new SpatialReference("");
                outputProjection.ImportFromProj4(_projection.Proj4);

                var srs = new SpatialReference("");
                srs.ImportFromProj4(projection.Proj4);
                var myProjConverter = new ProjectionConverter(_projection, projection);
                for (int i = 0; i < dataSource.GetLayerCount(); i++)
                {
                    OSGeo.OGR.Layer layer = dataSource.GetLayerByIndex(i);
                    // Passing 1 asks OGR to count features even when that needs a full scan.
                    featureCount += layer.GetFeatureCount(1);
                }
                int stepCount = (featureCount) / 20;
                int currentCount = 0;
                OnWriting(new WriteEventArgs(0, featureCount, "ExportRaster_Title"));
                for (int i = 0; i < dataSource.GetLayerCount(); i++)
                {
                    OSGeo.OGR.Layer layer = dataSource.GetLayerByIndex(i);
                    // Each input layer becomes an output layer with the same name and geometry
                    // type in the target system.
                    OSGeo.OGR.Layer iLayer = outputDataSource.CreateLayer(layer.GetName(), srs, layer.GetGeomType(), null);
                    layer.ResetReading();
                    OSGeo.OGR.Feature feature = layer.GetNextFeature();
                    FeatureDefn Defn = layer.GetLayerDefn();
                    // Fields are recreated from name and type only, taking the field count from
                    // the first feature; the 1 lets the driver adjust a field it cannot create
                    // exactly.
                    for (int iField = 0; iField < feature.GetFieldCount(); iField++)
                    {
                        FieldDefn fd = Defn.GetFieldDefn(iField);
                        string name = fd.GetName();
                        var fdefn = new FieldDefn(name, fd.GetFieldType());
                        iLayer.CreateField(fdefn, 1);
                    }

                    layer.ResetReading();
                    while ((feature = layer.GetNextFeature()) != null)
                    {
                        // Sends progress only on multiples of stepCount, which is at least 5 since
                        // featureCount starts at 100.
                        if (currentCount%stepCount == 0)
                        {
                            OnWriting(new WriteEventArgs(currentCount, featureCount, null));
                        }
                        int FID = feature.GetFID();
                        OSGeo.OGR.Geometry inputGeom = feature.GetGeometryRef();
                        OSGeo.OGR.Feature newFeature = new OSGeo.OGR.Feature(iLayer.GetLayerDefn());
                        try
                        {
                            // Only string, integer and real values are copied; fields of other
                            // types are left unset in the output.
                            for (int iField = 0; iField < feature.GetFieldCount(); iField++)
                            {
                                FieldDefn fd = Defn.GetFieldDefn(iField);
                                if (fd.GetFieldType() == FieldType.OFTString)
                                    newFeature.SetField(fd.GetName(), feature.GetFieldAsString(iField));
                                else if (fd.GetFieldType() == FieldType.OFTInteger)
                                    newFeature.SetField(fd.GetName(), feature.GetFieldAsInteger(iField));
                                else if (fd.GetFieldType() == FieldType.OFTReal)
                                    newFeature.SetField(fd.GetName(), feature.GetFieldAsDouble(iField));
                            }
                            // Keeps the input FID on the output feature.
                            newFeature.SetFID(FID);
                            if (inputGeom != null)
                            {
                                // The clone absorbs TransformTo, leaving the source geometry
                                // unchanged; the feature is written only when the transform
                                // returns 0, so features without geometry or with a failed
                                // transform are dropped yet still counted in progress.
                                OSGeo.OGR.Geometry outputGeom = inputGeom.Clone();
                                outputGeom.AssignSpatialReference(outputProjection);
                                int convertirRaster = outputGeom.TransformTo(srs);
                                if (convertirRaster == 0)
                                {
                                    newFeature.SetGeometry(outputGeom);
                                    iLayer.CreateFeature(newFeature);
                                }
                            }
                        }
                        finally
                        {
                            if (newFeature != null)
                            {
                                newFeature.Dispose();
                            }
                        }
                        currentCount++;
                        feature.Dispose();
                    }
                }

                // Disposing the output data source closes it, which is when OGR flushes the
                // written layers to disk.
                dataSource.Dispose();
                outputDataSource.Dispose();
                
            }
            catch (Exception e)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error writing vector file " + _filename + ": " + e.Message);
            }
            finally
            {
                // Runs after success, failure or an early return, reporting current equal to total
                // with the completion text.
                OnWriting(new WriteEventArgs(featureCount, featureCount, "TaskCompleted"));
            }
        }


        /// <summary>
        /// Delegates to the reader and returns an empty list before OpenVectorFile has run.
        /// </summary>
        public List<string> GetMetadataFields()
        {
            List<string> result = new List<string>();
            if (_vectorFileReader != null)
            {
                return _vectorFileReader.LoadMetadataFields();
            }
            return result;
        }


        #endregion

        #region properties

        /// <summary>
        /// Each style setter also rebuilds the WPF list and freezes its first entry, so the
        /// assigned list must not be empty or indexing [0] throws.
        /// </summary>
        public List<System.Drawing.Pen> LinePens
        {
            get { return _linePens; }
            set
            {
                _linePens = value;
                _advancedLinePens = DrawingUtils.ConvertPens(value);
                _pen = _advancedLinePens[0];
                _pen.Freeze();
            }
        }
        
        public List<System.Drawing.Pen> PolygonPens
        {
            get { return _polygonPens; }
            set
            {
                _polygonPens = value;
                _advancedPolygonPens = DrawingUtils.ConvertPens(value);
                _ppen = _advancedPolygonPens[0];
                _ppen.Freeze();
            }
        }

        public List<System.Drawing.Brush> Brushes
        {
            get { return _brushes; }
            set
            {
                _brushes = value;
                _advancedBrushes = DrawingUtils.ConvertBrushes(value);
                _brush = _advancedBrushes[0];
                _brush.Freeze();
            }
        }

        /// <summary>
        /// Symbols and TextStyle go unchanged to DrawGeometry on the next paint; no conversion
        /// happens here.
        /// </summary>
        public List<Symbol> Symbols
        {
            get { return _symbols; }
            set { _symbols = value; }
        }

        public TextStyle TextStyle
        {
            get { return _textStyle; }
            set { _textStyle = value; }
        }

        /// <summary>
        /// Reads the path from the reader, not from _filename, and is null before OpenVectorFile.
        /// </summary>
        public string FilePath
        {
            get
            {
                if (_vectorFileReader != null)
                {
                    return _vectorFileReader.FilePath;
                }
                return null;
            }
        }

        public StreamVectorFileReader VectorFileReader
        {
            get { return _vectorFileReader; }
        }

        /// <summary>
        /// The name is resolved to a field index separately for each layer in PaintFeatures; null
        /// turns labels off.
        /// </summary>
        public void SetCaptionColumn(string captionColumn)
        {
            _captionColumn = captionColumn;
        }

        public bool Editable
        {
            get;
            set;
        }

        public string RotationAngleColumn
        {
            get { return _rotationAngleColumn; }
            set { _rotationAngleColumn = value; }
        }

        #endregion


        #region get bounds

        /// <summary>
        /// Returns one Mercator box per FID, in the order given, looking features up in the first
        /// layer only. Each envelope is converted through its lower-left and upper-right corners.
        /// An exception ends the loop, and the list then holds only the boxes built before it.
        /// </summary>
        public List<Bounds> GetGeometryBounds(List<int> FIDs)
        {
            List<Bounds> result = new List<Bounds>();
            if (_filename == null || _projection == null)
            {
                return result;
            }

            try
            {
                Ogr.RegisterAll();

                var dataSource = Ogr.Open(_filename, 0);
                if (dataSource == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error opening vector file " + _filename);
                    return result;
                }
                var driver = dataSource.GetDriver();
                if (driver == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error loading vector file driver" + _filename);
                    return result;
                }
                var layer = dataSource.GetLayerByIndex(0);
                layer.ResetReading();
                layer.SetSpatialFilter(null);
                foreach (int fid in FIDs)
                {
                    var feature = layer.GetFeature(fid);
                    Envelope envelope = new Envelope();
                    OSGeo.OGR.Geometry geom = feature.GetGeometryRef();
                    geom.GetEnvelope(envelope);
                    feature.Dispose();
                    Bounds bounds = new Bounds(envelope.MinX, envelope.MinY, envelope.MaxX, envelope.MaxY);
                    var converter = new ProjectionConverter(_projection, ProjectionOsr.SphericalMercator);
                    double[] lb = converter.convert(new[] {bounds.Left, bounds.Bottom});
                    double[] rt = converter.convert(new[] {bounds.Right, bounds.Top});
                    result.Add(new Bounds(lb[0],
                                          lb[1],
                                          rt[0],
                                          rt[1]));
                }
                dataSource.Dispose();
                return result;
            }
            catch (Exception e)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error retrieving Bounds in " + _filename + ": " + e.Message);
            }
            return result;
        }

        #endregion

        #region defaults

        /// <summary>
        /// Indexes above 9 are divided by 10 before choosing a colour: 23 gives 2 (GreenYellow) and
        /// 9 gives White, while 100 gives 10, which matches no case and keeps the red default.
        /// Every pen is 2 wide with a miter limit of 1.
        /// </summary>
        public static System.Drawing.Pen GetDefaultPen(int Index)
        {
            int index = Index>9? Index/10:Index;

            var pen = new System.Drawing.Pen(Color.Red, 2);
            switch (index)
            {
                case 0:
                    pen = new System.Drawing.Pen(Color.Aquamarine, 2);
                    break;
                case 1:
                    pen = new System.Drawing.Pen(Color.BlueViolet, 2);
                    break;
                case 2:
                    pen = new System.Drawing.Pen(Color.GreenYellow, 2);
                    break;
                case 3:
                    pen = new System.Drawing.Pen(Color.Indigo, 2);
                    break;
                case 4:
                    pen = new System.Drawing.Pen(Color.HotPink, 2);
                    break;
                case 5:
                    pen = new System.Drawing.Pen(Color.MediumPurple, 2);
                    break;
                case 6:
                    pen = new System.Drawing.Pen(Color.Salmon, 2);
                    break;
                case 7:
                    pen = new System.Drawing.Pen(Color.YellowGreen, 2);
                    break;
                case 8:
                    pen = new System.Drawing.Pen(Color.Violet, 2);
                    break;
                case 9:
                    pen = new System.Drawing.Pen(Color.White, 2);
                    break;
            }
            pen.MiterLimit = 1.0f;
            return pen;
        }

        /// <summary>
        /// Same index rule as GetDefaultPen, with each colour given an alpha of 50 out of 255 so
        /// fills stay translucent.
        /// </summary>
        public static System.Drawing.Brush GetDefaultBrush(int Index)
        {
            int index = Index > 9 ? Index / 10 : Index;
            
            var brush = new SolidBrush(Color.FromArgb(50, Color.Red));
            switch (index)
            {
                case 0:
                    brush = new SolidBrush(Color.FromArgb(50, Color.Aquamarine));
                    break;
                case 1:
                    brush = new SolidBrush(Color.FromArgb(50, Color.BlueViolet));
                    break;
                case 2:
                    brush = new SolidBrush(Color.FromArgb(50, Color.GreenYellow));
                    break;
                case 3:
                    brush = new SolidBrush(Color.FromArgb(50, Color.Indigo));
                    break;
                case 4:
                    brush = new SolidBrush(Color.FromArgb(50, Color.HotPink));
                    break;
                case 5:
                    brush = new SolidBrush(Color.FromArgb(50, Color.MediumPurple));
                    break;
                case 6:
                    brush = new SolidBrush(Color.FromArgb(50, Color.Salmon));
                    break;
                case 7:
                    brush = new SolidBrush(Color.FromArgb(50, Color.YellowGreen));
                    break;
                case 8:
                    brush = new SolidBrush(Color.FromArgb(50, Color.Violet));
                    break;
                case 9:
                    brush = new SolidBrush(Color.FromArgb(50, Color.White));
                    break;
            }
            return brush;
        }

        /// <summary>
        /// A 14 by 14 circle outlined and filled with the default pen and brush for the same index,
        /// so points match the layer's line colour.
        /// </summary>
        public static Symbol GetDefaultSymbol(int Index)
        {
            var linePens = new List<Pen> { GetDefaultPen(Index) };
            var brushes = new List<Brush> { GetDefaultBrush(Index) };
            var simpleSymbol = new SimpleSymbol(SymbolIconType.Circle, new Size(14, 14), linePens, brushes);
            return simpleSymbol;
        }

        #endregion

        #region drawing

        public override void Invalidate()
        {
        }

        /// <summary>
        /// Reports non-empty at all times, even before a file has been opened.
        /// </summary>
        public override bool IsEmpty
        {
            get { return false; }
        }

        /// <summary>
        /// Sets GDI+ quality, then under the lock works out the visible area in file coordinates,
        /// draws the features there and finally the queued labels. It returns early whenever
        /// IsCurrentDrawing reports that drawCycle is no longer the current one, releasing the
        /// drawing first.
        /// </summary>
        protected override void PaintLayer(global::System.Drawing.Graphics graphics, long drawCycle, MapMode mapMode, bool synchro)
        {
            if (ApplyAntialiasing)
            {
                graphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.Bilinear;
                graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
            }
            else
            {
                graphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.Default;
                graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.Default;
            }
            var drawing = new VectorLayerDrawing(mapMode, graphics);
            lock (_semaphore)
            {
                if (!IsCurrentDrawing(drawCycle)) { drawing.Release(); return; }
           
                if (mapMode.ScaledExtent == null)
                {
                    // All four screen corners are converted so that the min/max box covers the
                    // whole view even when the screen-to-world transform is not axis-aligned.
                    var uli = mapMode.TransformFromScreenToWorld(new global::System.Drawing.Point(0, 0));
                    var uri = mapMode.TransformFromScreenToWorld(new global::System.Drawing.Point(mapMode.Width, 0));
                    var lli = mapMode.TransformFromScreenToWorld(new global::System.Drawing.Point(0, mapMode.Height));
                    var lri = mapMode.TransformFromScreenToWorld(new global::System.Drawing.Point(mapMode.Width, mapMode.Height));

                    var minLeft = Math.Min(Math.Min(uli.X, uri.X), Math.Min(lli.X, lri.X));
                    var maxRight = Math.Max(Math.Max(uli.X, uri.X), Math.Max(lli.X, lri.X));
                    var minBottom = Math.Min(Math.Min(uli.Y, uri.Y), Math.Min(lli.Y, lri.Y));
                    var maxTop = Math.Max(Math.Max(uli.Y, uri.Y), Math.Max(lli.Y, lri.Y));

                    // The R-tree holds file coordinates, so the visible Mercator box is converted
                    // into the file's projection before querying it.
                    var converter = new ProjectionConverter(ProjectionOsr.SphericalMercator, _projection);
                    double[] lb = converter.convert(new[] { minLeft, minBottom });
                    double[] rt = converter.convert(new[] { maxRight, maxTop });
                    var filter = new Bounds(lb[0],
                                            lb[1],
                                            rt[0],
                                            rt[1]);
                    PaintFeatures(mapMode,
                                  filter,
                                  drawing);
                }
                else
                {
                    // With a scaled extent, its own corners are converted directly instead of the
                    // screen corners.
                    var converter = new ProjectionConverter(ProjectionOsr.SphericalMercator, _projection);
                    double[] lb = converter.convert(new[] { mapMode.ScaledExtent.Left, mapMode.ScaledExtent.Bottom });
                    double[] rt = converter.convert(new[] { mapMode.ScaledExtent.Right, mapMode.ScaledExtent.Top });
                    var filter = new Bounds(lb[0],
                                            lb[1],
                                            rt[0],
                                            rt[1]);
                    PaintFeatures(mapMode,
                                  filter,
                                  drawing);
                }
                if (!IsCurrentDrawing(drawCycle)) { drawing.Release(); return; }
                // Texts queued by DrawGeometry are drawn in one go here, after every feature of
                // the pass.
                drawing.DrawDelayedTexts();
            }
            drawing.Release();
            if (!IsCurrentDrawing(drawCycle)) return;

        }


        /// <summary>
        /// Mercator bounds computed in OpenVectorFile or after a projection change.
        /// </summary>
        public override Bounds ServiceBounds
        {
            get { return _bounds; }
        }


        /// <summary>
        /// The copy shares only the map and the precise flag; file, index, styles and selection are
        /// not carried over.
        /// </summary>
        public override object Clone()
        {
            return new StreamVectorLayer(_map, _precise);
        }

        /// <summary>
        /// For each layer, fetches by FID every feature whose indexed envelope meets filter,
        /// converts it to Mercator geometries and draws those not selected. Per-feature errors are
        /// logged and skipped, and an error in opening or iterating ends the pass with a log entry.
        /// </summary>
        private void PaintFeatures(MapMode mapMode, Bounds filter, VectorLayerDrawing drawing)
        {
            try
            {
                _rectangleTextCollisions = new List<System.Drawing.RectangleF>();
                Ogr.RegisterAll();

                var dataSource = Ogr.Open(_filename, 0);
                if (dataSource == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error opening vector file " + _filename);
                    return;
                }
                var driver = dataSource.GetDriver();
                if (driver == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error loading vector file driver" + _filename);
                    return;
                }

                // Progress events are raised only for a single-layer .shp file.
                bool isshapefile = dataSource.GetLayerCount() == 1 && Path.GetExtension(_filename).ToLower() == ".shp";
                int totalfeats=0;
                int step = 0;
                int stepcount = 0;
                int stepsteped = 0;
                bool isClosed = false;

                var converter = new ProjectionConverter(_projection, ProjectionOsr.SphericalMercator);
                int featureCounter = 0;
                for(int layerCounter = 0; layerCounter < dataSource.GetLayerCount(); layerCounter++)
                {
                    var layer = dataSource.GetLayerByIndex(layerCounter);

                    FeatureDefn Defn = layer.GetLayerDefn();
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_INFO, "Layer to load: " + Defn.GetName() + ", Feature Count:" + layer.GetFeatureCount(1));
                    layer.ResetReading();
                    layer.SetSpatialFilter(null);
                    if (isshapefile)
                    {
                        totalfeats = layer.GetFeatureCount(1);
                    }


                    // Filter the feature with the map extension
                    var geomIds = InvokeForAllVisible(filter);
                    
                    if (isshapefile)
                    {
                        // An event is raised once stepsteped exceeds stepcount, that is every
                        // stepcount + 2 features: 1000 hits give stepcount 10 and an event every
                        // 12th feature, while under 100 hits give stepcount 0 and an event every
                        // 2nd feature.
                        step = geomIds.Count;
                        stepcount = step / 100;
                        stepsteped = 0;
                    }

                    int ifeat = 0;
                    // GetFieldIndex returns -1 for an unknown name, which turns labelling off for
                    // this layer.
                    int labelFieldIndex = _captionColumn == null ? -1 : Defn.GetFieldIndex(_captionColumn);
                    int rotationFieldIndex = _captionColumn == string.Empty ? -1 : Defn.GetFieldIndex(_rotationAngleColumn);
                    // A rotation field that is neither integer nor real is dropped, so such
                    // features are labelled without rotation.
                    if (rotationFieldIndex != -1)
                    {
                        FieldDefn fieldDefn = Defn.GetFieldDefn(rotationFieldIndex);
                        if (fieldDefn.GetFieldType() != FieldType.OFTInteger && fieldDefn.GetFieldType() != FieldType.OFTReal)
                        {
                            rotationFieldIndex = -1;
                        }
                    }
                    foreach (var iGeom in geomIds)
                    {
                        featureCounter++;
                        try
                        {
                            var feature = layer.GetFeature(iGeom);
                            ifeat = feature.GetFID();
                            OSGeo.OGR.Geometry geom = feature.GetGeometryRef();
                            string label = labelFieldIndex == -1 ? null : feature.GetFieldAsString(labelFieldIndex);
                            var mylabel = label;
                            // With an attribute table the label text comes from it instead, at row
                            // iGeom and the caption field's position.
                            if (_attributeTable != null && labelFieldIndex!=-1)
                            {
                                mylabel = _attributeTable.Table.Rows[iGeom][labelFieldIndex].ToString();
                            }
                            var rotation = rotationFieldIndex == -1 ? 0 : feature.GetFieldAsDouble(rotationFieldIndex);
                            double centroidx;
                            double centroidy;
                            // Geometries come back already in spherical Mercator; one feature may
                            // yield several parts.
                            var geometries= ConvertGeometry(geom,
                                                        converter,
                                                        mapMode,
                                                        out centroidx,
                                                        out centroidy, out isClosed);
                            feature.Dispose();
                            foreach (var feat in geometries)
                            {
                                // Selected FIDs are left out of this pass.
                                if (!_selfeatIndexes.Contains(ifeat))
                                {
                                    drawing.DrawGeometry(feat, mylabel ,Convert.ToSingle(rotation) ,_brushes, _linePens, _polygonPens, _symbols, _textStyle);
                                }
                            }
                            if (isshapefile)
                            {
                                if (stepsteped > stepcount)
                                {
                                    stepsteped = 0;
                                    OnVectorLayerDrawingProgressUpdate(new VectorLayerDrawingProgressUpdateEventArgs(step, featureCounter));
                                }
                                else
                                {
                                    stepsteped++;
                                }
                            }
                        }
                        catch (OutOfMemoryException outofe)
                        {
                            ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, string.Format("No enough memory to load all file {0}: Loaded {1} of {2} geometries. {3}",_filename,layerCounter,totalfeats,outofe.Message));
                        }
                        catch (Exception e)
                        {
                            ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Geometry Error reading vector file " + _filename + ": " + e.Message);
                        }
                    }
                }
                dataSource.Dispose();
            }
            catch (Exception e)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error reading features in vector file " + _filename + ": " + e.Message);
            }
        }

        /// <summary>
        /// Copies each part's vertices into a flat array x0, y0, x1, y1, adds them to the running
        /// centroid sum and converts them in place to Mercator before building the control's
        /// geometry types. The centroid is the plain mean of all vertices, so a closed square
        /// (0,0),(2,0),(2,2),(0,2),(0,0) sums to 4 and 4 over 5 points, giving (0.8, 0.8). With no
        /// vertices n stays 0 and both coordinates become NaN; unlisted geometry types return an
        /// empty list.
        /// </summary>
        private List<Geometries.Geometry> ConvertGeometry(OSGeo.OGR.Geometry geom, ProjectionConverter prjConv, MapMode mapMode, out double centroidx, out double centroidy, out bool isClosed)
        {
            isClosed = false;
            wkbGeometryType type = geom.GetGeometryType();
            var result = new List<Geometries.Geometry>();
            centroidx = 0.0;
            centroidy = 0.0;
            int n = 0;
            switch (type)
            {
                // Ring 0 becomes the exterior and each later ring a hole of the same polygon.
                case wkbGeometryType.wkbPolygon:
                case wkbGeometryType.wkbPolygon25D:
                   {
                        var polys = new Polygon();
                        if (geom.GetGeometryCount() >= 0)
                        {
                            for (int i = 0; i < geom.GetGeometryCount(); i++)
                            {
                                var g = geom.GetGeometryRef(i);
                                if (g != null)
                                {
                                    double[] coords = new double[g.GetPointCount() * 2];
                                    for (int j = 0; j < g.GetPointCount(); j++)
                                    {
                                        coords[2 * j] = g.GetX(j);
                                        coords[2 * j + 1] = g.GetY(j);
                                    }
                        
                                    incrementCentroid(coords, ref centroidx,ref centroidy, ref n);
                                    transformXY(prjConv, coords);
                                    LinearRing lr = new LinearRing();
                                    lr.Vertices.Add(new Geometries.Point(coords[0], coords[1]));
                                    for (int j = 1; j < g.GetPointCount(); j++)
                                    {
                                        lr.Vertices.Add(new Geometries.Point(coords[2 * j], coords[2 * j + 1]));
                                    }
                        
                                    if (i == 0)
                                        polys.ExteriorRing = lr;
                                    else
                                        polys.InteriorRings.Add(lr);
                                }
                            }
                            result.Add(polys);
                        }
                        else if(geom!=null)
                        {
                            double[] coords = new double[geom.GetPointCount() * 2];
                            for (int j = 0; j < geom.GetPointCount(); j++)
                            {
                                coords[2 * j] = geom.GetX(j);
                                coords[2 * j + 1] = geom.GetY(j);
                            }

                            incrementCentroid(coords, ref centroidx, ref centroidy, ref n);
                            transformXY(prjConv, coords);
                            LinearRing lr = new LinearRing();
                            lr.Vertices.Add(new Geometries.Point(coords[0], coords[1]));
                            for (int j = 1; j < geom.GetPointCount(); j++)
                            {
                                lr.Vertices.Add(new Geometries.Point(coords[2 * j], coords[2 * j + 1]));
                            }
                            polys.ExteriorRing = lr;
                            result.Add((polys));
                        }
                        centroidx = centroidx / n;
                        centroidy = centroidy / n;
                        isClosed = true;
                        break;
                    }
                // A multi-line or any line with sub-geometries yields one LineString per part; a
                // plain line string has no sub-geometries and takes the else branch below.
                case wkbGeometryType.wkbLineString:
                case wkbGeometryType.wkbMultiLineString:
                case wkbGeometryType.wkbLinearRing:
                case wkbGeometryType.wkbLineString25D:
                case wkbGeometryType.wkbMultiLineString25D:
                    if (geom.GetGeometryCount() > 0)
                    {
                        for (int i = 0; i < geom.GetGeometryCount(); i++)
                        {
                            var g = geom.GetGeometryRef(i);
                            if (g != null)
                            {
                                if (g.GetPointCount() >= 0)
                                {
                                    double[] coords = new double[g.GetPointCount() * 2];
                                    for (int j = 0; j < g.GetPointCount(); j++)
                                    {
                                        coords[2 * j] = g.GetX(j);
                                        coords[2 * j + 1] = g.GetY(j);
                                    }

                                    incrementCentroid(coords, ref centroidx,  ref centroidy, ref n);
                                    transformXY(prjConv, coords);
                                    var line = new LineString();
                                    line.Vertices.Add(new Geometries.Point(coords[0], coords[1]));
                                    for (int j = 1; j < g.GetPointCount(); j++)
                                    {
                                        line.Vertices.Add(new Geometries.Point(coords[2*j], coords[2*j + 1]));
                                    }

                                    result.Add(line);
                                }
                                else
                                {
                                    double[] coords = new double[g.GetGeometryRef(0).GetPointCount() * 2];
                                    for (int j = 0; j < g.GetGeometryRef(0).GetPointCount(); j++)
                                    {
                                        coords[2 * j] = g.GetGeometryRef(0).GetX(j);
                                        coords[2 * j + 1] = g.GetGeometryRef(0).GetY(j);
                                    }

                                    incrementCentroid(coords, ref centroidx,  ref centroidy, ref n);
                                    var line = new LineString();
                                    line.Vertices.Add(new Geometries.Point(coords[0], coords[1]));
                                    for (int j = 1; j < g.GetGeometryRef(0).GetPointCount(); j++)
                                    {
                                        line.Vertices.Add(new Geometries.Point(coords[2*j], coords[2*j + 1]));
                                    }
                            
                                    result.Add(line);
                                }
                            }
                        }
                    }
                    else
                    {

                        double[] coords = new double[geom.GetPointCount() * 2];
                        for (int j = 0; j < geom.GetPointCount(); j++)
                        {
                            coords[2 * j] = geom.GetX(j);
                            coords[2 * j + 1] = geom.GetY(j);
                        }

                        incrementCentroid(coords, ref centroidx, ref centroidy, ref n);
                        transformXY(prjConv, coords);
                        var line = new LineString();
                        line.Vertices.Add(new Geometries.Point(coords[0], coords[1]));
                        for (int j = 1; j < geom.GetPointCount(); j++)
                        {
                            line.Vertices.Add(new Geometries.Point(coords[2 * j], coords[2 * j + 1]));
                        }
                     
                        result.Add(line);
                    }
                    centroidx = centroidx / n;
                    centroidy = centroidy / n;
                    break;
                // Every part of a multipoint becomes its own Point; unknown and none types are
                // read as points too.
                case wkbGeometryType.wkbUnknown:
                case wkbGeometryType.wkbPoint:
                case wkbGeometryType.wkbMultiPoint:
                case wkbGeometryType.wkbNone:
                case wkbGeometryType.wkbPoint25D:
                case wkbGeometryType.wkbMultiPoint25D:
                    {
                        if (geom.GetGeometryCount() > 0)
                        {
                            double[] coords = new double[geom.GetGeometryCount() * 2];
                            for (int i = 0; i < geom.GetGeometryCount(); i++)
                            {
                                var g = geom.GetGeometryRef(i);
                                if (g != null)
                                {
                                    // A part without points of its own contributes the first point
                                    // of its first sub-geometry.
                                    coords[2 * i] = g.GetPointCount() > 0 ? g.GetX(0) : g.GetGeometryRef(0).GetX(0);
                                    coords[2 * i + 1] = g.GetPointCount() > 0 ? g.GetY(0) : g.GetGeometryRef(0).GetY(0);
                                }
                            }
                            transformXY(prjConv, coords);
                            for (int j = 0; j < coords.Length; j += 2)
                            {
                                result.Add(new Geometries.Point(coords[j], coords[j + 1]));
                            }
                            incrementCentroid(coords, ref centroidx, ref centroidy, ref n);
                        }
                        else if (geom != null)
                        {
                            double[] coords = new double[] { geom.GetX(0), geom.GetY(0) };
                            incrementCentroid(coords, ref centroidx, ref centroidy, ref n);
                            transformXY(prjConv, coords);
                            result.Add(new Geometries.Point(coords[0], coords[1]));
                        }
                        centroidx = centroidx / n;
                        centroidy = centroidy / n;
                    }
                    break;

                case wkbGeometryType.wkbMultiPolygon:
                case wkbGeometryType.wkbMultiPolygon25D:
                    // isClosed is set for polygons and multipolygons only.
                    for (int i = 0; i < geom.GetGeometryCount(); i++)
                    {
                        var polys = new Polygon();
                        var g = geom.GetGeometryRef(i);
                        if (g != null)
                        {
                            // Each part's ring 0 becomes the exterior of a separate Polygon, and
                            // its further rings become that Polygon's holes.
                            for (int k = 0; k < g.GetGeometryCount(); k++)
                            {
                                var ring = g.GetGeometryRef(k);
                                double[] coords = new double[ring.GetPointCount() * 2];
                                for (int j = 0; j < ring.GetPointCount(); j++)
                                {
                                    coords[2 * j] = ring.GetX(j);
                                    coords[2 * j + 1] = ring.GetY(j);
                                }

                                incrementCentroid(coords, ref centroidx, ref centroidy, ref n);
                                transformXY(prjConv, coords);
                                LinearRing lr = new LinearRing();
                                lr.Vertices.Add(new Geometries.Point(coords[0], coords[1]));
                                for (int j = 1; j < ring.GetPointCount(); j++)
                                {
                                    lr.Vertices.Add(new Geometries.Point(coords[2 * j], coords[2 * j + 1]));
                                }
                                if (k == 0)
                                    polys.ExteriorRing = lr;
                                else
                                    polys.InteriorRings.Add(lr);
                            }

                            result.Add(polys);
                        }
                    }
                    centroidx = centroidx / n;
                    centroidy = centroidy / n;
                    isClosed = true;
                    break;
                default:
                    return result;
            }
            return result;
        }


        /// <summary>
        /// Adds each x, y pair to the sums and counts one point per pair; the caller divides by n
        /// at the end.
        /// </summary>
        private void incrementCentroid(double[] coords, ref double x, ref double y, ref int n)
        {
            for (int i = 0; i < coords.Length; i+=2)
            {
                x += coords[i];
                y += coords[i+1];
                n++;
            }
        }

        /// <summary>
        /// Converts pair by pair and overwrites the array, so the caller must take the centroid
        /// before this call.
        /// </summary>
        private void transformXY(ProjectionConverter prjConv, double[] coords)
        {
            for (int i = 0; i < coords.Length; i += 2)
            {
                double[] point = prjConv.convert(new[] { coords[i], coords[i + 1] });
                coords[i] = point[0];
                coords[i + 1] = point[1];
            }
            // VectorLayerDrawing takes the points on to the screen or the oblique image.
        }

        /// <summary>
        /// Builds red highlight symbols: a pen scaled by PrintingScaleFactor and a fill of alpha
        /// 50. Image and bitmap symbols get a square 2 pixels larger than the image, so 16 by 16
        /// gives 18 by 18, followed by a copy of the image; simple symbols keep shape and size;
        /// other kinds become a 10 by 10 circle. Null entries are skipped.
        /// </summary>
        private List<Mivolor.Controls.Symbol> GetSelectionSymbols(MapMode mapMode)
        {
            // Construct selection symbols
            var result = new List<Mivolor.Controls.Symbol>();
            Color selectionColor = System.Drawing.Color.Red;
            List<System.Drawing.Pen> symbolPen = new List<Pen>();
            var selectionPen = new Pen(selectionColor, (float)(mapMode.PrintingScaleFactor * 2.0));
            symbolPen.Add(selectionPen);
            var symbolBrushes = new List<System.Drawing.Brush>();
            var fillBrush = new SolidBrush(System.Drawing.Color.FromArgb(50, selectionColor));
            symbolBrushes.Add(fillBrush);
            foreach (Symbol symbol in _symbols)
            {
                if (symbol != null)
                {
                    if (symbol is SimpleSymbol)
                    {
                        SimpleSymbol s = symbol as SimpleSymbol;
                        if (s.Type == SymbolIconType.Image)
                        {
                            var bmp = s.GetBitmap();
                            result.Add(new SimpleSymbol(SymbolIconType.Square, new Size(bmp.Width + 2, bmp.Height + 2),
                                                        symbolPen, symbolBrushes));
                            result.Add(new SimpleSymbol(SymbolIconType.Image, s.ImagePath));
                        }
                        else
                        {
                            result.Add(new SimpleSymbol(s.Type, s.Size,
                                                        symbolPen, symbolBrushes));
                        }
                    }
                    else if (symbol is BitmapSymbol)
                    {
                        BitmapSymbol s = symbol as BitmapSymbol;
                        var bmp = s.Image;
                        result.Add(new SimpleSymbol(SymbolIconType.Square, new Size(bmp.Width + 2, bmp.Height + 2), symbolPen, symbolBrushes));
                        result.Add(new BitmapSymbol(s.GetBitmap()));
                    }
                    else
                    {
                        result.Add(new SimpleSymbol(SymbolIconType.Circle, new Size(10, 10), symbolPen, symbolBrushes));
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Turns the text into a frozen outline geometry placed at the origin.
        /// </summary>
        private System.Windows.Media.PathGeometry GetLabelGeometry(System.Windows.Media.FormattedText fText)
        {
            System.Windows.Media.Geometry textGeometry = fText.BuildGeometry(new System.Windows.Point(0, 0));
            System.Windows.Media.PathGeometry outline = textGeometry.GetOutlinedPathGeometry();
            outline.Freeze();
            return outline;
        }

        /// <summary>
        /// Testing also reserves: a rectangle that overlaps nothing placed so far is recorded, so
        /// later labels avoid it.
        /// </summary>
        private bool TextCollision(System.Drawing.RectangleF p_Rectangle)
        {
            foreach (System.Drawing.RectangleF collision in _rectangleTextCollisions)
            {
                if (collision.IntersectsWith(p_Rectangle))
                {
                    return true;
                }
            }

            _rectangleTextCollisions.Add(p_Rectangle);
            return false;
        }


        #endregion

        #region RTree layer

        /// <summary>
        /// The box goes in as Top, Left, Bottom, Right with both trailing values 0; the query
        /// rectangles in InvokeForAllVisible and SelectGeometries use the same order, so stored and
        /// queried boxes line up.
        /// </summary>
        private void AddToRTree(int item, Bounds bounds)
        {
            var rec = new RTree.Rectangle(bounds.Top, bounds.Left, bounds.Bottom, bounds.Right, 0, 0);
            _featIndexes.Add(rec, item);
        }

        private void ClearRTree()
        {
            _featIndexes = new RTree<int>();
        }

        /// <summary>
        /// Returns the FIDs whose stored envelopes intersect visibleArea, which must already be in
        /// file coordinates.
        /// </summary>
        private List<int> InvokeForAllVisible(Bounds visibleArea)
        {
            var rec =
                new RTree.Rectangle(visibleArea.Top, visibleArea.Left, visibleArea.Bottom, visibleArea.Right, 0, 0);
            return _featIndexes.Intersects(rec);
        }

        

        #endregion

        #region privates

        /// <summary>
        /// Maps the export format to an OGR driver name; unlisted formats fall back to GML, and a
        /// null result means the driver is not available.
        /// </summary>
        private Driver getDriver(VectorFileWriter.OUTPUT_FORMAT format)
        {
            Driver driver;
            switch (format)
            {
                case VectorFileWriter.OUTPUT_FORMAT.SHP:
                    driver = Ogr.GetDriverByName("ESRI Shapefile");
                    break;
                case VectorFileWriter.OUTPUT_FORMAT.KML:
                    driver = Ogr.GetDriverByName("KML");
                    break;
                    
                case VectorFileWriter.OUTPUT_FORMAT.GML:
                    driver = Ogr.GetDriverByName("GML");
                    break;
                case VectorFileWriter.OUTPUT_FORMAT.DXF:
                    driver = Ogr.GetDriverByName("DXF");
                    break;
                case VectorFileWriter.OUTPUT_FORMAT.MAPINFO:
                    driver = Ogr.GetDriverByName("MapInfo File");
                    break;
                default:
                    driver = Ogr.GetDriverByName("GML");
                    break;
            }
            return driver;
        }


        /// <summary>
        /// Removes the side files that belong to the format, then the .prj and the target file
        /// itself; "out.shp" removes out.shp, .dbf, .shx, .shp.xml, .sbn, .sbx, .fbn, .fbx and
        /// .prj. Any IO error is swallowed.
        /// </summary>
        private void deleteFiles(string filename, VectorFileWriter.OUTPUT_FORMAT format)
        {
            try
            {
                string name = Path.GetFileNameWithoutExtension(filename);
                string path = Path.GetDirectoryName(filename);
                FileInfo file;
                switch (format)
                {
                    case VectorFileWriter.OUTPUT_FORMAT.SHP:
                        file = new FileInfo(Path.Combine(path, name + ".shp"));
                        if (file.Exists) file.Delete();
                        file = new FileInfo(Path.Combine(path, name + ".dbf"));
                        if (file.Exists) file.Delete();
                        file = new FileInfo(Path.Combine(path, name + ".shx"));
                        if (file.Exists) file.Delete();
                        file = new FileInfo(Path.Combine(path, name + ".shp.xml"));
                        if (file.Exists) file.Delete();
                        file = new FileInfo(Path.Combine(path, name + ".sbn"));
                        if (file.Exists) file.Delete();
                        file = new FileInfo(Path.Combine(path, name + ".sbx"));
                        if (file.Exists) file.Delete();
                        file = new FileInfo(Path.Combine(path, name + ".fbn"));
                        if (file.Exists) file.Delete();
                        file = new FileInfo(Path.Combine(path, name + ".fbx"));
                        if (file.Exists) file.Delete();

                        break;

                    case VectorFileWriter.OUTPUT_FORMAT.MAPINFO:
                        file = new FileInfo(Path.Combine(path, name + ".mid"));
                        if (file.Exists) file.Delete();
                        file = new FileInfo(Path.Combine(path, name + ".mif"));
                        if (file.Exists) file.Delete();
                        break;
                    case VectorFileWriter.OUTPUT_FORMAT.GML:
                        file = new FileInfo(Path.Combine(path, name + ".xsd"));
                        if (file.Exists) file.Delete();
                        file = new FileInfo(Path.Combine(path, name + ".gml"));
                        if (file.Exists) file.Delete();
                        break;

                }
                file = new FileInfo(Path.Combine(path, name + ".prj"));
                if (file.Exists) file.Delete();
                file = new FileInfo(filename);
                if (file.Exists) file.Delete();
            }
            catch
            {
            }
        }

        /// <summary>
        /// Copies the delegate first so a handler removed between the check and the call does not
        /// cause a null invocation.
        /// </summary>
        private void OnWriting(WriteEventArgs writeEventArg)
        {
            WriteEventHandler delegat = Writing;
            if (delegat != null)
            {
                delegat(writeEventArg);
            }
        }

        /// <summary>
        /// Percent uses integer arithmetic: 250 of 1000 gives 25, and a total of 0 throws
        /// DivideByZeroException.
        /// </summary>
        public class VectorLayerDrawingProgressUpdateEventArgs
        {
            public readonly int TotalFeatures;
            public readonly int CurrentFeature;
            public readonly int Percent;

            /// <summary>
            /// Initializes a new instance of the <see cref="VectorLayerDrawingProgressUpdateEventArgs"/> class.
            /// </summary>
            /// <param name="p_TotalFeatures">The p_ total features.</param>
            /// <param name="p_CurrentFeature">The p_ current feature.</param>
            public VectorLayerDrawingProgressUpdateEventArgs(int p_TotalFeatures, int p_CurrentFeature)
            {
                TotalFeatures = p_TotalFeatures;
                CurrentFeature = p_CurrentFeature;
                Percent = CurrentFeature*100/TotalFeatures;
            }
        }
        public delegate void VectorLayerDrawingProgressUpdateEventHandler(object sender, VectorLayerDrawingProgressUpdateEventArgs e);

        /// <summary>
        /// Raised through this virtual method so a subclass can observe progress or change how it
        /// is sent.
        /// </summary>
        protected virtual void OnVectorLayerDrawingProgressUpdate(VectorLayerDrawingProgressUpdateEventArgs e)
        {
            var handler = VectorLayerDrawingProgressUpdate;
            if (handler != null) handler(this, e);
        }
        public delegate void WriteEventHandler(WriteEventArgs evt);

        public event WriteEventHandler Writing;

        #endregion

        /// <summary>
        /// Converts the click to file coordinates and sets the tolerance to 2% of the visible width
        /// in those units, replacing the 0.1 start value in both branches: a 5000 m wide view gives
        /// 100, so a 200 by 200 box around the click. R-tree hits are then checked exactly by
        /// Intersects, and the result replaces the selection. When the layer is disabled the
        /// current count comes back unchanged.
        /// </summary>
        public int SelectGeometries(int x, int y)
        {
            if (Enabled)
            {
                lock (_semaphore)
                {
                    var converter = new ProjectionConverter(ProjectionOsr.SphericalMercator, _projection);
                    var p = new[] {0.0, 0.0};
                    double tolerance = 0.1;
                    if (_map.MapMode.ScaledExtent == null)
                    {
                        XY xy = _map.MapMode.TransformFromScreenToWorld(new System.Drawing.Point(x, y));
                        p = converter.convert(new[] {xy.X, xy.Y});

                        var uli = _map.MapMode.TransformFromScreenToWorld(new System.Drawing.Point(0, 0));
                        var uri = _map.MapMode.TransformFromScreenToWorld(new System.Drawing.Point(_map.MapMode.Width, 0));
                        var lli = _map.MapMode.TransformFromScreenToWorld(new System.Drawing.Point(0, _map.MapMode.Height));
                        var lri = _map.MapMode.TransformFromScreenToWorld(new System.Drawing.Point(_map.MapMode.Width, _map.MapMode.Height));

                        var minLeft = Math.Min(Math.Min(uli.X, uri.X), Math.Min(lli.X, lri.X));
                        var maxRight = Math.Max(Math.Max(uli.X, uri.X), Math.Max(lli.X, lri.X));
                        var minBottom = Math.Min(Math.Min(uli.Y, uri.Y), Math.Min(lli.Y, lri.Y));
                        var maxTop = Math.Max(Math.Max(uli.Y, uri.Y), Math.Max(lli.Y, lri.Y));

                        var lb = converter.convert(new[] {minLeft, minBottom});
                        var rt = converter.convert(new[] {maxRight, maxTop});
                        var deltaX = Math.Abs(lb[0] - rt[0]);
                        tolerance = deltaX*0.02;
                    }
                    else
                    {
                        // With a scaled extent the click goes through
                        // TransformFromSceneToPixelPoint instead, and the width is taken from the
                        // scaled extent.
                        var xy = _map.MapMode.TransformFromSceneToPixelPoint(new XY(x, y));
                        p = converter.convert(new[] {xy.X, xy.Y});

                        var lb =
                            converter.convert(new[] {_map.MapMode.ScaledExtent.Left, _map.MapMode.ScaledExtent.Bottom});
                        var rt = converter.convert(new[] {_map.MapMode.ScaledExtent.Right, _map.MapMode.ScaledExtent.Top});
                        var deltaX = Math.Abs(lb[0] - rt[0]);
                        tolerance = deltaX*0.02;
                    }
                    var p1 = new RTree.Rectangle(p[1] + tolerance, p[0] - tolerance, p[1] - tolerance, p[0] + tolerance, 0, 0);
                    _selfeatIndexes = Intersects(_featIndexes.Intersects(p1), p[0], p[1], tolerance);
                }
            }
            return _selfeatIndexes.Count;
        }

        /// <summary>
        /// Adds one FID and requests a repaint only when it was not already selected, so repeated
        /// calls do not add duplicates.
        /// </summary>
        public int SelectGeometry(int FID)
        {
            if (Enabled)
            {
                lock (_semaphore)
                {
                    if (!_selfeatIndexes.Contains(FID))
                    {
                        _selfeatIndexes.Add(FID);
                        EmitRequestRepaint();
                    }
                }
            }
            return _selfeatIndexes.Count;
        }

        /// <summary>
        /// Empties the selection and requests a repaint, only while the layer is enabled.
        /// </summary>
        public void ClearSelection()
        {
            if (Enabled)
            {
                lock (_semaphore)
                {
                    _selfeatIndexes.Clear();
                    EmitRequestRepaint();
                }
            }
        }

        /// <summary>
        /// Refines R-tree hits against the first layer: point-like geometries are accepted as soon
        /// as their envelope was hit, and others must intersect a square buffer of tolerance around
        /// the click, built with DotSpatial. A FID already accepted is skipped. An exception ends
        /// the loop and returns the hits found so far.
        /// </summary>
        private List<int> Intersects(List<int> FIDs, double x, double y, double tolerance)
        {
            List<int> result = new List<int>();
            if (_filename == null || _projection == null)
            {
                return result;
            }

            try
            {
                Ogr.RegisterAll();

                var dataSource = Ogr.Open(_filename, 0);
                if (dataSource == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error opening vector file " + _filename);
                    return result;
                }
                var driver = dataSource.GetDriver();
                if (driver == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error loading vector file driver" + _filename);
                    return result;
                }
                var layer = dataSource.GetLayerByIndex(0);
                layer.ResetReading();
                layer.SetSpatialFilter(null);
                foreach (int fid in FIDs)
                {
                    if (!result.Contains(fid))
                    {
                        var feature = layer.GetFeature(fid);
                        OSGeo.OGR.Geometry geom = feature.GetGeometryRef();
                        
                        wkbGeometryType type = geom.GetGeometryType();
                        switch (type)
                        {
                            case wkbGeometryType.wkbUnknown:
                            case wkbGeometryType.wkbNone:
                            case wkbGeometryType.wkbMultiPoint:
                            case wkbGeometryType.wkbPoint:
                            case wkbGeometryType.wkbMultiPoint25D:
                            case wkbGeometryType.wkbPoint25D:
                                {
                                    result.Add(fid);
                                    break;
                                }
                            default:
                                {
                                    var geometry = GeometryUtils.GdalToDS(geom);
                                    var point = new DotSpatial.Topology.Point(x, y);
                                    // The square cap makes the buffer a square around the click
                                    // rather than a circle.
                                    if (point.Buffer(tolerance, DotSpatial.Topology.BufferStyle.CapSquare).Intersects(geometry))
                                    {
                                        result.Add(fid);
                                    }
                                }
                                break;
                        }

                        feature.Dispose();
                    }
                }
                dataSource.Dispose();
                return result;
            }
            catch (Exception e)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error checking if geometry intersects in " + _filename + ": " + e.Message);
            }
            return result;
        }

        /// <summary>
        /// Returns the live list; SelectGeometries replaces it with a new list, so a reference held
        /// across a selection no longer tracks it.
        /// </summary>
        public List<int> SelectedFeaturesIndexes
        {
            get { return _selfeatIndexes; }
        }

        /// <summary>
        /// Selection on double click happens only while something listens to
        /// FeatureIDSelectedEvent; the event carries the selected FIDs when any were hit, and a
        /// repaint is requested either way.
        /// </summary>
        private void MapDoubleClick(object sender, MapMouseEventArgs e)
        {
            if (FeatureIDSelectedEvent != null)
            {
                int x = e.X;
                int y = e.Y;
                int n = SelectGeometries(x, y);

                if (n > 0)
                    FeatureIDSelectedEvent(this, new FeatureIDSelectedArgs(this, _selfeatIndexes));

                EmitRequestRepaint();
            }
        }
    }
}
