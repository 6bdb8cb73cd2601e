using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using Mivolor.Controls.Controls.RTree;
using Mivolor.Controls.Vector;

namespace Mivolor.Controls
{
    /// <summary>
    /// Used to draw vector geometries into the map. Vector geometries can be loaded from several data sources.
    /// </summary>
    public class VectorLayer : VolatileLayer, IEnumerable<Feature>, IDisposable
    {
        public delegate void VectorLayerDrawingProgressUpdateEventHandler(object sender,
                                                                          VectorLayerDrawingProgressUpdateEventArgs e);
        public event VectorLayerDrawingProgressUpdateEventHandler VectorLayerDrawingProgressUpdate;

        protected virtual void OnVectorLayerDrawingProgressUpdate(VectorLayerDrawingProgressUpdateEventArgs e)
        {
            if (VectorLayerDrawingProgressUpdate != null) VectorLayerDrawingProgressUpdate(this, e);
        }

        ///<summary>
        ///VectorLayerDrawingProgressUpdate Eventargs class
        ///</summary>
        public class VectorLayerDrawingProgressUpdateEventArgs
        {
            ///<summary>
            ///Gets the total feature count
            ///</summary>
            public readonly int TotalFeatures;
            ///<summary>
            ///Gets the CurrentFeature
            ///</summary>
            public readonly int CurrentFeature;
            ///<summary>
            ///Gets the Percent
            ///</summary>
            public readonly int Percent;

            ///<summary>
            ///Eventarguments constructor
            ///</summary>
            ///<param name="p_TotalFeatures">total feature count</param>
            ///<param name="p_CurrentFeature">current feature count</param>
            public VectorLayerDrawingProgressUpdateEventArgs(int p_TotalFeatures, int p_CurrentFeature)
            {
                TotalFeatures = p_TotalFeatures;
                CurrentFeature = p_CurrentFeature;


                // Integer division truncates: 7 of 9 features gives 77. A TotalFeatures of zero
                // throws DivideByZeroException.
                Percent = (CurrentFeature * 100) / TotalFeatures;

            }


        }

        private readonly Map _map;
        /// <summary>
        /// This lock guards _features, _featuresTree, _featuresInsideDiscreteImage and
        /// _discreteImageInfo.
        /// </summary>
        private readonly object _semaphore = new object();
        private MapRTree _featuresTree = new MapRTree();
        private List<Feature> _features = new List<Feature>();
        private List<Feature> _featuresInsideDiscreteImage;
        private List<Pen> _linePens;
        private List<Pen> _polygonPens;
        private List<Brush> _brushes;
        private List<Symbol> _symbols;
        private TextStyle _textStyle = new TextStyle();
        private DiscreteImageInfo _discreteImageInfo;        
        private List<System.Windows.Media.Pen> _advancedLinePens = new List<System.Windows.Media.Pen>();
        private List<System.Windows.Media.Pen> _advancedPolygonPens = new List<System.Windows.Media.Pen>();
        private List<System.Windows.Media.Brush> _advancedBrushes = new List<System.Windows.Media.Brush>();
        private VectorFileReader _vectorFileReader;
        private string _captionColumn;
        private readonly bool _precise;
        private string _rotationAngleColumn = string.Empty;

        #region GeometrySelected Event

        /// <summary>
        /// Event delegate for GeometrySelected Event
        /// </summary>
        public event GeometrySelectedHandler GeometrySelectedEvent;

        #endregion

        #region Constructors & Destructor
        
        /// <summary>
        /// Default Constructor for VectorLayer
        /// </summary>
        /// <param name="map">The map control</param>
        /// <param name="precise">tells whether drawing is accurate.</param>
        public VectorLayer(Map map, bool precise)
            : base(map.MapContext)
        {
            _map = map;
            _precise = precise;

            _linePens = new List<Pen>();
            _polygonPens = new List<Pen>();
            _brushes = new List<Brush>();
            _symbols = new List<Symbol>();

            // Every style list starts with one default entry, so the lists are never empty when no
            // styles are given.
            _linePens.Add(DefaultPen);
            _polygonPens.Add(DefaultPen);
            _brushes.Add(DefaultBrush);
            _symbols.Add(DefaultSymbol);

            // The same converted pen object is added to both the line and polygon lists, so the
            // two lists share it.
            System.Windows.Media.Pen item = DrawingUtils.ConvertPen(DefaultPen);
            if (item != null) _advancedLinePens.Add(item);

            if (item != null) _advancedPolygonPens.Add(item);

            System.Windows.Media.Brush item3 = DrawingUtils.ConvertBrush(DefaultBrush);
            if (item3 != null) _advancedBrushes.Add(item3);

            // This is the default for new layers; PaintLayer reads it to choose the smoothing
            // mode.
            ApplyAntialiasing = true;
        }

