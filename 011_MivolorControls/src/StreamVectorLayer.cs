/*
 * Displays an OGR-readable vector file as a map layer. OpenVectorFile scans every feature once,
 * stores each feature envelope in an R-tree keyed by FID in the file's own coordinates, and
 * records the layer extent in spherical Mercator. On each paint that is not a drag, the visible
 * view is converted back into the file projection and the R-tree yields candidate FIDs.
 * PaintFeatures then reopens the file, projects those features to the screen and renders geometry
 * and labels into two cached bitmaps, which drag frames simply shift. Selection converts a click
 * into file coordinates, narrows candidates with the R-tree and then tests the real geometry, with
 * _semaphore serializing painting and selection. Attribute reading, bounds lookups and export each
 * open the file afresh, so OpenVectorFile must run first to set the file name, projection and
 * index they all read.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using OSGeo.OGR;

using System.IO;
using System.Data;

using DotSpatial.Topology;
 
using Mivolor.Controls.Projections;

using OSGeo.OSR;
using System.Windows.Media.Imaging;
using System.Windows.Media;
using System.Windows;
using System.Collections.Concurrent;
using Mivolor.Controls.RTree;
using Mivolor.Controls.Geometries;
using Mivolor.Controls.Vector;
using System.Drawing;
using System.Threading;
using System.Windows.Threading;
using System.Reflection;

using Mivolor.Controls.Utils;
using DrawingContext = System.Windows.Media.DrawingContext;
using Pen = System.Drawing.Pen;
using Brush = System.Drawing.Brush;
using Color = System.Drawing.Color;
using Size = System.Drawing.Size;
using Geometry = OSGeo.OGR.Geometry;
using Envelope = OSGeo.OGR.Envelope;
using Feature = OSGeo.OGR.Feature;
using href.Utils;


namespace Mivolor.Controls
{
    /// <summary>
    /// A volatile map layer that reads features from the file on demand at paint time instead of
    /// holding them in memory; only envelopes, styles, selection and the two rendered bitmaps
    /// persist between paints.
    /// </summary>
    public class StreamVectorLayer : VolatileLayer 
    {
        /// <summary>
        /// _map supplies the layer count for default colours, the view transform, the drag state
        /// and the double-click event that drives selection.
        /// </summary>
        private readonly Map _map;
        /// <summary>
        /// Layer extent in spherical Mercator, reported through ServiceBounds; rebuilt from
        /// _boundsInFileProj when the reader announces a projection change.
        /// </summary>
        private Bounds _bounds = new Bounds();
        private string _filename = null;
        /// <summary>
        /// DotSpatial table read from the same file; ReadDataFile uses its row positions as IDs,
        /// and PaintFeatures takes label text from it when it is loaded.
        /// </summary>
        private DotSpatial.Data.AttributeTable _attributeTable = null;
        private ProjectionOsr _projection;
        /// <summary>
        /// Union of the file layers' extents in the file's own coordinates, kept so the Mercator
        /// extent can be rebuilt for a new projection; it stays null until OpenVectorFile reaches
        /// that step, which also gates the projection handler.
        /// </summary>
        private Bounds _boundsInFileProj = null;
        /// <summary>
        /// Bitmaps rebuilt by PaintFeatures at the map's pixel size, one for geometries and one for
        /// labels; drag frames redraw them shifted instead of reading the file again.
        /// </summary>
        private RenderTargetBitmap _rtbCache = null;
        private RenderTargetBitmap _rtbCacheLabels = null;
        /// <summary>
        /// Lock object shared by PaintLayer, PaintLayerLabels and the selection methods, so a
        /// repaint never reads the selection list or the caches while they are being replaced.
        /// </summary>
        private object _semaphore = new object();
        private string _captionColumn;
        /// <summary>
        /// Passed as the precise flag to the discrete-image transform in transformXY.
        /// </summary>
        private readonly bool _precise;
        private string _rotationAngleColumn = string.Empty;
        /// <summary>
        /// Screen rectangles of labels already placed in the current paint; PaintFeatures replaces
        /// it with an empty list at the start, so labels only compete within one frame.
        /// </summary>
        private List<RectangleF> _rectangleTextCollisions = new List<RectangleF>();
        /// <summary>
        /// Spatial index from feature envelope, in file coordinates, to FID; filled by
        /// OpenVectorFile and queried by painting and click selection.
        /// </summary>
        private RTree<int> _featIndexes = new RTree<int>();
        /// <summary>
        /// FIDs of selected features, matched against each feature's FID while painting;
        /// SelectGeometries replaces the list, SelectGeometry appends to it.
        /// </summary>
        private List<int> _selfeatIndexes = new List<int>();
        private List<int> _cachedselfeatIndexes = new List<int>();

        private StreamVectorFileReader _vectorFileReader;
        /// <summary>
        /// Encoding taken from the reader or found by sampling in ReadDataFile2; once it is
        /// non-null, ReadDataFile2 skips detection.
        /// </summary>
        private Encoding _DetectedEncoding;

        /// <summary>
        /// System.Drawing styles as given by callers; drawing uses the WPF counterparts below,
        /// filled by the property setters, while symbols and the text style are used directly.
        /// </summary>
        private List<Pen> _linePens = new List<Pen>();
        private List<Pen> _polygonPens = new List<Pen>();
        private List<Brush> _brushes = new List<Brush>();
        private List<Symbol> _symbols = new List<Symbol>();
        private TextStyle _textStyle = new TextStyle();

        /// <summary>
        /// WPF versions of the pens and brushes; only element 0 of each list is drawn with, through
        /// _pen, _ppen and _brush.
        /// </summary>
        private List<System.Windows.Media.Pen> _advancedLinePens = new List<System.Windows.Media.Pen>();
        private List<System.Windows.Media.Pen> _advancedPolygonPens = new List<System.Windows.Media.Pen>();
        private List<System.Windows.Media.Brush> _advancedBrushes = new List<System.Windows.Media.Brush>();

        /// <summary>
        /// Frozen first entries of the WPF lists: _pen strokes open lines, _ppen outlines polygons,
        /// _brush fills every geometry.
        /// </summary>
        private System.Windows.Media.Pen _pen;
        private System.Windows.Media.Pen _ppen;
        private System.Windows.Media.Brush _brush;

        /// <summary>
        /// Limits for encoding detection: at most this many layers, features per layer and
        /// code-page suggestions are sampled; the layer limit is lowered to the actual layer count
        /// on first use and stays lowered for this instance.
        /// </summary>
        private int _HOW_MANY_LAYERS_USE_TO_DETERMINE_ENCODING = 10;
        private int _HOW_MANY_FEATURES_USE_TO_DETERMINE_ENCODING = 40;
        private int _HOW_MANY_SUGGESTIONS_OF_ENCODING_SEARCH = 64;


        /// <summary>
        /// Builds a layer whose colours come from its position: map.GetLayerCount() indexes the
        /// default palette, so each newly added layer takes the next colour (see GetDefaultPen for
        /// the mapping).
        /// </summary>
        public StreamVectorLayer(Map map, bool precise):
            base(map.MapContext)
        {
            _map = map;
            _precise = precise;// use precise transformation: convert every point individually.

            int index = map.GetLayerCount();
            
            //create default layer and symbols
            _linePens.Add(StreamVectorLayer.GetDefaultPen(index));
            _polygonPens.Add(StreamVectorLayer.GetDefaultPen(index));
            _brushes.Add(StreamVectorLayer.GetDefaultBrush(index));
            _symbols.Add(StreamVectorLayer.GetDefaultSymbol(index));

            

            // The same converted pen instance goes into both WPF lists, so line strokes and
            // polygon outlines share one object until a setter replaces either list.
            System.Windows.Media.Pen polygonPen = DrawingUtils.ConvertPen(StreamVectorLayer.GetDefaultPen(index));
            if (polygonPen != null)
                _advancedLinePens.Add(polygonPen);
            if (polygonPen != null)
                _advancedPolygonPens.Add(polygonPen);
            System.Windows.Media.Brush advBrusho = DrawingUtils.ConvertBrush(StreamVectorLayer.GetDefaultBrush(index));
            if (advBrusho != null)
                _advancedBrushes.Add(advBrusho);

            // Element 0 must exist here; Freeze makes the WPF pen and brush unmodifiable, and
            // frozen objects may be used from any thread by the drawing code.
            _pen = _advancedLinePens[0];
            _pen.Freeze();
            _ppen = _advancedPolygonPens[0];
            _ppen.Freeze();
            _brush = _advancedBrushes[0];
            _brush.Freeze();

            

            ApplyAntialiasing = true;//Antialiasing help, but more time.
        }

        /// <summary>
        /// Same defaults as the first constructor; then any non-empty list or non-null text style
        /// passed in replaces the stored one. The WPF pens and brush set at the end still come from
        /// the default palette, so passed-in pens and brushes change drawing only once the
        /// LinePens, PolygonPens or Brushes setters run, while symbols and the text style take
        /// effect at once.
        /// </summary>
        public StreamVectorLayer(string layername, Map map, List<Pen> linePens, List<Pen> polygonPens, List<Brush> brushes, List<Symbol> symbols, TextStyle textStyle, bool precise): base(map.MapContext)
        {

            int index = map.GetLayerCount();
            _map = map;

            _precise = precise;// use precise transformation: convert every point individually.

            //create default layer and symbols
            _linePens.Add(StreamVectorLayer.GetDefaultPen(index));
            _polygonPens.Add(StreamVectorLayer.GetDefaultPen(index));
            _brushes.Add(StreamVectorLayer.GetDefaultBrush(index));
            _symbols.Add(StreamVectorLayer.GetDefaultSymbol(index));
            System.Windows.Media.Pen polygonPen = DrawingUtils.ConvertPen(StreamVectorLayer.GetDefaultPen(index));
            if (polygonPen != null)
                _advancedLinePens.Add(polygonPen);
            if (polygonPen != null)
                _advancedPolygonPens.Add(polygonPen);
            System.Windows.Media.Brush advBrusho = DrawingUtils.ConvertBrush(StreamVectorLayer.GetDefaultBrush(index));
            if (advBrusho != null)
                _advancedBrushes.Add(advBrusho);
            ApplyAntialiasing = true;//Antialiasing help, but more time.

            if (linePens!= null && linePens.Count > 0)
                this._linePens = linePens;
            if (polygonPens != null && polygonPens.Count > 0)
                this._polygonPens = polygonPens;
            if (brushes != null && brushes.Count > 0)
                this._brushes = brushes;
            if (symbols!= null && symbols.Count > 0)
                this._symbols = symbols;
            if (textStyle!=null)
                this._textStyle = textStyle;

            _pen = _advancedLinePens[0];
            _pen.Freeze();
            _ppen = _advancedPolygonPens[0];
            _ppen.Freeze();
            _brush = _advancedBrushes[0];
            _brush.Freeze();
        }
        /// <summary>
        /// Detaches from the reader's ProjectionChanged event; because that event holds a reference
        /// to this layer, the finalizer can only run once the reader is unreachable as well.
        /// </summary>
        ~StreamVectorLayer()
        {
            if (_vectorFileReader != null)
            {
                _vectorFileReader.ProjectionChanged -= streamVectorFileReader_ProjectionChanged;
            }
        }

        #region Events

        /// <summary>
        /// Raised by the double-click handler with this layer and the current selection, only when
        /// at least one feature was hit.
        /// </summary>
        public event FeatureIDSelectedHandler FeatureIDSelectedEvent;

        public delegate void VectorLayerDrawingProgressUpdateEventHandler(object sender, VectorLayerDrawingProgressUpdateEventArgs e);
        /// <summary>
        /// Progress snapshot for drawing; Percent uses integer division, e.g. feature 37 of 200
        /// gives 3700 / 200 = 18. TotalFeatures must be nonzero, since the constructor divides by
        /// it.
        /// </summary>
        public class VectorLayerDrawingProgressUpdateEventArgs
        {
            public readonly int TotalFeatures;
            public readonly int CurrentFeature;
            public readonly int Percent;
            public VectorLayerDrawingProgressUpdateEventArgs(int p_TotalFeatures,
                                                                                                       int p_CurrentFeature)
            {
                this.TotalFeatures = p_TotalFeatures;
                this.CurrentFeature = p_CurrentFeature;
                this.Percent = this.CurrentFeature * 100 / this.TotalFeatures;
            }
        }
        /// <summary>
        /// Raised only while drawing a single-layer shapefile, at the rate worked out in
        /// PaintFeatures.
        /// </summary>
        public event VectorLayerDrawingProgressUpdateEventHandler VectorLayerDrawingProgressUpdate;
        protected virtual void OnVectorLayerDrawingProgressUpdate(VectorLayerDrawingProgressUpdateEventArgs e)
        {
            if (VectorLayerDrawingProgressUpdate != null)
            {
                VectorLayerDrawingProgressUpdate(this, e);
            }
        }

        public delegate void WriteEventHandler(WriteEventArgs evt);

        /// <summary>
        /// Export progress from WriteToFile: one start event, periodic events, and a final
        /// completion event.
        /// </summary>
        public event WriteEventHandler Writing; 
        #endregion

        #region Public Methods

        /// <summary>
        /// Hooks double-click selection; Uninitialize must undo it so the map stops calling into a
        /// removed layer.
        /// </summary>
        public override void Initialize()
        {
            _map.MapDoubleClick += VectorFileReader_OnMapDoubleClick;
        }
        public override void Uninitialize()
        {
            _map.MapDoubleClick -= VectorFileReader_OnMapDoubleClick;
        }

        public StreamVectorFileReader TryOpenCachedVectorFile(string shapeFile)
        {
            return null;
        }

        public void OpenVectorFile(Vector.WFSGdal vectorFileReader)
        { 
            
        }
        /// <summary>
        /// Binds the layer to a reader and builds everything later calls depend on: file name,
        /// projection, encoding, attribute table, the FID R-tree and the Mercator extent. Errors
        /// are logged rather than thrown, and the layer then keeps whatever bounds it had before.
        /// </summary>
        public void OpenVectorFile(StreamVectorFileReader streamVectorFileReader)
        {
            _vectorFileReader = streamVectorFileReader;
            _vectorFileReader.ProjectionChanged += streamVectorFileReader_ProjectionChanged;
            _filename = streamVectorFileReader.FilePath;
            _projection = streamVectorFileReader.Projection;
            _DetectedEncoding = streamVectorFileReader.DetectedEncoding;

            // The DotSpatial table is opened whenever a path exists; ReadDataFile and label
            // drawing read from it.
            if (_filename != null)
                _attributeTable = new DotSpatial.Data.AttributeTable(_filename);

            try
            {
                // Drivers are registered before opening; the 0 opens the data source read-only.
                Ogr.RegisterAll();
                DataSource ds = Ogr.Open(_filename, 0);
                if (ds == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error opening vector file " + _filename);
                    return;
                }
                Driver drv = ds.GetDriver();
                if (drv == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error loading vector file driver" + _filename);
                    return;
                }
                // The first layer with a valid extent seeds the union and later ones expand it;
                // layers whose GetExtent returns nonzero are left out, and if none succeed the
                // default Bounds is kept.
                bool firstExtendSet = true;
                Mivolor.Controls.Bounds extent = new Mivolor.Controls.Bounds();

                for (int indiceLayer = 0; indiceLayer < ds.GetLayerCount(); indiceLayer++)
                {

                    OSGeo.OGR.Layer layer = ds.GetLayerByIndex(indiceLayer);
                    Envelope ext = new Envelope();
                    int ok = layer.GetExtent(ext, -1);
                    if (ok == 0)
                    {
                        if (firstExtendSet)
                        {
                            extent = new Mivolor.Controls.Bounds(ext.MinX, ext.MinY, ext.MaxX, ext.MaxY);
                            firstExtendSet = false;
                        }
                        else
                            extent.Expand(new Mivolor.Controls.Bounds(ext.MinX, ext.MinY, ext.MaxX, ext.MaxY));
                    }
                    // Rewinds the cursor and drops any spatial filter so every feature in the
                    // layer is visited.
                    layer.ResetReading();
                    layer.SetSpatialFilter(null);
                    int index = 0;
                    while (true)
                    {
                        Feature feature = layer.GetNextFeature();
                        if (feature == null) break;
                        // The R-tree is keyed on the FID that GetFeature later uses; features
                        // without geometry are skipped and so are never drawn or selected. Entries
                        // are added to whatever the index already holds, since ClearRTree is not
                        // called here.
                        index = feature.GetFID();
                        OSGeo.OGR.Envelope env = new Envelope();
                        Geometry g = feature.GetGeometryRef();
                        if (g == null) { feature.Dispose(); continue; }
                        g.GetEnvelope(env);
                        // Envelopes stay in file coordinates; painting and selection convert the
                        // view or click into this projection before querying.
                        this.AddToRTree(index, new Bounds(env.MinX, env.MinY, env.MaxX, env.MaxY));
                        feature.Dispose();
                    }
                }
                // The data source is closed here; every later method opens the file again.
                ds.Dispose();
                _boundsInFileProj = new Bounds(extent);
                // Only the two extent corners are converted to spherical Mercator to form
                // ServiceBounds.
                Mivolor.Controls.Projections.ProjectionConverter projConv = new ProjectionConverter(streamVectorFileReader.Projection, ProjectionOsr.SphericalMercator);
                double[] coordLowerLeft = projConv.convert(new double[] { extent.Left, extent.Bottom });
                double[] coordUpperRight = projConv.convert(new double[] { extent.Right, extent.Top });
                _bounds = new Bounds(coordLowerLeft[0], coordLowerLeft[1], coordUpperRight[0], coordUpperRight[1]);
            }
            catch (System.Exception ex)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error reading vector file " + _filename + ": " + ex.Message);
            }
        }

        /// <summary>
        /// Rebuilds the Mercator extent from the stored file-projection extent under the new
        /// projection. The R-tree needs no rebuild because every query converts into _projection at
        /// query time. Does nothing before OpenVectorFile has set _boundsInFileProj.
        /// </summary>
        private void streamVectorFileReader_ProjectionChanged(object sender, ProjectionEventArgs e)
        {
            if (_boundsInFileProj != null)
            {
                // Takes the sender as the current reader; a sender of any other type leaves
                // _vectorFileReader null.
                _vectorFileReader = sender as StreamVectorFileReader;
                _projection = e.Projection;
                Mivolor.Controls.Projections.ProjectionConverter projConv = new ProjectionConverter(_projection, ProjectionOsr.SphericalMercator);
                double[] coordLowerLeft = projConv.convert(new double[] { _boundsInFileProj.Left, _boundsInFileProj.Bottom });
                double[] coordUpperRight = projConv.convert(new double[] { _boundsInFileProj.Right, _boundsInFileProj.Top });
                _bounds = new Bounds(coordLowerLeft[0], coordLowerLeft[1], coordUpperRight[0], coordUpperRight[1]);
            }
        }


        /// <summary>
        /// Builds a table from the DotSpatial attribute table: a Geometry ID column holding each
        /// row's zero-based position, then a copy of every attribute column. IDList, when not null,
        /// keeps only those positions; filter keeps rows where any column's text contains it
        /// ignoring case, e.g. filter "ab" matches the value "CAB". Errors are logged and rethrown.
        /// </summary>
        public DataTable ReadDataFile(string filter,List<int> IDList)
        {
            DataTable datos = new DataTable("GeometryProperties");
            try
            {
                
                // Created lazily when OpenVectorFile did not create one.
                if (_attributeTable == null) _attributeTable = new DotSpatial.Data.AttributeTable(_filename);

                DataColumn datoColumn1 = new DataColumn();
                datoColumn1.DataType = System.Type.GetType("System.Int32");
                datoColumn1.ColumnName = "Geometry ID";
                datoColumn1.AutoIncrement = false;
                datoColumn1.Caption = "Geometry ID";
                datoColumn1.ReadOnly = false;
                datoColumn1.Unique = false;
                datos.Columns.Add(datoColumn1);

                foreach(DataColumn attColumn in _attributeTable.Table.Columns)
                {
                    DataColumn datoColumn = new DataColumn();
                    datoColumn.DataType = attColumn.DataType;
                    datoColumn.ColumnName = attColumn.ColumnName;
                    datoColumn.AutoIncrement = false;
                    datoColumn.Caption = attColumn.Caption;
                    datoColumn.ReadOnly = false;
                    datoColumn.Unique = false;
                    datos.Columns.Add(datoColumn);
                }

                bool toInclude = true;
                bool hasFilter;
                bool containsFilterValue;
                int cont = 0;
                foreach (DataRow linea in _attributeTable.Table.Rows)
                {
                    toInclude = true;
                    // IDs here are row positions counted by cont, not OGR FIDs.
                    if (IDList != null && !IDList.Contains(cont)) toInclude = false;
                    if (toInclude)
                    {
                        // A null, empty or all-space filter accepts every row that passed the ID
                        // check.
                        hasFilter = filter != null &&  filter.Trim() != string.Empty;
                        containsFilterValue = false;
                        if (hasFilter)
                        {
                            for (int cont2 = 0; cont2 < _attributeTable.Table.Columns.Count; cont2++)
                            {
                                if (linea[cont2].ToString().ToUpper().Contains(filter.ToUpper()))
                                {
                                    containsFilterValue = true;
                                    break;
                                }
                            }
                                
                        }
                        else
                        {
                            containsFilterValue = true;
                        }
                        if (containsFilterValue)
                        {
                            DataRow registro = datos.NewRow();
                            registro[0] = cont;
                            for (int cont2 = 0; cont2 < _attributeTable.Table.Columns.Count; cont2++)
                            {
                                registro[cont2 + 1] = linea[cont2];
                            }
                            datos.Rows.Add(registro);
                        }
                    }
                    // cont advances for every row, included or not, so IDs always equal the source
                    // row positions.
                    cont++;
                }
                
            }
            catch (System.Exception ex)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error reading data of vector file " + _filename + ": " + ex.Message);
                throw;
            }
            return datos;
        }

        /// <summary>
        /// Reads attributes through OGR instead: one Geometry ID column holding the FID, then a
        /// column for each field of every layer, typed from the OGR field type. Only features with
        /// FID of at least 0, listed in IDList by FID when it is given, and matching the filter are
        /// returned. filter must not be null, and an empty string accepts everything. Errors are
        /// logged and rethrown.
        /// </summary>
        public DataTable ReadDataFile2(string filter, List<int> IDList)
        {
            DataTable datos = new DataTable("GeometryProperties");
            try
            {
                DataColumn datoColumn1 = new DataColumn();
                datoColumn1.DataType = System.Type.GetType("System.Int32");
                datoColumn1.ColumnName = "Geometry ID";
                datoColumn1.AutoIncrement = false;
                datoColumn1.Caption = "Geometry ID";
                datoColumn1.ReadOnly = false;
                datoColumn1.Unique = false;
                datos.Columns.Add(datoColumn1);

                // Open or driver failures return the table holding only the ID column.
                Ogr.RegisterAll();
                DataSource ds = Ogr.Open(_filename, 0);
                if (ds == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error opening data vector file " + _filename);
                    return datos;
                }
                Driver drv = ds.GetDriver();
                if (drv == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error loading data vector file driver" + _filename);
                    return datos;
                }

                if (ds.GetLayerCount() > 0)
                {
                    //Adjust encoding based on a rate of the layers and features of each.
                    if (_DetectedEncoding == null)
                    {
                        // Detection runs once per instance: string fields of up to 40 features
                        // from each of up to 10 layers are gathered as UTF-8 bytes into one
                        // buffer. With 3 layers the limit becomes 3 and stays 3 for this instance.
                        if (ds.GetLayerCount() < _HOW_MANY_LAYERS_USE_TO_DETERMINE_ENCODING) _HOW_MANY_LAYERS_USE_TO_DETERMINE_ENCODING = ds.GetLayerCount();
                        List<byte> aTotalBytesFromAllYourLayers = new List<byte>();
                        for (int i = 0; i < _HOW_MANY_LAYERS_USE_TO_DETERMINE_ENCODING; i++) //Rate a layer
                        {
                            ds.GetLayerByIndex(i).ResetReading();
                            bool read = true;
                            int numberOfFeatures = 0;
                            while (true)
                            {
                                Feature feature = ds.GetLayerByIndex(i).GetNextFeature();
                                // read turns false once the per-layer count is reached, so the
                                // loop ends at the next fetch.
                                if (feature == null || read == false) break;
                                FeatureDefn featureDefn = ds.GetLayerByIndex(i).GetLayerDefn();
                                if (feature != null)
                                {
                                    for (int indiceCampo = 0; indiceCampo < feature.GetFieldCount(); indiceCampo++)
                                    {
                                        OSGeo.OGR.FieldDefn fieldDefn = featureDefn.GetFieldDefn(indiceCampo);

                                        if (fieldDefn.GetFieldType() == FieldType.OFTString)
                                        {
                                            String stringAtCursor;
                                            stringAtCursor = feature.GetFieldAsString(indiceCampo);
                                            aTotalBytesFromAllYourLayers.AddRange(Encoding.UTF8.GetBytes(stringAtCursor));    
                                        }
                                    }
                                    numberOfFeatures++;
                                    if (_HOW_MANY_FEATURES_USE_TO_DETERMINE_ENCODING <= numberOfFeatures) read = false;
                                }
                            }
                        }
                        // If one of the up to 64 suggestions is the Encoding.UTF8 object it is
                        // chosen; otherwise the single best guess is used, then UTF-8 as the last
                        // fallback. The result is stored and logged, but field text below is still
                        // taken as OGR returns it.
                        Encoding[] eArrayOfEncodingPossibilities = href.Utils.EncodingTools.DetectInputCodepages(aTotalBytesFromAllYourLayers.ToArray(), _HOW_MANY_SUGGESTIONS_OF_ENCODING_SEARCH);
                        foreach (Encoding eOneOfTheEncodings in eArrayOfEncodingPossibilities)
                        {
                            ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_INFO, string.Format("Valid encodings founded: {0},{1},{2}", eOneOfTheEncodings.EncodingName, eOneOfTheEncodings.CodePage, eOneOfTheEncodings.BodyName));
                            if (eOneOfTheEncodings == Encoding.UTF8)
                            {
                                _DetectedEncoding = eOneOfTheEncodings;
                            }
                        }
                        if (_DetectedEncoding == null)
                        {
                            _DetectedEncoding = href.Utils.EncodingTools.DetectInputCodepage(aTotalBytesFromAllYourLayers.ToArray());
                        }
                        if (_DetectedEncoding == null)
                        {
                            _DetectedEncoding = Encoding.UTF8;
                        }
                        ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_INFO, string.Format("Determine codification for vector: {0},{1},{2}", _DetectedEncoding.EncodingName, _DetectedEncoding.CodePage, _DetectedEncoding.BodyName));

                    }

                    //Adjust result dataset
                    //Set columns of datatable
                    for (int indiceLayer = 0; indiceLayer < ds.GetLayerCount(); indiceLayer++)
                    {
                        ds.GetLayerByIndex(indiceLayer).ResetReading();
                        Feature feature = ds.GetLayerByIndex(indiceLayer).GetNextFeature();
                        FeatureDefn featureDefn = ds.GetLayerByIndex(indiceLayer).GetLayerDefn();
                        // A column is added for every field of every layer, so a field name
                        // repeated across layers, or one equal to "Geometry ID", makes Columns.Add
                        // throw and the whole read fail.
                        for (int indiceCampo = 0; indiceCampo < featureDefn.GetFieldCount(); indiceCampo++)
                        {
                            OSGeo.OGR.FieldDefn fieldDefn = featureDefn.GetFieldDefn(indiceCampo);
                            DataColumn datoColumn = new DataColumn();

                            // OGR type to column type: string, 32-bit int, double and DateTime;
                            // every other OGR type becomes string.
                            FieldType gdalColType = fieldDefn.GetFieldType();
                            if (gdalColType == FieldType.OFTString)
                            {
                                datoColumn.DataType = typeof(string);     
                            }
                            else if (gdalColType == FieldType.OFTInteger)//C++ type:OGRFieldType.OFTInteger, GDAL Type: em_Integer             .Net // 32bit integer (+-2.1e9)
                            {
                                datoColumn.DataType = typeof(int);
                            }
                            else if (gdalColType == FieldType.OFTReal)//C++ type:OGRFieldType.OFTRea,  GDAL type: em_Float                    .Net //double
                            {
                                datoColumn.DataType = typeof(Double);
                            }
                            else if (gdalColType == FieldType.OFTDate)
                            {
                                datoColumn.DataType = typeof(DateTime);
                            }
                            else
                            {
                                datoColumn.DataType = typeof(string);
                            }
                            
                            datoColumn.ColumnName = fieldDefn.GetNameRef();
                            datoColumn.AutoIncrement = false;
                            datoColumn.Caption = fieldDefn.GetNameRef();
                            datoColumn.ReadOnly = false;
                            datoColumn.Unique = false;
                            datos.Columns.Add(datoColumn);
                        }
                    }


                    //Fill the datatable
                    String filterCaseInSensitiveDefFilter = filter.ToUpperInvariant();
                    // The filter comparison is case-insensitive by invariant upper-casing of both
                    // sides; the FID text and every field value are candidates.
                    for (int indiceLayer = 0; indiceLayer < ds.GetLayerCount(); indiceLayer++)
                    {
                        ds.GetLayerByIndex(indiceLayer).ResetReading();
                        FeatureDefn featureDefn = ds.GetLayerByIndex(indiceLayer).GetLayerDefn();
                        bool toInclude = true;
                        while (true)
                        {
                            Feature feature = ds.GetLayerByIndex(indiceLayer).GetNextFeature();
                            if (feature == null) break;
                            int index = feature.GetFID();
                            toInclude = true;
                            // IDList is matched against FIDs here, unlike the row positions used
                            // by ReadDataFile.
                            if (IDList != null && !IDList.Contains(index)) toInclude = false;
                            if (toInclude)
                            {
                                int countContadorDeFields = feature.GetFieldCount();
                                if (index >= 0) //Ignore geometry
                                {
                                    // An empty filter passes at once; otherwise the FID text is
                                    // tried first, e.g. filter "12" passes FID 112.
                                    bool passedFilter = filter == string.Empty;
                                    
                                    if (!passedFilter)
                                    {
                                        //Filter for Geometry ID
                                        if (index.ToString().ToUpperInvariant().Contains(filterCaseInSensitiveDefFilter))
                                        {
                                            passedFilter = true;
                                        }
                                    }
                                    DataRow registro = datos.NewRow();
                                    registro[0] = index;

                                    for (int indiceCampo = 0; indiceCampo < countContadorDeFields; indiceCampo++)
                                    {
                                        OSGeo.OGR.FieldDefn fieldDefn = featureDefn.GetFieldDefn(indiceCampo);
                                        String loadedString;
                                        FieldType gdalColType = fieldDefn.GetFieldType();
                                        
                                        if (gdalColType == FieldType.OFTString)
                                        {
                                            String stringToEncodeAndConvert = feature.GetFieldAsString(indiceCampo);
                                            // OGR hands back the text already decoded, so it is
                                            // kept as it is.
                                            loadedString = stringToEncodeAndConvert;
                                        }
                                        else if (gdalColType == FieldType.OFTInteger)
                                        {
                                            //C++ type:OGRFieldType.OFTInteger (ogr_core) GDAL Type: em_Integer             .Net // 32bit integer (+-2.1e9)
                                            String stringToInt = feature.GetFieldAsString(indiceCampo);
                                            // Empty or non-numeric integer text is stored as "0",
                                            // e.g. "12abc" becomes "0" while "42" stays "42";
                                            // values outside the 32-bit range also fail TryParse
                                            // and become "0".
                                            int dummy = 0;
                                            if (stringToInt == string.Empty || !Int32.TryParse(stringToInt, out dummy))
                                            {
                                                loadedString = "0";
                                            }
                                            else
                                            {
                                                loadedString = stringToInt;
                                            }
                                        }
                                        else if (gdalColType == FieldType.OFTReal)
                                        {
                                            //C++ type:OGRFieldType.OFTRea,  GDAL type: em_Float                    .Net //double
                                            Double valueOfDouble = feature.GetFieldAsDouble(indiceCampo);
                                            // Real values are formatted with the current culture
                                            // before being stored.
                                            loadedString = valueOfDouble.ToString();
                                        }
                                        else if (gdalColType == FieldType.OFTDate)
                                        {
                                            string stringtoDateTime = feature.GetFieldAsString(indiceCampo);
                                            loadedString = stringtoDateTime;
                                        }
                                        else
                                        {
                                            loadedString = feature.GetFieldAsString(indiceCampo);
                                        }
                                       

                                        // Each field goes to the column of its name.
                                        registro[fieldDefn.GetNameRef()] = loadedString;
                                        // The row is filled completely even when it is later
                                        // dropped, because the filter can only be decided once
                                        // every field has been seen.
                                        if (!passedFilter)
                                        {
                                            //Filter one of the columns
                                            if (loadedString.ToUpperInvariant().Contains(filterCaseInSensitiveDefFilter)) 
                                            {
                                                passedFilter = true;
                                            }
                                        }
                                    }
                                    if (passedFilter)
                                    {
                                        datos.Rows.Add(registro);
                                    }
                                }

                            }
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error reading data of vector file " + _filename + ": " + ex.Message);
                throw;
            }
            return datos;
            
        }

        /// <summary>
        /// Copies every layer of the source file into a new file of the chosen format, reprojecting
        /// geometries from the layer projection to projection. The target and its side files are
        /// deleted first. Errors are logged, not thrown, and a final progress event carrying
        /// TaskCompleted fires in every case, early returns included.
        /// </summary>
        public void WriteToFile(string filename, Vector.VectorFileWriter.OUTPUT_FORMAT format, ProjectionOsr projection)
        {
            // The progress total starts at 100 so the step size below is never zero.
            int totalSteps = 100;
            try
            {
                Ogr.RegisterAll();
                DataSource inputDataSource = Ogr.Open(_filename, 0);
                if (inputDataSource == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error opening data vector file " + _filename);
                    return;
                }
                Driver inputDriver = inputDataSource.GetDriver();
                if (inputDriver == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error loading data vector file driver" + _filename);
                    return;
                }
                Driver outputDriver = getDriver(format);
                if (outputDriver == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error loading vector driver for" + filename + ", " + format);
                    return;
                }

                DataSource outputDataSource=null;
                
                
                
                // Deletes an existing target through the output driver, ignoring any error, then
                // always removes leftover files by extension.
                try
                {
                    try
                    {
                        outputDataSource = Ogr.Open(filename, 0);
                        if (outputDataSource != null) outputDriver.DeleteDataSource(filename);
                    }
                    catch { }

                }
                finally
                {
                    if (outputDataSource != null)
                        outputDataSource.Dispose();
                    deleteFiles(filename,format);
                }



                string[] papszOptions = null;
                // For DXF and MapInfo, the process working directory becomes this assembly's
                // folder so the relative header and trailer paths resolve there; CodeBase is a
                // file URI, so its directory part is turned back into a local path through Uri.
                // The change stays in effect for the whole process.
                if (format == VectorFileWriter.OUTPUT_FORMAT.DXF || format == VectorFileWriter.OUTPUT_FORMAT.MAPINFO)
                {
                    string codeBase = Assembly.GetExecutingAssembly().GetName().CodeBase;
                    string dllPath = System.IO.Path.GetDirectoryName(codeBase);
                    Uri dllDirUri = new Uri(dllPath);

                    System.Environment.CurrentDirectory = dllDirUri.LocalPath;

                    papszOptions = new string[] { "HEADER=./header.dxf", "TRAILER=./trailer.dxf" };
                }



                DataSource outputDS = outputDriver.CreateDataSource(filename, papszOptions);
                if (outputDS == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error Unable generate vector data set " + filename);
                    return;
                }

                //get projections
                OSGeo.OSR.SpatialReference inputProj = new SpatialReference("");
                // Both spatial references are built from PROJ.4 strings; inputProj is attached to
                // each cloned geometry so that TransformTo knows its source system.
                inputProj.ImportFromProj4(this._projection.Proj4);

                OSGeo.OSR.SpatialReference outputProj = new SpatialReference("");
                outputProj.ImportFromProj4(projection.Proj4);

                ProjectionConverter prjConv = new ProjectionConverter(_projection, projection);
                

                //Starting at 100 and adding the number of features to write. 
                //Then firing event of writing progress

                for (int i = 0; i < inputDataSource.GetLayerCount(); i++)
                {
                    OSGeo.OGR.Layer inputLayer = inputDataSource.GetLayerByIndex(i);
                    // GetFeatureCount(1) forces a full count. E.g. 900 features in all give
                    // totalSteps 1000, so progress fires every 50 features.
                    totalSteps += inputLayer.GetFeatureCount(1);
                }
                // totalSteps is at least 100, so this is at least 5 and the modulo below never
                // divides by zero.
                int intermediateStepsMod = totalSteps / 20;
                int totalFeaturesProcessed = 0;

                OnWriting(new WriteEventArgs(0, totalSteps, "ExportRaster_Title")); //workaround to init gui


                for (int indiceLayer = 0; indiceLayer < inputDataSource.GetLayerCount(); indiceLayer++)
                {
                    OSGeo.OGR.Layer inputLayer = inputDataSource.GetLayerByIndex(indiceLayer);
                    // Each output layer keeps the source name and geometry type but uses the
                    // output spatial reference; its fields repeat the source layer definition by
                    // name and type.
                    OSGeo.OGR.Layer outputLayer = outputDS.CreateLayer(inputLayer.GetName(), outputProj, inputLayer.GetGeomType(), null);

                    inputLayer.ResetReading();
                    Feature firstInput = inputLayer.GetNextFeature();
                    FeatureDefn inputFeatureDefn = inputLayer.GetLayerDefn(); 
                    // Output fields follow the layer definition, counted from the layer definition.
                    for (int k = 0; k < inputFeatureDefn.GetFieldCount(); k++)
                    {
                        OSGeo.OGR.FieldDefn inputFieldDefn = inputFeatureDefn.GetFieldDefn(k);
                        string fieldName = inputFieldDefn.GetName();
                        OSGeo.OGR.FieldDefn outputFieldDefn = new FieldDefn(fieldName, inputFieldDefn.GetFieldType());
                        outputLayer.CreateField(outputFieldDefn, 1);
                    }
                    inputLayer.ResetReading();

                    while (true)
                    {
                        Feature inputFeature = inputLayer.GetNextFeature();

                        if (inputFeature == null) break;
                        
                        
                        // Fires at processed counts 0, mod, 2 × mod and so on.
                        if (totalFeaturesProcessed % intermediateStepsMod == 0) OnWriting(new WriteEventArgs(totalFeaturesProcessed, totalSteps, null));

                        int fid = inputFeature.GetFID();
                        Geometry inputGeom = inputFeature.GetGeometryRef();

                        //Create New Feature
                        Feature newFeature = new Feature(outputLayer.GetLayerDefn());
                        try
                        {
                            //Export Attribute table
                            for (int k = 0; k < inputFeature.GetFieldCount(); k++)
                            {
                                OSGeo.OGR.FieldDefn inputFieldDefn = inputFeatureDefn.GetFieldDefn(k);
                                if (inputFieldDefn.GetFieldType() == FieldType.OFTString)
                                {
                                    newFeature.SetField(inputFieldDefn.GetName(),  inputFeature.GetFieldAsString(k));
                                }
                                else if (inputFieldDefn.GetFieldType() == FieldType.OFTInteger)
                                {
                                    newFeature.SetField(inputFieldDefn.GetName(), inputFeature.GetFieldAsInteger(k));
                                }
                                else if (inputFieldDefn.GetFieldType() == FieldType.OFTReal)
                                {
                                    newFeature.SetField(inputFieldDefn.GetName(), inputFeature.GetFieldAsDouble(k));
                                }
                            }
                            // The source FID is set on the new feature before it is written.
                            newFeature.SetFID(fid);
                            //Export Geometry
                            if (inputGeom != null)
                            {
                                // The geometry is cloned so reprojection leaves the source feature
                                // untouched; a feature is written only when it has a geometry and
                                // TransformTo returns 0.
                                Geometry clonedGeom = inputGeom.Clone();
                                clonedGeom.AssignSpatialReference(inputProj);
                                int ok = clonedGeom.TransformTo(outputProj);
                                if(ok==0)
                                {
                                    newFeature.SetGeometry(clonedGeom);
                                    outputLayer.CreateFeature(newFeature);
                                }
                            }
                        }
                        finally
                        {
                            // The new feature is disposed whether or not it was written.
                            if (newFeature != null)
                                newFeature.Dispose();
                            
                        }
                        totalFeaturesProcessed++;
                        inputFeature.Dispose();
                    }
                    
                }
                inputDataSource.Dispose();
                outputDS.Dispose();
            }
            catch (System.Exception ex)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error writing vector file " + _filename + ": " + ex.Message);

            }
            finally
            {
                OnWriting(new WriteEventArgs(totalSteps, totalSteps,"TaskCompleted"));
            }
        }

        /// <summary>
        /// Delegates to the reader; returns an empty list when no reader is bound.
        /// </summary>
        public List<string> GetMetadataFields()
        {
            List<string> metadata_fields = new List<string>();
            if (_vectorFileReader != null)
            {
                return _vectorFileReader.LoadMetadataFields();
            }
            return metadata_fields;
        }
        /// <summary>
        /// The setter converts to WPF pens and freezes element 0 as the line pen, so the list must
        /// convert to at least one pen.
        /// </summary>
        public List<Pen> LinePens
        {
            get { return _linePens; }
            set { _linePens = value;
                 _advancedLinePens = DrawingUtils.ConvertPens(value);
                _pen = _advancedLinePens[0];
                _pen.Freeze();

                
            }
        }

        /// <summary>
        /// Same pattern as LinePens, for polygon outlines.
        /// </summary>
        public List<Pen> PolygonPens
        {
            get { return _polygonPens; }
            set { _polygonPens = value;
                 _advancedPolygonPens = DrawingUtils.ConvertPens(value);
                _ppen = _advancedPolygonPens[0];
                _ppen.Freeze();
            }
        }

        /// <summary>
        /// Same pattern; element 0 fills every drawn geometry, though open lines are created
        /// unfilled.
        /// </summary>
        public List<Brush> Brushes
        {
            get { return _brushes; }
            set { _brushes = value; 
                _advancedBrushes = DrawingUtils.ConvertBrushes(value);
                _brush = _advancedBrushes[0];
                _brush.Freeze();
                }
        }

        /// <summary>
        /// Used as they are when drawing point features.
        /// </summary>
        public List<Symbol> Symbols
        {
            get { return _symbols; }
            set { _symbols = value; }
        }

        /// <summary>
        /// Font and colour of labels; DrawLabel draws nothing while this, its Font or its FontColor
        /// is null.
        /// </summary>
        public TextStyle TextStyle
        {
            get { return _textStyle; }
            set { _textStyle = value; }
        }

        /// <summary>
        /// Null until a reader is bound.
        /// </summary>
        public string FilePath
        {
            get { if (_vectorFileReader != null) return _vectorFileReader.FilePath;
                   return null;
            }
        }

        public StreamVectorFileReader VectorFileReader
        {
            get { return _vectorFileReader; }
        }

        /// <summary>
        /// Field whose text labels each feature; null disables labels.
        /// </summary>
        public void SetCaptionColumn(string captionColumn)
        {
            _captionColumn = captionColumn;
        }

        public bool Editable { get; set; }

        /// <summary>
        /// Field holding label rotation in degrees; used only when it is an integer or real field.
        /// </summary>
        public string RotationAngleColumn
        {
            get{ return _rotationAngleColumn;}
            set { _rotationAngleColumn = value; }
        }
        /// <summary>
        /// Returns the live selection list itself, which changes under _semaphore.
        /// </summary>
        public List<int> SelectedFeaturesIndexes
        {
            get { return _selfeatIndexes; }
        }

        /// <summary>
        /// Returns Mercator bounds for each FID in the given order, read from the file's first
        /// layer only, converting the two envelope corners one at a time. On failure, e.g. an FID
        /// with no feature, the error is logged and the bounds collected so far are returned.
        /// </summary>
        public List<Bounds> GetGeometryBounds(List<int> FIDs)
        {
            List<Bounds> boundList = new List<Bounds>();
            if (_filename == null || _projection == null) return boundList;
            try
            {
                Ogr.RegisterAll();
                DataSource ds = Ogr.Open(_filename, 0);
                if (ds == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error opening vector file " + _filename);
                    return boundList;
                }
                Driver drv = ds.GetDriver();
                if (drv == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error loading vector file driver" + _filename);
                    return boundList;
                }

                OSGeo.OGR.Layer layer = ds.GetLayerByIndex(0);

                layer.ResetReading();
                layer.SetSpatialFilter(null);

                foreach (int index in FIDs)
                {
                    Feature feature = layer.GetFeature(index);
                    OSGeo.OGR.Envelope env = new Envelope();
                    Geometry g = feature.GetGeometryRef();
                    g.GetEnvelope(env);
                    feature.Dispose();
                    Mivolor.Controls.Bounds geomInProj = new Bounds(env.MinX, env.MinY, env.MaxX, env.MaxY);
                    Mivolor.Controls.Projections.ProjectionConverter projConv = new ProjectionConverter(_projection, ProjectionOsr.SphericalMercator);
                    double[] coordLowerLeft = projConv.convert(new double[] { geomInProj.Left, geomInProj.Bottom });
                    double[] coordUpperRight = projConv.convert(new double[] { geomInProj.Right, geomInProj.Top });
                    boundList.Add(new Bounds(coordLowerLeft[0], coordLowerLeft[1], coordUpperRight[0], coordUpperRight[1]));

                }


                ds.Dispose();
                return boundList;
            }
            catch (System.Exception ex)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error retrieving Bounds in " + _filename + ": " + ex.Message);
            }
            return boundList;
        }

        #endregion

        #region Static Methods

        /// <summary>
        /// Picks a colour from the position: indexes 0 to 9 use themselves and larger ones use
        /// index / 10. E.g. 3 gives Indigo and 25 gives 2, GreenYellow, while 123 gives 12 and any
        /// negative index falls to the red default. Every pen is 2 units wide with miter limit 1.
        /// </summary>
        public static Pen GetDefaultPen(int Index)
        {
            int i = Index > 9 ? Index / 10 : Index;
            Pen defaultPen = new Pen(Color.Red, 2f);
            switch (i)
            {
                case 0:
                    defaultPen = new Pen(System.Drawing.Color.Aquamarine, 2f);
                    break;
                case 1:
                    defaultPen = new Pen(System.Drawing.Color.BlueViolet, 2f);
                    break;
                case 2:
                    defaultPen = new Pen(System.Drawing.Color.GreenYellow, 2f);
                    break;
                case 3:
                    defaultPen = new Pen(System.Drawing.Color.Indigo, 2f);
                    break;
                case 4:
                    defaultPen = new Pen(System.Drawing.Color.HotPink, 2f);
                    break;
                case 5:
                    defaultPen = new Pen(System.Drawing.Color.MediumPurple, 2f);
                    break;
                case 6:
                    defaultPen = new Pen(System.Drawing.Color.Salmon, 2f);
                    break;
                case 7:
                    defaultPen = new Pen(System.Drawing.Color.YellowGreen, 2f);
                    break;
                case 8:
                    defaultPen = new Pen(System.Drawing.Color.Violet, 2f);
                    break;
                case 9:
                    defaultPen = new Pen(System.Drawing.Color.White, 2f);
                    break;
                default:
                    break;
            }
            defaultPen.MiterLimit = 1f;
            return defaultPen;
        }

        /// <summary>
        /// Same index rule as GetDefaultPen, with the colour at alpha 50 of 255 so fills stay
        /// see-through.
        /// </summary>
        public static Brush GetDefaultBrush(int Index)
        {

            int i = Index > 9 ? Index / 10 : Index;
            Brush defaultBrush = new SolidBrush(Color.FromArgb(50, Color.Red));
            switch (i)
            {
                case 0:
                    defaultBrush = new SolidBrush(Color.FromArgb(50, Color.Aquamarine));
                    break;
                case 1:
                    defaultBrush = new SolidBrush(Color.FromArgb(50, Color.BlueViolet));
                    break;
                case 2:
                    defaultBrush = new SolidBrush(Color.FromArgb(50, Color.GreenYellow));
                    break;
                case 3:
                    defaultBrush = new SolidBrush(Color.FromArgb(50, Color.Indigo));
                    break;
                case 4:
                    defaultBrush = new SolidBrush(Color.FromArgb(50, Color.HotPink));
                    break;
                case 5:
                    defaultBrush = new SolidBrush(Color.FromArgb(50, Color.MediumPurple));
                    break;
                case 6:
                    defaultBrush = new SolidBrush(Color.FromArgb(50, Color.Salmon));
                    break;
                case 7:
                    defaultBrush = new SolidBrush(Color.FromArgb(50, Color.YellowGreen));
                    break;
                case 8:
                    defaultBrush = new SolidBrush(Color.FromArgb(50, Color.Violet));
                    break;
                case 9:
                    defaultBrush = new SolidBrush(Color.FromArgb(50, Color.White));
                    break;
                default:
                    break;
            }
            return defaultBrush;
        }

        /// <summary>
        /// A 14 × 14 circle stroked and filled with the defaults for the same index, used to draw
        /// point features.
        /// </summary>
        public static Symbol GetDefaultSymbol(int Index)
        {
            List<Pen> _pens = new List<Pen>();
            _pens.Add(GetDefaultPen(Index));
            List<Brush> _brushes = new List<Brush>();
            _brushes.Add(GetDefaultBrush(Index));
            return new SimpleSymbol(SymbolIconType.Circle, new Size(14, 14), _pens, _brushes);
        }

        #endregion

        #region Layer Overrides

        public override void Invalidate()
        {
        }

        /// <summary>
        /// Reports the layer as non-empty whether or not a file is loaded.
        /// </summary>
        public override bool IsEmpty
        {
            get { return false; }
        }
        /// <summary>
        /// Draws the geometry cache under _semaphore. During a drag it only shifts the last bitmap
        /// by the drag offset; otherwise it finds the visible area, converts it from spherical
        /// Mercator to the layer projection, re-renders both caches and draws the new bitmap.
        /// PaintLayerLabels relies on this having run, since it only draws the label cache.
        /// </summary>
        protected override void PaintLayer(DrawingContext dc, MapMode mapMode, bool synchro)
        {
            lock (_semaphore)
            {
                if (mapMode.ScaledExtent == null)
                {
                    // Dragging reuses the last bitmap, so the file is not read while the map is
                    // being moved.
                    if (_map.IsDragging)
                    {
                        XY draggingOffset = _map.DraggingOffset;
                        dc.PushTransform(new System.Windows.Media.TranslateTransform(draggingOffset.X, draggingOffset.Y));
                        dc.DrawImage(_rtbCache, new Rect(0.0, 0.0, mapMode.Width, mapMode.Height));
                        dc.Pop();
                    }
                    else
                    {
                        // All four screen corners are converted because the view may be rotated;
                        // the min and max over them give the axis-aligned box covering the view,
                        // e.g. corners with X 10, 30, 5 and 25 give minX 5 and maxX 30.
                        XY TopLeft = mapMode.TransformFromScreenToWorld(new System.Drawing.Point(0, 0));
                        XY TopRight = mapMode.TransformFromScreenToWorld(new System.Drawing.Point(mapMode.Width, 0));
                        XY BottomLeft = mapMode.TransformFromScreenToWorld(new System.Drawing.Point(0, mapMode.Height));
                        XY BottomRight = mapMode.TransformFromScreenToWorld(new System.Drawing.Point(mapMode.Width, mapMode.Height));

                        double minX = Math.Min(Math.Min(TopLeft.X, TopRight.X), Math.Min(BottomLeft.X, BottomRight.X));
                        double maxX = Math.Max(Math.Max(TopLeft.X, TopRight.X), Math.Max(BottomLeft.X, BottomRight.X));
                        double minY = Math.Min(Math.Min(TopLeft.Y, TopRight.Y), Math.Min(BottomLeft.Y, BottomRight.Y));
                        double maxY = Math.Max(Math.Max(TopLeft.Y, TopRight.Y), Math.Max(BottomLeft.Y, BottomRight.Y));

                        // Only the two corners of that box are converted into the file projection
                        // before the R-tree is queried.
                        Mivolor.Controls.Projections.ProjectionConverter projConv = new ProjectionConverter(ProjectionOsr.SphericalMercator, _projection);
                        double[] coordLowerLeft = projConv.convert(new double[] { minX, minY });
                        double[] coordUpperRight = projConv.convert(new double[] { maxX, maxY });
                        Mivolor.Controls.Bounds geomInProj = new Bounds(coordLowerLeft[0], coordLowerLeft[1], coordUpperRight[0], coordUpperRight[1]);

                        PaintFeatures(mapMode, geomInProj);

                        dc.DrawImage(_rtbCache, new Rect(0.0, 0.0, mapMode.Width, mapMode.Height));
                    }

                }
                else
                {
                    if (_map.IsDragging)
                    {
                        XY draggingOffset = _map.DraggingOffset;
                        dc.PushTransform(new System.Windows.Media.TranslateTransform(draggingOffset.X, draggingOffset.Y));
                        dc.DrawImage(_rtbCache, new Rect(0.0, 0.0, mapMode.Width, mapMode.Height));
                        dc.Pop();
                    }
                    else
                    {
                        // With a scaled extent, the view box comes straight from ScaledExtent.
                        Mivolor.Controls.Projections.ProjectionConverter projConv = new ProjectionConverter(ProjectionOsr.SphericalMercator, _projection);
                        double[] coordLowerLeft = projConv.convert(new double[] { mapMode.ScaledExtent.Left, mapMode.ScaledExtent.Bottom });
                        double[] coordUpperRight = projConv.convert(new double[] { mapMode.ScaledExtent.Right, mapMode.ScaledExtent.Top });
                        Mivolor.Controls.Bounds geomInProj = new Bounds(coordLowerLeft[0], coordLowerLeft[1], coordUpperRight[0], coordUpperRight[1]);

                        PaintFeatures(mapMode, geomInProj);

                        dc.DrawImage(_rtbCache, new Rect(0.0, 0.0, mapMode.Width, mapMode.Height));
                    }
                }
            }
        }

        /// <summary>
        /// Draws only the label bitmap PaintFeatures last produced, shifted by the drag offset
        /// while dragging; it never re-renders.
        /// </summary>
        protected override void PaintLayerLabels(DrawingContext dc, MapMode mapMode, bool synchro)
        {
            lock (_semaphore)
            {
                if (_map.IsDragging)
                {
                    XY draggingOffset = _map.DraggingOffset;
                    dc.PushTransform(new System.Windows.Media.TranslateTransform(draggingOffset.X, draggingOffset.Y));
                    dc.DrawImage(_rtbCacheLabels, new Rect(0.0, 0.0, mapMode.Width, mapMode.Height));
                    dc.Pop();
                }
                else
                {
                    dc.DrawImage(_rtbCacheLabels, new Rect(0.0, 0.0, mapMode.Width, mapMode.Height));
                }
            }
        }

        public override Bounds ServiceBounds
        {
            get { return _bounds; }
        }

        /// <summary>
        /// The copy shares the map and precise flag but starts with default styles, no file and an
        /// empty selection.
        /// </summary>
        public override object Clone()
        {
            return new StreamVectorLayer(_map, _precise);
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Re-renders both caches for the view: reopens the file, asks the R-tree for FIDs inside
        /// filter, which is in file coordinates, fetches each feature, converts it to screen-space
        /// WPF geometry and draws it, selected FIDs in red and the rest with the layer styles,
        /// while labels go to a second drawing. Errors on one feature are logged and skipped; a
        /// failure outside that loop leaves the previous caches in place.
        /// </summary>
        private void PaintFeatures(MapMode mapMode, Bounds filter)
        {
            try
            {
                _rectangleTextCollisions = new List<RectangleF>();
                Ogr.RegisterAll();
                DataSource ds = Ogr.Open(_filename, 0);
                if (ds == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error opening vector file " + _filename);
                    return;
                }
                Driver drv = ds.GetDriver();
                if (drv == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error loading vector file driver" + _filename);
                    return;
                }

                // Progress events are only raised for a one-layer file with a .shp extension.
                bool singleShapeDataSet = (ds.GetLayerCount() == 1
                    && Path.GetExtension(_filename).ToLower() == ".shp");
                int total_count = 0;
                int count = 0;
                int stepsToReport = 0;
                int avanceActual = 0;


                Mivolor.Controls.Projections.ProjectionConverter projConv = new ProjectionConverter(_projection, ProjectionOsr.SphericalMercator);

                // Stroke widths are multiplied by the printing scale factor; selection uses a red
                // pen twice that factor and a red fill at alpha 50.
                System.Windows.Media.Pen pen = DrawingUtils.PenApplyPrintingScaleFactor(this._pen, mapMode.PrintingScaleFactor);
                pen.Freeze();
                System.Windows.Media.Pen penSelected = new System.Windows.Media.Pen(System.Windows.Media.Brushes.Red, mapMode.PrintingScaleFactor * 2);
                penSelected.Freeze();
                System.Windows.Media.Brush brushSelected = new SolidColorBrush(System.Windows.Media.Color.FromArgb(50, System.Windows.Media.Colors.Red.R, System.Windows.Media.Colors.Red.G, System.Windows.Media.Colors.Red.B));
                brushSelected.Freeze();
                System.Windows.Media.Pen polygonPen = DrawingUtils.PenApplyPrintingScaleFactor(this._ppen, mapMode.PrintingScaleFactor);
                polygonPen.Freeze();
                List<Symbol> selectionSymbols = GetSelectionSymbols(mapMode);


                // Used when ScaledExtent is null: scales coordinates by Scale / ObliqueZoomRatio,
                // then shifts them so the map's PixelPoint lands at the screen centre. E.g. Width
                // 800, PixelPoint.X 1000 and Scale 0.5 give translationX = 400 − 500 = −100, and
                // with ratio 1, X 1000 maps to 1000 × 0.5 − 100 = 400, the centre.
                TransformGroup tgRutina = new TransformGroup();

                double translationX = mapMode.Width / 2 - mapMode.PixelPoint.X * mapMode.Scale;
                double translationY = mapMode.Height / 2 - mapMode.PixelPoint.Y * mapMode.Scale;
                double auxScale = (double)mapMode.Scale / (double)mapMode.ObliqueZoomRatio;
                tgRutina.Children.Add(new System.Windows.Media.ScaleTransform(auxScale, auxScale, 0.0f, 0.0f));
                tgRutina.Children.Add(new System.Windows.Media.TranslateTransform(translationX, translationY));


                DrawingVisual dibujo = new DrawingVisual();
                DrawingVisual dibujoLabels = new DrawingVisual();

                int counter2 = 0;
                // Geometry and labels are drawn into two separate DrawingVisuals at once, so they
                // can be cached and drawn separately.
                using (DrawingContext dc = dibujo.RenderOpen())//geometries
                {
                    using (DrawingContext dc2 = dibujoLabels.RenderOpen())
                    {
                        for (int layerIndex = 0; layerIndex < ds.GetLayerCount(); layerIndex++)
                        {
                            OSGeo.OGR.Layer layer = ds.GetLayerByIndex(layerIndex);
                            FeatureDefn firstFeatureDefn = layer.GetLayerDefn();
                            ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_INFO, "Layer to load: " + firstFeatureDefn.GetName() + ", Feature Count:" + layer.GetFeatureCount(1));
                            layer.ResetReading();
                            layer.SetSpatialFilter(null);
                            if (singleShapeDataSet)
                            {
                                total_count = layer.GetFeatureCount(1);
                            }
                            // The whole R-tree is queried once for each layer, so each layer is
                            // asked for every FID found; with a single layer this is simply the
                            // visible set.
                            List<int> indiceFeatures = InvokeForAllVisible(filter);
                            if (singleShapeDataSet)
                            {
                                count = indiceFeatures.Count;
                                // Progress fires about once per 1% of features: with 1000 visible
                                // features stepsToReport is 10, and an event comes every 12th
                                // feature because the counter must exceed 10 before it resets;
                                // below 100 features it fires every second feature.
                                stepsToReport = count / 100;
                                avanceActual = 0;
                            }


                            int id = 0;
                            // GetFieldIndex returns -1 for an unknown name, which disables labels
                            // just as a null caption column does. The rotation field is looked up
                            // unless the caption column is the empty string, and is dropped below
                            // unless it is integer or real.
                            int idLabelIndex = _captionColumn == null ? -1 : firstFeatureDefn.GetFieldIndex(_captionColumn);
                            int angleIndex = _captionColumn == string.Empty ? -1 : firstFeatureDefn.GetFieldIndex(_rotationAngleColumn);


                            if (angleIndex != -1)
                            {
                                FieldDefn fieldDef = firstFeatureDefn.GetFieldDefn(angleIndex);
                                if (fieldDef.GetFieldType() != OSGeo.OGR.FieldType.OFTInteger && fieldDef.GetFieldType() != OSGeo.OGR.FieldType.OFTReal)
                                    angleIndex = -1;
                            }

                            foreach (int index in indiceFeatures)
                            {
                                counter2++;
                                try
                                {
                                    Feature feature = layer.GetFeature(index);
                                    id = feature.GetFID();
                                    Geometry geom = feature.GetGeometryRef();

                                    // With the attribute table loaded, label text comes from row
                                    // index and column idLabelIndex of that table instead, so this
                                    // treats the FID as the row position and the OGR field index
                                    // as the table column position.
                                    string valueForIDLabel = idLabelIndex == -1 ? null : feature.GetFieldAsString(idLabelIndex);
                                    string labelText = valueForIDLabel;
                                    if (_attributeTable != null && idLabelIndex != -1)
                                    {
                                        labelText = _attributeTable.Table.Rows[index][idLabelIndex].ToString();
                                    }
                                    double angle = angleIndex == -1 ? 0 : feature.GetFieldAsDouble(angleIndex);
                                    double centroidx, centroidy;
                                    bool closed;//closed shape
                                    // ConvertGeometry copies the coordinates out, so the feature
                                    // is disposed right after conversion.
                                    List<System.Windows.Media.Geometry> drawableGeometries = ConvertGeometry(geom, projConv, mapMode, out centroidx, out centroidy, out closed);
                                    feature.Dispose();
                                    foreach (System.Windows.Media.Geometry drawableGeometry in drawableGeometries)
                                    {
                                        // Selection is matched on the feature's FID.
                                        if (_selfeatIndexes.Contains(id))
                                        {
                                            // Points arrive as zero-length LineGeometry objects
                                            // and are drawn as symbol images at their start point;
                                            // when ScaledExtent is null, the scale and translation
                                            // of tgRutina are applied by hand because images do
                                            // not pass through a geometry transform.
                                            if (drawableGeometry is System.Windows.Media.LineGeometry)
                                            {
                                                if (mapMode.ScaledExtent == null)
                                                {
                                                    System.Windows.Point puntoSimbolo = ((System.Windows.Media.LineGeometry)drawableGeometry).StartPoint;
                                                    System.Windows.Point puntoSimboloCorregido = new System.Windows.Point((puntoSimbolo.X * auxScale) + translationX, (puntoSimbolo.Y * auxScale) + translationY);
                                                    DrawSymbol(dc, mapMode, puntoSimboloCorregido, selectionSymbols);
                                                }
                                                else
                                                {
                                                    DrawSymbol(dc, mapMode, ((System.Windows.Media.LineGeometry)drawableGeometry).StartPoint, selectionSymbols);
                                                }
                                            }
                                            else
                                            {
                                                if (mapMode.ScaledExtent == null)
                                                {
                                                    // The shared transform maps this geometry's
                                                    // coordinates onto the screen.
                                                    drawableGeometry.Transform = tgRutina;
                                                    dc.DrawGeometry(brushSelected, penSelected, drawableGeometry);
                                                }
                                                else
                                                {
                                                    dc.DrawGeometry(brushSelected, penSelected, drawableGeometry);
                                                }

                                            }

                                        }
                                        else
                                        {
                                            if (drawableGeometry is System.Windows.Media.LineGeometry)
                                            {
                                                if (mapMode.ScaledExtent == null)
                                                {
                                                    System.Windows.Point puntoSimbolo = ((System.Windows.Media.LineGeometry)drawableGeometry).StartPoint;
                                                    System.Windows.Point puntoSimboloCorregido = new System.Windows.Point((puntoSimbolo.X * auxScale) + translationX, (puntoSimbolo.Y * auxScale) + translationY);
                                                    DrawSymbol(dc, mapMode, puntoSimboloCorregido, _symbols);
                                                }
                                                else
                                                {
                                                    DrawSymbol(dc, mapMode, ((System.Windows.Media.LineGeometry)drawableGeometry).StartPoint, _symbols);
                                                }

                                            }
                                            else
                                            {
                                                if (mapMode.ScaledExtent == null)
                                                {
                                                    drawableGeometry.Transform = tgRutina;
                                                    // closed is true for polygons and multipolygons,
                                                    // which get the polygon pen; lines get the line pen.
                                                    // _brush is passed in both cases, but line figures
                                                    // are created unfilled.
                                                    if (closed)
                                                    {
                                                        dc.DrawGeometry(_brush, polygonPen, drawableGeometry);
                                                    }
                                                    else
                                                    {
                                                        dc.DrawGeometry(_brush, pen, drawableGeometry);
                                                    }
                                                }
                                                else
                                                {
                                                    if (closed)
                                                    {
                                                        dc.DrawGeometry(_brush, polygonPen, drawableGeometry);
                                                    }
                                                    else
                                                    {
                                                        dc.DrawGeometry(_brush, pen, drawableGeometry);
                                                    }
                                                }
                                            }
                                        }
                                        // The label is tried once per drawable part at the
                                        // feature's centroid; repeats at the same spot collide
                                        // with the first rectangle and are skipped by DrawLabel.
                                        if (labelText != null)
                                        {
                                            if (mapMode.ScaledExtent == null)
                                            {
                                                DrawLabel(dc2, labelText, (centroidx * auxScale) + translationX, (centroidy * auxScale) + translationY, angle, mapMode);
                                            }
                                            else
                                            {
                                                DrawLabel(dc2, labelText, centroidx, centroidy, angle, mapMode);
                                            }
                                        }
                                    }
                                    // counter2 counts every feature tried, while avanceActual only
                                    // advances when the feature drew without error.
                                    if (singleShapeDataSet)
                                    {
                                        if (avanceActual > stepsToReport)
                                        {
                                            avanceActual = 0;
                                            OnVectorLayerDrawingProgressUpdate(new VectorLayerDrawingProgressUpdateEventArgs(count, counter2));
                                        }
                                        else
                                        {
                                            avanceActual = avanceActual + 1;
                                        }
                                    }
                                }
                                catch (OutOfMemoryException ex)
                                {
                                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, string.Format("No enough memory to load all file {0}: Loaded {1} of {2} geometries. {3}", _filename, layerIndex, total_count, ex.Message));
                                }
                                catch (System.Exception ex)
                                {
                                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Geometry Error reading vector file " + _filename + ": " + ex.Message);
                                }
                            }
                        }
                    }
                }

                //Cache
                _rtbCache = new RenderTargetBitmap(mapMode.Width, mapMode.Height, 96.0, 96.0, System.Windows.Media.PixelFormats.Pbgra32);
                // Both caches become new bitmaps of the map's pixel size at 96 dpi, replacing the
                // previous ones; the geometry drawing goes into the first and the label drawing
                // into the second.
                _rtbCache.Render(dibujo);

                //Cache  Labels
                _rtbCacheLabels = new RenderTargetBitmap(mapMode.Width, mapMode.Height, 96.0, 96.0, System.Windows.Media.PixelFormats.Pbgra32);
                _rtbCacheLabels.Render(dibujoLabels);


                ds.Dispose();
            }
            catch (System.Exception ex)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error reading features in vector file " + _filename + ": " + ex.Message);
            }
        }

        /// <summary>
        /// Turns an OGR geometry into screen-space WPF geometries and returns the mean of all
        /// transformed vertices as the label point, not an area centroid. E.g. the closed ring
        /// (0,0) (2,0) (2,2) (0,2) (0,0) counts the repeated first vertex, giving x = 4 / 5 = 0.8.
        /// isClosed is true only for polygons and multipolygons; other types return an empty list
        /// with centroid (0, 0).
        /// </summary>
        private List<System.Windows.Media.Geometry> ConvertGeometry(Geometry geom, ProjectionConverter prjConv, MapMode mapMode, out double centroidx, out double centroidy, out bool isClosed)
        {
            isClosed = false;
            wkbGeometryType type = geom.GetGeometryType();
            List<System.Windows.Media.Geometry> drawableGeometries = new List<System.Windows.Media.Geometry>();
            centroidx = 0d; centroidy = 0d;
            int numPoints = 0;
            switch (type)
            {
                case wkbGeometryType.wkbUnknown:
                case wkbGeometryType.wkbPoint:
                case wkbGeometryType.wkbPoint25D:
                case wkbGeometryType.wkbMultiPoint:
                case wkbGeometryType.wkbMultiPoint25D:
                case wkbGeometryType.wkbNone:
                    // Point-like types become zero-length LineGeometry objects, which
                    // PaintFeatures draws as symbols. A child point without coordinates of its own
                    // reads the first vertex of its first sub-geometry.
                    if (geom.GetGeometryCount() > 0)
                    { //Multipoint
                        double[] xyCoords = new double[geom.GetGeometryCount() * 2];
                        for (int iGeom = 0; iGeom < geom.GetGeometryCount(); iGeom++)
                        {
                            Geometry point = geom.GetGeometryRef(iGeom);
                            if (point != null)
                            {
                                xyCoords[2 * iGeom] = point.GetPointCount() > 0 ? point.GetX(0) : point.GetGeometryRef(0).GetX(0);
                                xyCoords[2 * iGeom + 1] = point.GetPointCount() > 0 ? point.GetY(0) : point.GetGeometryRef(0).GetY(0);
                            }
                        }
                        transformXY(mapMode, prjConv, xyCoords);
                        for (int j = 0; j < xyCoords.Length; j += 2)
                        {
                            System.Windows.Media.LineGeometry point = new System.Windows.Media.LineGeometry(new System.Windows.Point(xyCoords[j], xyCoords[j + 1]), new System.Windows.Point(xyCoords[j], xyCoords[j + 1]));
                            drawableGeometries.Add(point);
                        }
                        incrementCentroid(xyCoords, ref centroidx, ref centroidy, ref numPoints);
                    }
                    else if (geom != null)
                    { //No Multipoint (GetGeometryCount=0)
                        double[] xyCoords = new double[]{geom.GetX(0), geom.GetY(0)};
                        transformXY(mapMode, prjConv, xyCoords);
                        incrementCentroid(xyCoords, ref centroidx, ref centroidy, ref numPoints);
                        System.Windows.Media.LineGeometry point = new System.Windows.Media.LineGeometry(new System.Windows.Point(xyCoords[0], xyCoords[1]), new System.Windows.Point(xyCoords[0], xyCoords[1]));
                        drawableGeometries.Add(point);
                    }
                    // When no vertices were counted, numPoints is 0 and the double division gives
                    // NaN.
                    centroidx = centroidx / numPoints;
                    centroidy = centroidy / numPoints;
                    return drawableGeometries;
                case wkbGeometryType.wkbLineString:
                case wkbGeometryType.wkbLineString25D:
                case wkbGeometryType.wkbMultiLineString:
                case wkbGeometryType.wkbMultiLineString25D:
                case wkbGeometryType.wkbLinearRing:
                    // Each part of a multi-line becomes its own StreamGeometry; a part with no
                    // points throws on xyCoordsLine[0], which PaintFeatures logs for that feature.
                    if (geom.GetGeometryCount() > 0)
                    { //Multilinestring
                        for (int j = 0; j < geom.GetGeometryCount(); j++)
                        {
                            Geometry line = geom.GetGeometryRef(j);
                            if (line != null)
                            {
                                if (line.GetPointCount() >= 0)
                                {
                                    double[] xyCoordsLine = new double[line.GetPointCount() * 2];
                                    for (int k = 0; k < line.GetPointCount(); k++)
                                    {
                                        xyCoordsLine[2 * k] = line.GetX(k);
                                        xyCoordsLine[2 * k + 1] = line.GetY(k);
                                    }
                                    transformXY(mapMode, prjConv, xyCoordsLine);
                                    incrementCentroid(xyCoordsLine, ref centroidx, ref centroidy, ref numPoints);
                                    StreamGeometry streamLine = new StreamGeometry();
                                    using (StreamGeometryContext stgContext = streamLine.Open())
                                    {
                                        // Line figures start unfilled and open, so the fill brush
                                        // leaves lines untouched.
                                        stgContext.BeginFigure(new System.Windows.Point(xyCoordsLine[0], xyCoordsLine[1]), false, false);
                                        for (int k = 1; k < line.GetPointCount(); k++)
                                        {
                                            stgContext.LineTo(new System.Windows.Point(xyCoordsLine[2 * k], xyCoordsLine[2 * k + 1]), true, true);
                                        }
                                    }
                                    drawableGeometries.Add(streamLine);
                                }
                                else //for Multi-part line (without encapsulated geometry)
                                {
                                    double[] xyCoordsLine = new double[line.GetGeometryRef(0).GetPointCount() * 2];
                                    for (int k = 0; k < line.GetGeometryRef(0).GetPointCount(); k++)
                                    {
                                        xyCoordsLine[2 * k] = line.GetGeometryRef(0).GetX(k);
                                        xyCoordsLine[2 * k + 1] = line.GetGeometryRef(0).GetY(k);
                                    }
                                    transformXY(mapMode, prjConv, xyCoordsLine);
                                    incrementCentroid(xyCoordsLine, ref centroidx, ref centroidy, ref numPoints);
                                    StreamGeometry streamLine = new StreamGeometry();
                                    using (StreamGeometryContext stgContext = streamLine.Open())
                                    {
                                        stgContext.BeginFigure(new System.Windows.Point(xyCoordsLine[0], xyCoordsLine[1]), false, false);
                                        for (int k = 1; k < line.GetGeometryRef(0).GetPointCount(); k++)
                                        {
                                            stgContext.LineTo(new System.Windows.Point(xyCoordsLine[2 * k], xyCoordsLine[2 * k + 1]), true, true);
                                        }
                                    }
                                    drawableGeometries.Add(streamLine);
                                }
                            }
                        }
                    }
                    else
                    { //Linestring
                        double[] xyCoordsLine = new double[geom.GetPointCount() * 2];
                        for (int k = 0; k < geom.GetPointCount(); k++)
                        {
                            xyCoordsLine[2 * k] = geom.GetX(k);
                            xyCoordsLine[2 * k + 1] = geom.GetY(k);
                        }
                        transformXY(mapMode, prjConv, xyCoordsLine);
                        incrementCentroid(xyCoordsLine, ref centroidx, ref centroidy, ref numPoints);
                        StreamGeometry streamLine = new StreamGeometry();
                        using (StreamGeometryContext stgContext = streamLine.Open())
                        {
                            stgContext.BeginFigure(new System.Windows.Point(xyCoordsLine[0], xyCoordsLine[1]), false, false);
                            for (int k = 1; k < geom.GetPointCount(); k++)
                            {
                                stgContext.LineTo(new System.Windows.Point(xyCoordsLine[2 * k], xyCoordsLine[2 * k + 1]), true, true);
                            }
                        }
                        drawableGeometries.Add(streamLine);
                    }
                    centroidx = centroidx / numPoints;
                    centroidy = centroidy / numPoints;
                    return drawableGeometries;
                case wkbGeometryType.wkbPolygon:
                case wkbGeometryType.wkbPolygon25D:
                    // All rings go into one StreamGeometry as separate filled, closed figures; the
                    // even-odd fill that StreamGeometry uses by default leaves inner rings as
                    // holes.
                    if (geom.GetGeometryCount() >= 0)
                    { //Polygon rings
                        StreamGeometry stream = new StreamGeometry();
                        using (StreamGeometryContext context = stream.Open())
                        {

                            for (int i = 0; i < geom.GetGeometryCount(); i++)
                            {
                                Geometry value = geom.GetGeometryRef(i);
                                if (value != null)
                                {
                                    double[] xyCoords = new double[value.GetPointCount() * 2];
                                    for (int j = 0; j < value.GetPointCount(); j++)
                                    {
                                        xyCoords[2 * j] = value.GetX(j);
                                        xyCoords[2 * j + 1] = value.GetY(j);
                                    }
                                    transformXY(mapMode, prjConv, xyCoords);
                                    incrementCentroid(xyCoords, ref centroidx, ref centroidy, ref numPoints);
                                    context.BeginFigure(new System.Windows.Point(xyCoords[0], xyCoords[1]), true, true);
                                    for (int j = 1; j < value.GetPointCount(); j++)
                                    {
                                        context.LineTo(new System.Windows.Point(xyCoords[2 * j], xyCoords[2 * j + 1]), true, true);
                                    }
                                }
                            }
                        }
                        drawableGeometries.Add(stream);
                    }
                    else if (geom != null)
                    {
                        double[] xyCoords = new double[geom.GetPointCount() * 2];
                        for (int j = 0; j < geom.GetPointCount(); j++)
                        {
                            xyCoords[2 * j] = geom.GetX(j);
                            xyCoords[2 * j + 1] = geom.GetY(j);
                        }
                        transformXY(mapMode, prjConv, xyCoords);
                        incrementCentroid(xyCoords, ref centroidx, ref centroidy, ref numPoints);

                        StreamGeometry stream = new StreamGeometry();
                        using (StreamGeometryContext context = stream.Open())
                        {
                            context.BeginFigure(new System.Windows.Point(xyCoords[0], xyCoords[1]), true, true);
                            for (int j = 1; j < geom.GetPointCount(); j++)
                            {
                                context.LineTo(new System.Windows.Point(xyCoords[2 * j], xyCoords[2 * j + 1]), true, true);
                            }
                        }
                        drawableGeometries.Add(stream);
                    }
                    centroidx = centroidx / numPoints;
                    centroidy = centroidy / numPoints;
                    isClosed = true;
                    return drawableGeometries;
                case wkbGeometryType.wkbMultiPolygon:
                case wkbGeometryType.wkbMultiPolygon25D:
                    //Multipolygon: the exterior ring of each polygon is drawn
                    for (int i = 0; i < geom.GetGeometryCount(); i++)
                    {
                        // Each part becomes its own StreamGeometry and is filled independently;
                        // only ring 0 of each part is read.
                        Geometry value = geom.GetGeometryRef(i);
                        if (value != null)
                        {
                            double[] xyCoords = new double[value.GetGeometryRef(0).GetPointCount() * 2];
                            for (int j = 0; j < value.GetGeometryRef(0).GetPointCount(); j++)
                            {
                                xyCoords[2 * j] = value.GetGeometryRef(0).GetX(j);
                                xyCoords[2 * j + 1] = value.GetGeometryRef(0).GetY(j);
                            }
                            transformXY(mapMode, prjConv, xyCoords);
                            incrementCentroid(xyCoords, ref centroidx, ref centroidy, ref numPoints);
                            StreamGeometry stream = new StreamGeometry();
                            using (StreamGeometryContext context = stream.Open())
                            {
                                context.BeginFigure(new System.Windows.Point(xyCoords[0], xyCoords[1]), true, true);
                                for (int j = 1; j < value.GetGeometryRef(0).GetPointCount(); j++)
                                {
                                    context.LineTo(new System.Windows.Point(xyCoords[2 * j], xyCoords[2 * j + 1]), true, true);
                                }
                            }
                            drawableGeometries.Add(stream);
                        }
                    }
                    centroidx = centroidx / numPoints;
                    centroidy = centroidy / numPoints;
                    isClosed = true;
                    return drawableGeometries;
                default:
                    return drawableGeometries;
            }
        }

        /// <summary>
        /// Adds each x,y pair to the running sums and counts it, so calls over several rings or
        /// parts build one mean.
        /// </summary>
        private void incrementCentroid(double[] coords, ref double x, ref double y, ref int n)
        {
            for (int i = 0; i < coords.Length; i += 2)
            {
                x += coords[i];
                y += coords[i + 1];
                n += 1;
            }
        }
        /// <summary>
        /// Converts an interleaved x,y array in place: first each pair to spherical Mercator, one
        /// converter call at a time, then to the view. Discrete views pass the whole array to the
        /// image info together with the Mercator name and the precise flag; other views map each
        /// point with TransformFromPixelPointToScreen and then the printing scale factor.
        /// </summary>
        private void transformXY(MapMode mapMode, ProjectionConverter prjConv, double[] coords)
        {

            //First tranform entirely into the new projection -> peroformane issue
            for (int i = 0; i < coords.Length; i += 2)
            {
                double[] temporaleCoords = prjConv.convert(new double[] { coords[i], coords[i + 1] });
                coords[i] = temporaleCoords[0];
                coords[i + 1] = temporaleCoords[1];
            }




            if (mapMode.View == ViewType.Discrete)
            {
                //convert the coordinates from CRS to pixel CRS
                mapMode.DiscreteImageInfo.TransformPointsToDiscreteImage(coords, ProjectionOsr.SphericalMercator.Name, _precise);
            }
            else
            {
                for (int i = 0; i < coords.Length; i += 2)
                {
                    double x, y;
                    mapMode.TransformFromPixelPointToScreen(coords[i], coords[i + 1], out x, out y);
                    x = mapMode.ApplyPrintingScaleFactor(x);
                    y = mapMode.ApplyPrintingScaleFactor(y);

                    coords[i] = x;
                    coords[i + 1] = y;
                }
            }
        }

        /// <summary>
        /// Draws a label with a white 3-unit halo under the text, scaled about (x, y) by the
        /// printing factor and turned by rotation degrees. The collision rectangle is the rounded
        /// text size centred on (x, y), and the first label to claim an area wins, so feature order
        /// decides which of several overlapping labels appears. Errors are logged as warnings.
        /// </summary>
        private void DrawLabel(System.Windows.Media.DrawingContext dc, string text, double x, double y, double rotation, MapMode mapMode)
        {
            if (text == null || text.Length == 0 || _textStyle == null || _textStyle.Font == null || _textStyle.FontColor == null) return;
            try
            {
                System.Windows.Media.FormattedText ft = new System.Windows.Media.FormattedText(text, System.Globalization.CultureInfo.CurrentCulture, System.Windows.FlowDirection.LeftToRight, _textStyle.Typeface, _textStyle.Font.SizeInPoints, new System.Windows.Media.SolidColorBrush(DrawingUtils.ConvertColor(_textStyle.FontColor)));

                int textWidth = Convert.ToInt32(ft.Width);
                int textHeight = Convert.ToInt32(ft.Height);
                RectangleF textRectangle = new RectangleF(Convert.ToSingle(x - textWidth / 2), Convert.ToSingle(y - textHeight / 2), textWidth, textHeight);

                if (!TextCollision(textRectangle))
                {
                    System.Windows.Media.ScaleTransform st = new System.Windows.Media.ScaleTransform((double)mapMode.PrintingScaleFactor, (double)mapMode.PrintingScaleFactor);
                    st.CenterX = x;
                    st.CenterY = y;
                    dc.PushTransform(st);
                    if (rotation != 0 && rotation != Double.NaN)
                    {
                        // WPF turns positive angles clockwise on the y-down screen, so the
                        // negation turns text counter-clockwise for positive field values.
                        System.Windows.Media.RotateTransform rt = new System.Windows.Media.RotateTransform(-rotation);
                        rt.CenterX = x;
                        rt.CenterY = y;
                        dc.PushTransform(rt);
                        // The outline is built at the origin, so a translation to (x, y) puts the
                        // halo under text drawn at that same point; each push is matched by a pop,
                        // ending with the scale pushed above.
                        dc.PushTransform(new System.Windows.Media.TranslateTransform(x, y));
                        dc.DrawGeometry(null, new System.Windows.Media.Pen(System.Windows.Media.Brushes.White, 3), GetLabelGeometry(ft));
                        dc.Pop();
                        dc.DrawText(ft, new System.Windows.Point(x, y));
                        dc.Pop();
                    }
                    else
                    {
                        dc.PushTransform(new System.Windows.Media.TranslateTransform(x, y));
                        dc.DrawGeometry(null, new System.Windows.Media.Pen(System.Windows.Media.Brushes.White, 3), GetLabelGeometry(ft));
                        dc.Pop();
                        dc.DrawText(ft, new System.Windows.Point(x, y));
                    }
                    dc.Pop();
                }
            }
            catch (System.Exception ex)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_WARN, ex.ToString());
            }
        }

        /// <summary>
        /// Draws every non-null symbol centred on point plus its offset, sized by symbol.Scale,
        /// then multiplies position and size by the printing factor. E.g. a 14-pixel bitmap at
        /// scale 1 on (100, 50) with no offset and factor 1 fills a 14-wide box from (93, 43).
        /// </summary>
        private void DrawSymbol(System.Windows.Media.DrawingContext dc, MapMode mapMode, System.Windows.Point point, List<Symbol> symbols)
        {
            foreach (Symbol symbol in symbols)
            {
                if (symbol != null)
                {
                    float scale = symbol.Scale;
                    System.Drawing.Point offset = symbol.Offset;

                    System.Windows.Media.Imaging.BitmapSource bs = symbol.GetBitmapSource();
                    bs.Freeze();

                    dc.DrawImage(bs, new System.Windows.Rect(mapMode.ApplyPrintingScaleFactor(point.X - bs.PixelWidth * scale / 2f + offset.X), mapMode.ApplyPrintingScaleFactor(point.Y - bs.PixelHeight * scale / 2f + offset.Y), mapMode.ApplyPrintingScaleFactor(bs.Width * scale), mapMode.ApplyPrintingScaleFactor(bs.Height * scale)));
                }
            }
        }
       
        /// <summary>
        /// Builds the red selection versions of the layer symbols: image symbols get a red square 2
        /// pixels larger drawn behind a copy of the image, other simple symbols keep shape and size
        /// in red, and other symbol kinds become a 10 × 10 red circle. Null symbols are skipped,
        /// and pen widths follow the printing factor.
        /// </summary>
        private List<Symbol> GetSelectionSymbols(MapMode mapMode)
        {
            List<Symbol> selectionSymbols = new List<Symbol>();
            Color color = Color.Red;
            List<Pen> selectionPen = new List<Pen>();
            Pen penSelection = new Pen(color, (float)mapMode.PrintingScaleFactor * 2);
            selectionPen.Add(penSelection);
            List<Brush> selectionBrush = new List<Brush>();
            Brush brushSelection = new SolidBrush(Color.FromArgb(50, color));
            selectionBrush.Add(brushSelection);

            foreach (Symbol symbol in _symbols)
            {
                if (symbol != null)
                {
                    if (symbol is SimpleSymbol)
                    {
                        SimpleSymbol simpleSymbol = symbol as SimpleSymbol;
                        if (simpleSymbol.Type == SymbolIconType.Image)
                        {
                            System.Drawing.Bitmap bitmap = simpleSymbol.GetBitmap();
                            selectionSymbols.Add(new SimpleSymbol(SymbolIconType.Square, new Size(bitmap.Width + 2, bitmap.Height + 2), selectionPen, selectionBrush));
                            selectionSymbols.Add(new SimpleSymbol(SymbolIconType.Image, simpleSymbol.ImagePath));
                        }
                        else
                        {

                            selectionSymbols.Add(new SimpleSymbol(simpleSymbol.Type, simpleSymbol.Size, selectionPen, selectionBrush));
                        }
                    }
                    else if (symbol is BitmapSymbol)
                    {
                        BitmapSymbol bitmapSymbol = symbol as BitmapSymbol;
                        System.Drawing.Image sourceImage = bitmapSymbol.Image;
                        selectionSymbols.Add(new SimpleSymbol(SymbolIconType.Square, new Size(sourceImage.Width + 2, sourceImage.Height + 2), selectionPen, selectionBrush));
                        selectionSymbols.Add(new BitmapSymbol(bitmapSymbol.GetBitmap()));
                    }
                    else
                    {
                        selectionSymbols.Add(new SimpleSymbol(SymbolIconType.Circle, new Size(10, 10), selectionPen, selectionBrush));
                    }
                }
            }
            return selectionSymbols;
        }

        /// <summary>
        /// The text's outline at the origin, frozen, which DrawLabel strokes as the halo.
        /// </summary>
        private PathGeometry GetLabelGeometry(System.Windows.Media.FormattedText fText)
        {
            System.Windows.Media.Geometry txtGeom = fText.BuildGeometry(new System.Windows.Point(0, 0));
            System.Windows.Media.PathGeometry txtPath = txtGeom.GetOutlinedPathGeometry();
            txtPath.Freeze();
            return txtPath;
        }

        /// <summary>
        /// Linear check against every label placed in this paint; a rectangle that collides with
        /// none is recorded before returning false, so passing the test also claims the space.
        /// </summary>
        private bool TextCollision(RectangleF p_Rectangle)
        {
            foreach (RectangleF r in _rectangleTextCollisions)
            {
                if (r.IntersectsWith(p_Rectangle))
                {
                    return true;
                }
            }
            _rectangleTextCollisions.Add(p_Rectangle);
            return false;
        }

        /// <summary>
        /// The rectangle takes top, left, bottom and right in that order, as do InvokeForAllVisible
        /// and SelectGeometries, so stored and query boxes line up.
        /// </summary>
        private void AddToRTree(int item, Bounds bounds)
        {
            RTree.Rectangle rect = new RTree.Rectangle(bounds.Top, bounds.Left, bounds.Bottom, bounds.Right, 0.0, 0.0);
            _featIndexes.Add(rect, item);
        }

        /// <summary>
        /// Discards every indexed entry by replacing the tree.
        /// </summary>
        private void ClearRTree()
        {
            _featIndexes = new RTree<int>();
        }

        /// <summary>
        /// Returns the FIDs whose stored envelopes intersect visibleArea, which must be given in
        /// file coordinates.
        /// </summary>
        private List<int> InvokeForAllVisible(Bounds visibleArea)
        {
            Mivolor.Controls.RTree.Rectangle visibleRect = new Mivolor.Controls.RTree.Rectangle(visibleArea.Top, visibleArea.Left, visibleArea.Bottom, visibleArea.Right, 0.0, 0.0);
            return _featIndexes.Intersects(visibleRect);
        }



        /// <summary>
        /// Returns driver according to output type
        /// </summary>
        /// <param name="format"></param>
        /// <returns></returns>
        private Driver getDriver(Mivolor.Controls.Vector.VectorFileWriter.OUTPUT_FORMAT format)
        {
            // Unknown formats fall back to the GML driver.
            switch (format)
            {
                case VectorFileWriter.OUTPUT_FORMAT.SHP:
                    return Ogr.GetDriverByName("ESRI Shapefile");
                case VectorFileWriter.OUTPUT_FORMAT.KML:
                    return Ogr.GetDriverByName("KML");
                case VectorFileWriter.OUTPUT_FORMAT.GML:
                    return Ogr.GetDriverByName("GML");
                case VectorFileWriter.OUTPUT_FORMAT.DXF:
                    return Ogr.GetDriverByName("DXF");
                case VectorFileWriter.OUTPUT_FORMAT.MAPINFO:
                    return Ogr.GetDriverByName("MapInfo File");
                default:
                    return Ogr.GetDriverByName("GML");
            }

        }
        /// <summary>
        /// Deletes the files named like filename with the extensions the format uses, then its .prj
        /// and filename itself; an error stops the remaining deletions silently. E.g. roads.shp
        /// under SHP removes roads.shp, roads.dbf, roads.shx and the other index side files.
        /// </summary>
        private void deleteFiles(string filename, VectorFileWriter.OUTPUT_FORMAT format)
        {
            try
            {
                String filenameWithoutPath = Path.GetFileNameWithoutExtension(filename);
                String filePath = Path.GetDirectoryName(filename);
                FileInfo file;
                switch (format)
                {
                    case VectorFileWriter.OUTPUT_FORMAT.SHP:
                        file = new FileInfo(Path.Combine(filePath, filenameWithoutPath + ".shp"));
                        if (file.Exists) file.Delete();
                        file = new FileInfo(Path.Combine(filePath, filenameWithoutPath + ".dbf"));
                        if (file.Exists) file.Delete();
                        file = new FileInfo(Path.Combine(filePath, filenameWithoutPath + ".shx"));
                        if (file.Exists) file.Delete();
                        file = new FileInfo(Path.Combine(filePath, filenameWithoutPath + ".shp.xml"));
                        if (file.Exists) file.Delete();
                        file = new FileInfo(Path.Combine(filePath, filenameWithoutPath + ".sbn"));
                        if (file.Exists) file.Delete();
                        file = new FileInfo(Path.Combine(filePath, filenameWithoutPath + ".sbx"));
                        if (file.Exists) file.Delete();
                        file = new FileInfo(Path.Combine(filePath, filenameWithoutPath + ".fbn"));
                        if (file.Exists) file.Delete();
                        file = new FileInfo(Path.Combine(filePath, filenameWithoutPath + ".fbx"));
                        if (file.Exists) file.Delete();
                        break;
                    case VectorFileWriter.OUTPUT_FORMAT.MAPINFO:
                        file = new FileInfo(Path.Combine(filePath, filenameWithoutPath + ".mid"));
                        if (file.Exists) file.Delete();
                        file = new FileInfo(Path.Combine(filePath, filenameWithoutPath + ".mif"));
                        if (file.Exists) file.Delete();
                        break;
                    case VectorFileWriter.OUTPUT_FORMAT.GML:
                        file = new FileInfo(Path.Combine(filePath, filenameWithoutPath + ".xsd"));
                        if (file.Exists) file.Delete();
                        file = new FileInfo(Path.Combine(filePath, filenameWithoutPath + ".gml"));
                        if (file.Exists) file.Delete();
                        break;
                }
                file = new FileInfo(Path.Combine(filePath, filenameWithoutPath + ".prj"));
                if (file.Exists) file.Delete();
                file = new FileInfo(filename);
                if (file.Exists) file.Delete();
            }
            catch { }
        }


        /// <summary>
        /// Raises Writing only when someone is subscribed.
        /// </summary>
        private void OnWriting(WriteEventArgs writeEventArg)
        {
            if (Writing != null)
                Writing.Invoke(writeEventArg);
        }
        #endregion

        #region Events Vectorlayer


        /// <summary>
        /// Performs a selection of all the geometries intersecting a point on the map. 
        /// </summary>
        /// <param name="x">Horizontal pixel position of point on the map.</param>
        /// <param name="y">Vertical pixel position of point on the map.</param>
        /// <returns>The number of selected geometries.</returns>
        public int SelectGeometries(int x, int y)
        {
            // A disabled layer skips the search and returns the current selection count. The
            // search replaces the selection rather than adding to it, and does not request a
            // repaint itself.
            if (Enabled)
            {
                bool lockTaken = false;
                try
                {
                    // lockTaken makes sure Exit runs only when Enter actually acquired the lock.
                    System.Threading.Monitor.Enter(_semaphore, ref lockTaken);
                    double[] coordInCrs = new double[2];
                    Mivolor.Controls.Projections.ProjectionConverter projConv = new ProjectionConverter(ProjectionOsr.SphericalMercator, _projection);
                    // Default tolerance; both branches below replace it.
                    double tolerance = .1d;

                    // Without a scaled extent the click goes screen, then world, then file
                    // projection, and tolerance is 2% of the visible width in file-projection
                    // units, e.g. 50,000 units across gives 1,000.
                    if (_map.MapMode.ScaledExtent == null)
                    {
                        //Configuring Spherial mercador corners
                        XY PointXYScreenCoord = _map.MapMode.TransformFromScreenToWorld(new System.Drawing.Point(x, y));
                        coordInCrs = projConv.convert(new double[] { PointXYScreenCoord.X, PointXYScreenCoord.Y });

                        XY TopLeft = _map.MapMode.TransformFromScreenToWorld(new System.Drawing.Point(0, 0));
                        XY TopRight = _map.MapMode.TransformFromScreenToWorld(new System.Drawing.Point(_map.MapMode.Width, 0));
                        XY BottomLeft = _map.MapMode.TransformFromScreenToWorld(new System.Drawing.Point(0, _map.MapMode.Height));
                        XY BottomRight = _map.MapMode.TransformFromScreenToWorld(new System.Drawing.Point(_map.MapMode.Width, _map.MapMode.Height));



                        double minX = Math.Min(Math.Min(TopLeft.X, TopRight.X), Math.Min(BottomLeft.X, BottomRight.X));
                        double maxX = Math.Max(Math.Max(TopLeft.X, TopRight.X), Math.Max(BottomLeft.X, BottomRight.X));
                        double minY = Math.Min(Math.Min(TopLeft.Y, TopRight.Y), Math.Min(BottomLeft.Y, BottomRight.Y));
                        double maxY = Math.Max(Math.Max(TopLeft.Y, TopRight.Y), Math.Max(BottomLeft.Y, BottomRight.Y));

                        //Tolerance of 2% of the screen width in the layer projection
                        double[] coordLowerLeft = projConv.convert(new double[] { minX, minY });
                        double[] coordUpperRight = projConv.convert(new double[] { maxX, maxY });
                        double screenWidthInMetersInProj = System.Math.Abs(coordLowerLeft[0] - coordUpperRight[0]);
                        tolerance = screenWidthInMetersInProj * 0.02d;
                        
                    }
                    else
                    { 
                        // With a scaled extent the click goes scene, then pixel point, then file
                        // projection, and the width comes from ScaledExtent.
                        Mivolor.Controls.MapMode mapMode = _map.MapMode;
                        Mivolor.Controls.Geometries.Point pp = mapMode.TransformFromSceneToPixelPoint(new Mivolor.Controls.XY((double)x, (double)y));
                        coordInCrs = projConv.convert(new double[] { pp.X, pp.Y });

                        double[] coordLowerLeft = projConv.convert(new double[] { mapMode.ScaledExtent.Left, mapMode.ScaledExtent.Bottom });
                        double[] coordUpperRight = projConv.convert(new double[] { mapMode.ScaledExtent.Right, mapMode.ScaledExtent.Top });

                        double realWorldWidth = Math.Abs(coordLowerLeft[0] - coordUpperRight[0]);
                        tolerance = realWorldWidth * 0.02d;
                        }

                            // The R-tree pass keeps FIDs whose envelopes touch a square of side 2
                            // × tolerance around the click; Intersects then tests the real
                            // geometry.
                            Mivolor.Controls.RTree.Rectangle visibleRect = new Mivolor.Controls.RTree.Rectangle(coordInCrs[1] + tolerance, coordInCrs[0] - tolerance, coordInCrs[1] - tolerance, coordInCrs[0] + tolerance, 0.0, 0.0);
                            _selfeatIndexes = Intersects(_featIndexes.Intersects(visibleRect), coordInCrs[0], coordInCrs[1], tolerance);
                        
                    }
                finally
                {
                    if (lockTaken) Monitor.Exit(_semaphore);
                }
            }
            return _selfeatIndexes.Count;

        }



        /// <summary>
        /// Performs a selection of a geometry with a specific FID.
        /// </summary>
        /// <param name="FID">Feature identifier of the geometry to select.</param>
        /// <returns>The number of selected geometries.</returns>
        public int SelectGeometry(int FID)
        {
            // Adds one FID to the selection without clearing it and requests a repaint only when
            // the FID is new; does nothing when the layer is disabled.
            if (Enabled)
            {
                bool lockTaken = false;
                try
                {
                    System.Threading.Monitor.Enter(_semaphore, ref lockTaken);
                    {
                        if (!_selfeatIndexes.Contains(FID))
                        {
                            _selfeatIndexes.Add(FID);
                            EmitRequestRepaint();
                        }
                    }
                }
                finally
                {
                    if (lockTaken) Monitor.Exit(_semaphore);
                }
            }
            return _selfeatIndexes.Count;
        }

        /// <summary>
        /// Clears the selection.
        /// </summary>
        public void ClearSelection()
        {
            // Empties the selection and requests a repaint; does nothing when the layer is
            // disabled.
            if (Enabled)
            {
                bool lockTaken = false;
                try
                {
                    System.Threading.Monitor.Enter(_semaphore, ref lockTaken);
                    {
                        _selfeatIndexes.Clear();
                        EmitRequestRepaint();
                    }
                }
                finally
                {
                    if (lockTaken) Monitor.Exit(_semaphore);
                }
            }
        }

        /// <summary>
        /// Exact hit test on candidate FIDs from the file's first layer: point types pass on their
        /// envelope hit alone, other types pass when the click point, buffered by tolerance with
        /// square caps, intersects the geometry converted to DotSpatial. Duplicates are skipped,
        /// and on error the hits found so far are returned.
        /// </summary>
        private List<int> Intersects(List<int> FIDs, double x, double y, double tolerance)
        {
            List<int> boundList = new List<int>();
            if (_filename == null || _projection == null) return boundList;
            try
            {
                Ogr.RegisterAll();
                DataSource ds = Ogr.Open(_filename, 0);
                if (ds == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error opening vector file " + _filename);
                    return boundList;
                }
                Driver drv = ds.GetDriver();
                if (drv == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error loading vector file driver" + _filename);
                    return boundList;
                }

                OSGeo.OGR.Layer layer = ds.GetLayerByIndex(0);

                layer.ResetReading();
                layer.SetSpatialFilter(null);

                foreach (int index in FIDs)
                {
                    if (!boundList.Contains(index))
                    {
                        Feature feature = layer.GetFeature(index);
                        OSGeo.OGR.Geometry g = feature.GetGeometryRef();
                        wkbGeometryType tipo = g.GetGeometryType();
                        switch (tipo)
                        {
                            case wkbGeometryType.wkbUnknown:
                            case wkbGeometryType.wkbPoint:
                            case wkbGeometryType.wkbPoint25D:
                            case wkbGeometryType.wkbMultiPoint:
                            case wkbGeometryType.wkbMultiPoint25D:
                            case wkbGeometryType.wkbNone:
                                boundList.Add(index);
                                break;
                            default:
                                IGeometry dsG = Mivolor.Controls.Utils.GeometryUtils.GdalToDS(g);
                                IGeometry dsP = new DotSpatial.Topology.Point(x, y);
                                IGeometry bufferedPoint = dsP.Buffer(tolerance, BufferStyle.CapSquare);
                                if (bufferedPoint.Intersects(dsG))
                                    boundList.Add(index);
                                break;
                        }




                        feature.Dispose();
                    }
                }

                ds.Dispose();
                return boundList;
            }
            catch (System.Exception ex)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error checking if geometry intersects in " + _filename + ": " + ex.Message);
            }
            return boundList;
        }
        #endregion

        #region Event Handlers

        /// <summary>
        /// Runs only while someone listens to FeatureIDSelectedEvent: it replaces the selection
        /// with the hits under the cursor, reports them when there are any, and always requests a
        /// repaint so an emptied selection also clears from the screen.
        /// </summary>
        private void VectorFileReader_OnMapDoubleClick(object sender, MapMouseEventArgs e)
        {
            if (FeatureIDSelectedEvent != null)
            {
                int mouseX = e.X;
                int mouseY = e.Y;

                int count = SelectGeometries(mouseX, mouseY);
                if (count > 0)
                {
                    FeatureIDSelectedEvent(this, new FeatureIDSelectedArgs(this, _selfeatIndexes));
                }
                EmitRequestRepaint();
            }
        }
        #endregion

    }
}