        /// <summary>
        /// Extended constructor for Vector Layer
        /// </summary>
        /// <param name="layername">Name of the layer</param>
        /// <param name="map">The Map control.</param>
        /// <param name="linePens">List of pens to be applied to linear geometries features.</param>
        /// <param name="polygonPens">List of pens to be applied to areal geometries features.</param>
        /// <param name="brushes">List of brushes to be applied to areal geometries features.</param>
        /// <param name="symbols">List of symbols to be applied to puntual geometries features.</param>
        /// <param name="textStyle">Style of the displayed text.</param>
        /// <param name="precise">tells whether drawing is accurate.</param>
        public VectorLayer(string layername, Map map, List<Pen> linePens, List<Pen> polygonPens, List<Brush> brushes, List<Symbol> symbols, TextStyle textStyle, bool precise)
            : base(map.MapContext)
        {
            _map = map;
            _precise = precise;

            _linePens = new List<Pen>();
            _polygonPens = new List<Pen>();
            _brushes = new List<Brush>();
            _symbols = new List<Symbol>();

            _linePens.Add(DefaultPen);
            _polygonPens.Add(DefaultPen);
            _brushes.Add(DefaultBrush);
            _symbols.Add(DefaultSymbol);

            System.Windows.Media.Pen item = DrawingUtils.ConvertPen(DefaultPen);
            if (item != null) _advancedLinePens.Add(item);

            if (item != null) _advancedPolygonPens.Add(item);

            System.Windows.Media.Brush item3 = DrawingUtils.ConvertBrush(DefaultBrush);
            if (item3 != null) _advancedBrushes.Add(item3);

            ApplyAntialiasing = true;

            // A non-null list replaces the default list rather than being appended to it. The
            // advanced WPF lists are not rebuilt here, so they keep only the converted defaults.
            if (linePens != null)
                _linePens = linePens;

            if (polygonPens != null)
                _polygonPens = polygonPens;

            if (brushes != null)
                _brushes = brushes;

            if (symbols != null)
                _symbols = symbols;

            if (textStyle != null)
                _textStyle = textStyle;
        }
        
        ///<summary>
        ///Destructor
        ///</summary>
        ~VectorLayer()
        {
        }

        #endregion

        #region Init/Uninit

        public override void Initialize()
        {
            // The handler is a method group, so the -= in Uninitialize matches it and removes it.
            // Calling Initialize twice subscribes the handler twice.
            _map.MapDoubleClick += new MapMouseEventHandler(VectorFileReader_OnMapDoubleClick);
        }

        public override void Uninitialize()
        {
            _map.MapDoubleClick -= new MapMouseEventHandler(VectorFileReader_OnMapDoubleClick);
        }

        #endregion

        ///<summary>
        ///Used to load a shapefile, if there is a cached file just return its info
        /// </summary>
        ///<param name="shapeFile">File path.</param>
        public VectorFileReader TryOpenCachedVectorFile(string shapeFile)
        {
            _vectorFileReader = Mivolor.Controls.Vector.VectorFilesReaderManager.TryOpenCachedVectorFile(shapeFile, this);

            return _vectorFileReader;
        }

        ///<summary>
        ///The process of opening a shapefile.
        ///</summary>
        ///<param name="vectorFileReader">File reader.</param>
        public void OpenVectorFile(VectorFileReader vectorFileReader)
        {
            _vectorFileReader = vectorFileReader;

            Mivolor.Controls.Vector.VectorFilesReaderManager.OpenVectorFile(vectorFileReader, this);
        }

        ///<summary>
        ///Used to retrieve Metadata (Attribute) fields
        ///</summary>
        public List<string> GetMetadataFields()
        {
            var fieldsList = new List<string>();

            if (_vectorFileReader != null)
                return _vectorFileReader.LoadMetadataFields();

            return fieldsList;
        }

        ///<summary>
        ///The process of opening a cached shapefile based on Web Feature Service:
        ///</summary>
        ///<param name="vectorFileReader">File reader</param>
        public void OpenVectorFile(WFSGdal vectorFileReader)
        {
            _vectorFileReader = vectorFileReader;

            Mivolor.Controls.Vector.VectorFilesReaderManager.OpenVectorFile(vectorFileReader, this);
        }

        /// <summary>
        /// Gets or sets the line pens collection to be applied to the shape file geometries.
        /// </summary>
        /// <remarks>
        /// World to Ground anchored units not supported
        /// The LineJoin property is ignored when pens are World Anchored
        /// </remarks>
        public List<Pen> LinePens
        {
            get
            {
                return _linePens;
            }
            set
            {
                _linePens = value;
                // The WPF pen list is rebuilt on every assignment. Changing the returned list in
                // place leaves the two lists out of step.
                _advancedLinePens = DrawingUtils.ConvertPens(value);
            }
        }

        /// <summary>
        /// Gets or sets the polygon pens collection to be applied to the shape file geometries.
        /// </summary>
        /// <remarks>
        /// World to Ground anchored units not supported
        /// The LineJoin property is ignored when pens are World Anchored
        /// </remarks>
        public List<Pen> PolygonPens
        {
            get
            {
                return _polygonPens;
            }
            set
            {
                _polygonPens = value;
                _advancedPolygonPens = DrawingUtils.ConvertPens(value);
            }
        }


        /// <summary>
        /// Gets or sets the brushes collection to be applied to the shape file geometries.
        /// </summary>
        /// <remarks>
        /// World to Ground anchored units not supported
        /// </remarks>
        public List<Brush> Brushes
        {
            get
            {
                return _brushes;
            }
            set
            {
                _brushes = value;
                _advancedBrushes = DrawingUtils.ConvertBrushes(value);
            }
        }

        /// <summary>
        /// Gets or sets the symbols collection to be applied to the shape file geometries.
        /// </summary>
        /// <remarks>
        /// Bitmaps are not supported
        /// </remarks>
        public List<Symbol> Symbols
        {
            get
            {
                return _symbols;
            }
            set
            {
                _symbols = value;
            }
        }

        /// <summary>
        /// Gets or sets the style of the displayed text.
        /// </summary>
        public TextStyle TextStyle
        {
            get
            {
                return _textStyle;
            }
            set
            {
                _textStyle = value;
            }
        }

        /// <summary>
        /// Used to get the path to the current open vctor file
        /// </summary>
        public string FilePath
        {
            get
            {
                if (_vectorFileReader != null)
                    return _vectorFileReader.FilePath;

                return null;
            }
        }

        /// <summary>
        /// Used to get the file reader
        /// </summary>
        public VectorFileReader VectorFileReader
        {
            get
            {
                return _vectorFileReader;
            }
        }

        /// <summary>
        /// Set the column name containing the descriptions to be drawn into the map.
        /// </summary>
        public void SetCaptionColumn(string captionColumn)
        {
            _captionColumn = captionColumn;
        }

        /// <summary>
        /// Gets or sets a flag determining if the data can be edited in this layer.
        /// </summary>
        public bool Editable { get; set; }

        /// <summary>
        /// Column name which contains the orientation angle.
        /// </summary>
        public string RotationAngleColumn
        {
            get
            {
                return _rotationAngleColumn;
            }
            set
            {
                _rotationAngleColumn = value;
            }
        }
        
        /// <summary>
        /// Default pen object used as fallback if styles are not available.
        /// </summary>
        public static Pen DefaultPen
        {
            get
            {
                // Each read creates a new Pen, so callers own it, and two reads never return the
                // same instance.
                return new Pen(Color.Cyan, 2) { MiterLimit = 1 };
            }
        }

        /// <summary>
        /// Default brush object used as fallback if styles are not available.
        /// </summary>
        public static Brush DefaultBrush
        {
            get
            {
                var brush = new SolidBrush(Color.FromArgb(50, Color.Cyan));
                return brush;
            }
        }

        /// <summary>
        /// Default symbol object used as fallback if styles are not available.
        /// </summary>
        /// <returns>Symbol object</returns>
        public static Symbol DefaultSymbol
        {
            get
            {
                var pens = new List<Pen> { DefaultPen };
                var brushes = new List<Brush> { DefaultBrush };
                return new SimpleSymbol(SymbolIconType.Circle, new Size(14, 14), pens, brushes);
            }
        }

        #region Public Methods

        /// <summary>
        /// Adds a feature to the layer.
        /// </summary>
        public void AddFeature(Feature feature)
        {
            lock (_semaphore)
            {
                _features.Add(feature);
                // The list and the R-tree are updated together under the lock; the painting and
                // selection code relies on both holding the same features.
                _featuresTree.Add(feature, feature.Bounds);                

                if (_discreteImageInfo != null)
                {
                    var bounds = _discreteImageInfo.Bounds;
                    // The feature is added to the discrete list only when a discrete image is
                    // active, converted to that image's coordinates, to match what
                    // UpdateFeaturesInsideDiscreteImage built.
                    if (feature.Geometry.IsPartiallyInside(bounds))
                    {
                        feature.Geometry.TransformToDiscreteImage(_discreteImageInfo, _precise);
                        _featuresInsideDiscreteImage.Add(feature);
                    }
                }
            }
        }

        /// <summary>
        /// Updates the layer bounds.
        /// </summary>
        public void UpdateBounds()
        {
          
        }
       
        /// <summary>
        /// Rebuilds the layer's feature index by adding all its features again.
        /// </summary>
        public override void Invalidate()
        {
            lock (_semaphore)
            {
                // A copy is iterated, because AddFeature adds to _features and the original list
                // cannot change during a foreach. The nested lock is re-entrant on the same
                // thread.
                List<Feature> oldFeatures = new List<Feature> (_features);
                _features = new List<Feature> ();
                _featuresTree.Clear();
                if (_featuresInsideDiscreteImage != null)
                {
                    _featuresInsideDiscreteImage.Clear();
                }
                
                foreach (Feature feature in oldFeatures)
                {
                    AddFeature (feature);    
                }
            }
        }

        ///<summary>
        ///This method is specifically useful for deleting features of a shapefile
        ///</summary>
        ///<param name="index">Index of the feature to delete</param>
        public void DeleteFeature(int index)
        {
            lock (_semaphore)
            {
                // An index out of range is ignored rather than raising an error.
                if (index >= 0 && index < _features.Count)
                {
                    DeleteFeature(_features[index]);
                }
            }
        }

        ///<summary>
        ///This method is specifically useful for deleting features of a shapefile
        ///</summary>
        ///<param name="f">Feature to delete</param>
        public void DeleteFeature(Feature f)
        {
            if (f == null)
                return;

            lock (_semaphore)
            {
                // Remove deletes only the first occurrence, so a feature added twice keeps one
                // copy.
                _features.Remove(f);
                _featuresTree.Delete(f);
                if (_featuresInsideDiscreteImage != null)
                {
                    _featuresInsideDiscreteImage.Remove(f);
                }
            }
        }

        ///<summary>
        ///This method is specifically useful for deleting features that are no editable
        ///</summary>
        public void DeleteNonEditableFeatures()
        {
            try
            {
                lock (_semaphore)
                {
                    var featuresToDelete = new List<Feature>();
                    foreach (var featureTmp in _features)
                    {
                        // Any non-empty value of the NonEditable attribute marks the feature for
                        // deletion, whatever the value is.
                        if (featureTmp.Attributes.GetAttribute("NonEditable") != string.Empty)
                        {
                            featuresToDelete.Add(featureTmp);
                        }
                    }
                    // Monitor locks are re-entrant, so DeleteFeatures can lock _semaphore again on
                    // this thread without a deadlock.
                    DeleteFeatures(featuresToDelete);
                }
            }
            catch (Exception ex)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, ex.ToString());
            }
        }

        ///<summary>
        ///This method is specifically useful for deleting multiple features
        ///</summary>
        ///<param name="features">All features that will be deleted</param>
        public void DeleteFeatures(List<Feature> features)
        {
            if (features == null)
                return;

            foreach (var feature in features)
            {
                if (feature != null)
                {
                    // The lock is taken once per feature, so other threads may see the layer with
                    // only part of the list deleted.
                    lock (_semaphore)
                    {
                        _features.Remove(feature);
                        _featuresTree.Delete(feature);
                        if (_featuresInsideDiscreteImage != null)
                        {
                            _featuresInsideDiscreteImage.Remove(feature);
                        }
                    }
                }
            }
        }

        ///<summary>
        ///This method is specifically useful for deleting all features
        ///</summary>
        public void DeleteAllFeatures()
        {
            lock (_semaphore)
            {                
                // A new list is assigned instead of calling Clear, so callers that obtained the
                // old list through Collection keep their own copy of it.
                _features = new List<Feature>();
                _featuresTree.Clear();
                if (_featuresInsideDiscreteImage != null)
                {
                    _featuresInsideDiscreteImage.Clear();
                }
            }
        }

        /// <summary>
        /// Returns the amount of features on a VectorLayer
        /// </summary>
        public int FeatureCount
        {
            get
            {
                // This is read without the lock, so the count may change straight after it is
                // returned.
                return _features.Count;
            }

        }

        /// <summary>
        /// Returns a unique feature of VectorLayer indexed by an int
        /// </summary>
        /// <param name="N">feature index</param>
        public virtual Feature Feature(int N)
        {
            return _features [N];
        }

        /// <summary>
        /// Returns a unique feature of VectorLayer indexed by an int
        /// </summary>
        /// <param name="index">feature index</param>
        public virtual Feature this[int index]
        {
            get
            {
                return _features[index];
            }
        }

        /// <summary>
        /// Returns a list of features
        /// </summary>
        public virtual List<Feature> Collection
        {
            get
            {
                // The live list is returned, not a copy; changing it skips the R-tree, and
                // enumerating it while features are added or removed throws.
                return _features;
            }
        }

        /// <summary>
        /// Gets if the layer is empty
        /// </summary>
        public override bool IsEmpty
        {
            get
            {
                return (_features.Count <= 0);
            }
        }

        #endregion

        #region Drawing

        private void DrawItem(VectorLayerDrawing drawing, Feature feature)
        {
            var caption = _captionColumn != null ? feature.Attributes.GetCachedParameter(_captionColumn) : null;
                       
            float rotationAngle = 0;
            // Rotation is looked up only when a column is set; values that are missing or cannot
            // be parsed become 0.
            if (_rotationAngleColumn != string.Empty)
            {
                float.TryParse(feature.Attributes.GetCachedParameter(_rotationAngleColumn), out rotationAngle);
            }

            drawing.DrawGeometry(feature.Geometry, caption, rotationAngle,
                                 feature.Brushes == null ? _brushes : feature.Brushes,
                                 feature.Pens == null ? _linePens : feature.Pens,
                                 feature.Pens == null ? _polygonPens : feature.Pens,
                                 feature.Symbols == null ? _symbols : feature.Symbols,
                                 feature.TextStyle == null ? _textStyle : feature.TextStyle);

        }

        private void UpdateFeaturesInsideDiscreteImage(MapMode mapMode)
        {
            if (mapMode.View == ViewType.Discrete)
            {
                // The discrete list is rebuilt only when the image info object changes, since
                // converting every geometry is costly.
                if (_discreteImageInfo != mapMode.DiscreteImageInfo)
                {
                    lock (_semaphore)
                    {
                        _discreteImageInfo = mapMode.DiscreteImageInfo;
                        // A new list is assigned, so code that still holds the previous list is
                        // not changed while it iterates.
                        _featuresInsideDiscreteImage = new List<Feature>();

                        var bounds = _discreteImageInfo.Bounds;
                        foreach (var feature in _features)
                        {
                            if (feature.Geometry.IsPartiallyInside(bounds))
                            {
                                feature.Geometry.TransformToDiscreteImage(_discreteImageInfo, _precise);
                                _featuresInsideDiscreteImage.Add(feature);
                            }
                        }
                    }
                }
            }
            else
            {
                // Leaving the discrete view drops the list, so ScaledExtent must not be null from
                // then on, or PaintLayer would iterate null.
                if(_discreteImageInfo != null)
                {
                    lock (_semaphore)
                    {
                        _discreteImageInfo = null;
                        _featuresInsideDiscreteImage = null;
                    }
                }
            }
        }  

        /// <summary>
        /// Does the actual painting.
        /// </summary>
        /// <param name="graphics">Given graphics.</param>
        /// <param name="drawCycle">Given draw cycle.</param>
        /// <param name="mapMode">The map's MapMode.</param>
        /// <param name="synchro">Synchronic</param>
        protected override void PaintLayer(Graphics graphics, long drawCycle, MapMode mapMode, bool synchro)
        {
            UpdateFeaturesInsideDiscreteImage(mapMode);

            if (ApplyAntialiasing)
            {
                graphics.InterpolationMode = InterpolationMode.Bilinear;
                graphics.SmoothingMode = SmoothingMode.HighQuality;
            }
            else
            {
                graphics.InterpolationMode = InterpolationMode.Default;
                graphics.SmoothingMode = SmoothingMode.Default;
            }

            var drawing = new VectorLayerDrawing(mapMode, graphics);
            try
            {
            lock (_semaphore)
            {
                if (!IsCurrentDrawing(drawCycle)) 
                    return;

                // A null ScaledExtent means a discrete view, so the features converted to the
                // discrete image are drawn instead of an R-tree query.
                if (mapMode.ScaledExtent == null)
                {
                    foreach (var feature in _featuresInsideDiscreteImage)
                    {
                        // The cycle is checked before each feature, so a superseded draw stops
                        // early while still holding the lock.
                        if (!IsCurrentDrawing(drawCycle))
                            return;

                        DrawItem(drawing, feature);
                    }
                }
                else
                {
                    foreach (var feature in _featuresTree.InvokeForAllVisible(mapMode.ScaledExtent))                 
                    {
                        if (!IsCurrentDrawing(drawCycle))
                            return;

                        DrawItem(drawing, feature);
                    }
                }
                
                if (!IsCurrentDrawing(drawCycle)) 
                    return;

                // Texts are drawn after all geometries, so labels sit on top of every feature.
                drawing.DrawDelayedTexts();
            }
            }
            finally
            {
                // Release is called for this drawing on every path, including the early returns.
                drawing.Release();
            }
            if (!IsCurrentDrawing(drawCycle))
                return;
        }

        

        /// <summary>
        /// Gets the bounds of the service.
        /// </summary>
        public override Bounds ServiceBounds
        {
            get
            {
                // The bounds come from the R-tree, so features added to _features without the tree
                // are not counted in them.
                return _featuresTree.GetBounds();
            }
        }

        #endregion

        #region Enumeration

        /// <summary>
        /// Provides the list of features to be enumerated.
        /// </summary>
        public virtual IEnumerator<Feature> GetEnumerator()
        {
            List<Feature> snapshot;
            lock (_semaphore)
            {
                snapshot = new List<Feature>(Collection);
            }
            foreach (var f in snapshot)
            {
                yield return f;
            }
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
        #endregion

        /// <summary>
        /// Clones this Layer to a VectorLayer
        /// </summary>
        public override object Clone()
        {
            // The clone carries only the map and the precise flag; features, styles and the reader
            // are not copied.
            var temp = new VectorLayer(_map, _precise);
            return temp;
        }

        ///<summary>
        ///Dispose method
        ///</summary>
        public void Dispose()
        {
        }

        /// <summary>
        /// Returns all the features where the sended point is inside
        /// </summary>
        public List<Feature> SelectGeometries(MapMode mapMode, int x, int y)
        {
            var result = new List<Feature>();
            if(Enabled)
            {
                var bounds = mapMode.ScaledExtent;
                lock (_semaphore)
                {
                    // The discrete list is refreshed under the lock before the hit test, so it
                    // matches the map mode being queried.
                    UpdateFeaturesInsideDiscreteImage(mapMode);                    
                    // A null extent means a discrete view, the same rule PaintLayer uses.
                    if (bounds == null)
                    {
                        foreach (var feature in _featuresInsideDiscreteImage)
                        {
                            if (feature.ConstainsPoint(mapMode, x, y))
                            {
                                result.Add(feature);
                            }
                        }
                    }
                    else
                    {
                        foreach (var feature in _featuresTree.InvokeForAllVisible(bounds))
                        {
                            if (feature.ConstainsPoint(mapMode, x, y))
                            {
                                result.Add(feature);
                            }
                        }
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Forwards the features selected by a double click on the map.
        /// </summary>
        private void VectorFileReader_OnMapDoubleClick(object sender, MapMouseEventArgs e)
        {
            // Selection runs only when there is a subscriber, and the event is raised only when at
            // least one feature is hit.
            if (GeometrySelectedEvent != null)
            {
                var features = SelectGeometries(_map.MapMode, e.X, e.Y);
                if (features.Count > 0)
                {
                    GeometrySelectedEvent(this, new GeometrySelectedArgs(this, features));
                }
            }
        }
    }
}
