using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using Mivolor.Controls.Controls.RTree;
using Mivolor.Controls.Vector;
using DrawingContext = System.Windows.Media.DrawingContext;

namespace Mivolor.Controls
{
    /// <summary>
	/// A Layer for displaying Vector-Data
	/// </summary>
	public class VectorLayer : VolatileLayer, IEnumerable<Feature>, IDisposable
    {
        #region Members
        private readonly Map _map;

        /// <summary>
        /// Guards _features, _featuresTree, _featuresInsideDiscreteImage and _discreteImageInfo
        /// together. C# lock is re-entrant on the same thread, and several methods rely on that:
        /// Invalidate calls AddFeature, DeleteFeature(int) calls DeleteFeature(Feature),
        /// DeleteNonEditableFeatures calls DeleteFeatures, and SelectGeometries calls
        /// UpdateFeaturesInsideDiscreteImage, all while already holding it.
        /// </summary>
        private object _semaphore = new object();
        private List<Feature> _features = new List<Feature>();
        private List<Feature> _featuresInsideDiscreteImage;
        private DiscreteImageInfo _discreteImageInfo;
        private MapRTree _featuresTree = new MapRTree();
        
        private List<Pen> _linePens = new List<Pen>();
        private List<Pen> _polygonPens = new List<Pen>();
        private List<Brush> _brushes = new List<Brush>();        
        private List<Symbol> _symbols = new List<Symbol>();
        private TextStyle _textStyle = new TextStyle();

        private List<System.Windows.Media.Pen> _advancedLinePens = new List<System.Windows.Media.Pen>();
        private List<System.Windows.Media.Pen> _advancedPolygonPens = new List<System.Windows.Media.Pen>();
        private List<System.Windows.Media.Brush> _advancedBrushes = new List<System.Windows.Media.Brush>();

        private readonly bool _precise;
        private VectorFileReader _vectorFileReader;
        private string _captionColumn;
        #endregion

        #region Events
        /// <summary>
        /// Signature of event that reports about progress of drawing
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public delegate void VectorLayerDrawingProgressUpdateEventHandler(object sender, VectorLayerDrawingProgressUpdateEventArgs e);
        /// <summary>
        /// Contains all information on progress of drawing
        /// </summary>
        public class VectorLayerDrawingProgressUpdateEventArgs
        {
            /// <summary>
            /// Total quantity of features in layer that are going to be drawn
            /// </summary>
            public readonly int TotalFeatures;
            /// <summary>
            /// Quantity of features have been drawn already
            /// </summary>
            public readonly int CurrentFeature;
            /// <summary>
            /// Percentage of features have been drawn already
            /// </summary>
            public readonly int Percent;
            /// <summary>
            /// Costructor
            /// </summary>
            /// <param name="p_TotalFeatures"></param>
            /// <param name="p_CurrentFeature"></param>
            public VectorLayerDrawingProgressUpdateEventArgs(int p_TotalFeatures, int p_CurrentFeature)
            {
                TotalFeatures = p_TotalFeatures;
                CurrentFeature = p_CurrentFeature;
                // Integer division truncates, so 7 drawn out of 9 gives 77. A total of zero yields
                // 0 instead of dividing by zero.
                Percent = TotalFeatures != 0 ? (CurrentFeature * 100) / TotalFeatures : 0;
            }
        }
        /// <summary>
        /// Reports the progress of drawing
        /// </summary>
        public event VectorLayerDrawingProgressUpdateEventHandler VectorLayerDrawingProgressUpdate;
        /// <summary>
        /// fires when something happened with progress of drawing 
        /// </summary>
        /// <param name="e">progress information</param>
        protected virtual void OnVectorLayerDrawingProgressUpdate(VectorLayerDrawingProgressUpdateEventArgs e)
        {
            if (VectorLayerDrawingProgressUpdate != null)
                VectorLayerDrawingProgressUpdate(this, e);
        }
        /// <summary>
        /// This event fires when a feature is selected
        /// </summary>
        public event GeometrySelectedHandler GeometrySelectedEvent;
        #endregion

        #region Initialization
        /// <summary>
        /// Initializes a new instance of a VectorLayer class.
        /// </summary>
        public VectorLayer(Map map, bool precise)
            : base(map.MapContext)
        {
            _map = map;
            _precise = precise;
            // Each style list starts with one default entry. A null conversion result leaves the
            // matching WPF list empty.
            _linePens.Add(DefaultPen);
            _polygonPens.Add(DefaultPen);
            _brushes.Add(DefaultBrush);
            _symbols.Add(DefaultSymbol);

            // The one converted pen instance is shared by the line and polygon WPF lists.
            System.Windows.Media.Pen pen = DrawingUtils.ConvertPen(DefaultPen);
            if (pen != null)
                _advancedLinePens.Add(pen);
            if (pen != null)
                _advancedPolygonPens.Add(pen);
            System.Windows.Media.Brush brush = DrawingUtils.ConvertBrush(DefaultBrush);
            if (brush != null)
                _advancedBrushes.Add(brush);

            ApplyAntialiasing = true;
        }

        /// <summary>
        /// Initializes a new instance of a VectorLayer class using the following Parameters.
        /// </summary>
        /// <param name="layername">Layer Name.</param>
        /// <param name="map">Internal Map class</param>
        /// <param name="linePens">List of Pens to draw the lines.</param>
        /// <param name="polygonPens">List of Pens to draw the polygon outlines.</param> 
        /// <param name="brushes">List of Brushes to fill the polygones.</param> 
        /// <param name="symbols">List of Symbols to draw the points.</param>         
        /// <param name="textStyle">Textstyle to draw the labels.</param>   
        /// <param name="precise">True if tranformation should be very precise.</param>
        public VectorLayer(string layername, Map map, List<Pen> linePens, List<Pen> polygonPens, List<Brush> brushes, List<Symbol> symbols, TextStyle textStyle, bool precise)
            : base(map.MapContext)
        {
            _map = map;
            _precise = precise;
            _linePens.Add(DefaultPen);
            _polygonPens.Add(DefaultPen);
            _brushes.Add(DefaultBrush);
            _symbols.Add(DefaultSymbol);

            System.Windows.Media.Pen penWPF = DrawingUtils.ConvertPen(DefaultPen);
            if (penWPF != null)
                _advancedLinePens.Add(penWPF);
            if (penWPF != null)
                _advancedPolygonPens.Add(penWPF);
            System.Windows.Media.Brush brushWPF = DrawingUtils.ConvertBrush(DefaultBrush);
            if (brushWPF != null)
                _advancedBrushes.Add(brushWPF);

            ApplyAntialiasing = true;

            // A null argument keeps the default list. A non-null list is stored by reference, not
            // copied.
            if (linePens != null)
                LinePens = linePens;
            if (polygonPens != null)
                PolygonPens = polygonPens;
            if (brushes != null)
                Brushes = brushes;
            if (symbols != null)
                _symbols = symbols;
            if (textStyle != null)
                _textStyle = textStyle;
        }

        /// <summary>
        /// Finalizer of VectorLayer
        /// </summary>
        ~VectorLayer()
        {
        }
        /// <summary>
        /// Initialize VectorFileReader to begin function (fires when adding VectorLayer to map)
        /// </summary>
        public override void Initialize()
        {
            // Initialize and Uninitialize must be paired. Calling Initialize twice subscribes the
            // handler twice and raises selection twice per double-click.
            _map.MapDoubleClick += VectorFileReader_OnMapDoubleClick;
        }

        /// <summary>
        /// Unitialize VectorFileReader to end function (fires after unlinking VectorFile with VectorLayer)
        /// </summary>
        public override void Uninitialize()
        {
            _map.MapDoubleClick -= VectorFileReader_OnMapDoubleClick;
        }

        /// <summary>
        /// Opens vector file or doesn't.
        /// </summary>
        /// <param name="shapeFile">All path and file's name</param>
        /// <returns>the linked VectorFileReader</returns>
        public VectorFileReader TryOpenCachedVectorFile(string shapeFile)
        {
            // Whatever the manager returns replaces the current reader, including a previous link.
            _vectorFileReader = Mivolor.Controls.Vector.VectorFilesReaderManager.TryOpenCachedVectorFile(shapeFile, this);
            return _vectorFileReader;
        }

        /// <summary>
        /// Links VectorLayer with VectorFile. Ready to open file and draw it.
        /// </summary>
        /// <param name="vectorFileReader"></param>
        public void OpenVectorFile(VectorFileReader vectorFileReader)
        {
            _vectorFileReader = vectorFileReader;
            Mivolor.Controls.Vector.VectorFilesReaderManager.OpenVectorFile(vectorFileReader, this);
        }

        /// <summary>
        /// Returns all DB columns
        /// </summary>
        /// <returns>MetadataFieldCollection</returns>
        public List<string> GetMetadataFields()
        {
            List<string> fields = new List<string>();

            // With no linked reader, an empty list is returned rather than null.
            if (_vectorFileReader != null)
            {
                fields = _vectorFileReader.LoadMetadataFields();
            }
            return fields;
        }

        /// <summary>
        /// Used for WFS connections.
        /// </summary>
        /// <param name="vectorFileReader">WFS reader to link with</param>
        public void OpenVectorFile(Mivolor.Controls.Vector.WFSGdal vectorFileReader)
        {
            _vectorFileReader = vectorFileReader;
            Mivolor.Controls.Vector.VectorFilesReaderManager.OpenVectorFile(vectorFileReader, this);
        }

        /// <summary>
        /// In case of a line featuretype a list of pen's to draw the lines must be set. 
        /// (the symbol property of a feature overrides these pens).
        /// </summary>
        public List<Pen> LinePens
        {
            set
            {
                _linePens = value;
                // The setter keeps the WPF pens in step with the System.Drawing list, because
                // drawing uses the WPF lists.
                _advancedLinePens = DrawingUtils.ConvertPens(value);
            }
            get { return _linePens; }
        }

        /// <summary>
        /// In case of a polygon featuretype a list of pen's to draw the outlines must be set. 
        /// (the symbol property of a feature overrides these pens).
        /// </summary>
        public List<Pen> PolygonPens
        {
            set
            {
                _polygonPens = value;
                // The setter keeps the WPF pens in step with the System.Drawing list, because
                // drawing uses the WPF lists.
                _advancedPolygonPens = DrawingUtils.ConvertPens(value);
            }
            get { return _polygonPens; }
        }

        /// <summary>
        /// In case of a polygon featuretype a list of brushes to fill the polygones must be set.
        /// (the symbol property of a feature overrides these brushes).
        /// </summary>
        public List<Brush> Brushes
        {
            set
            {
                _brushes = value;
                // The setter keeps the WPF brushes in step with the System.Drawing list, because
                // drawing uses the WPF lists.
                _advancedBrushes = DrawingUtils.ConvertBrushes(value);
            }
            get { return _brushes; }
        }

        /// <summary>
        /// In case of a point featuretype a list of symbols to draw the points must be set.
        /// (the symbol property of a feature overrides these symbols).
        /// </summary>
        public List<Symbol> Symbols
        {
            // Symbols have no WPF counterpart and are passed through to drawing as is.
            set { _symbols = value; }
            get { return _symbols; }
        }

        /// <summary>
        ///  A textstyle element containing all parameter for drawing labels.
        ///  The text to be displayed must be set in every feature´s attributes 
        /// </summary>
        public TextStyle TextStyle
        {
            set { _textStyle = value; }
            get { return _textStyle; }
        }

        /// <summary>
        /// Returns Filepath for Shapefiles, null otherwise
        /// </summary>
        public string FilePath
        {
            get
            {
                if(_vectorFileReader != null)
                return _vectorFileReader.FilePath;
                else
                    return null;
            }
        }

        /// <summary>
        /// Returns VectorFileReader with which this VectorLayer linked, null otherwise
        /// </summary>
        public VectorFileReader VectorFileReader
        {
            get
            {
                return _vectorFileReader;
            }
        }
        /// <summary>
        /// Set an attribute whose values are drawn as labels
        /// </summary>
        /// <param name="captionColumn">attribute's name</param>
        public void SetCaptionColumn(string captionColumn)
        {
            _captionColumn = captionColumn;
        }
        /// <summary>
        /// Gets or sets whether the layer is editable
        /// </summary>
        public bool Editable { get; set; }

        private string _rotationAngleColumn = String.Empty;
        /// <summary>
        /// Set an attribute that defines the rotation angle to apply to assign labels
        /// </summary>
        public string RotationAngleColumn
        {
            get { return _rotationAngleColumn; }
            set { _rotationAngleColumn = value; }
        }
        /// <summary>
        /// Default pen (Cyan color, width2, MiterLimit1)
        /// </summary>
        public static Pen DefaultPen
        {
            get 
            { 
                // Each get builds a new Pen. The caller owns it and the instances are not shared.
                Pen pen = new Pen(Color.Cyan, 2);
                pen.MiterLimit = 1;
                return pen;
            }
        }

        /// <summary>
        /// Default brush
        /// </summary>
        public static Brush DefaultBrush
        {
            // Each get builds a new SolidBrush. An alpha of 50 out of 255 makes the fill mostly
            // transparent.
            get { return new SolidBrush(Color.FromArgb(50, Color.Cyan)); }
        }

        /// <summary>
        /// Default symbol for featur
        /// </summary>
        public static Symbol DefaultSymbol
        {
            get
            {
                List<Pen> pens = new List<Pen>();
                pens.Add(DefaultPen);
                List<Brush> brushes = new List<Brush>();
                brushes.Add(DefaultBrush);

                // Each get builds a new symbol with its own default pen and brush.
                return new SimpleSymbol(SymbolIconType.Circle, new Size(14, 14), pens, brushes);
            }
        }

        /// <summary>
        /// Adds a feature to the layer.
        /// </summary>
        /// <param name="feature">The feature to be added to the layer.</param>
        public void AddFeature(Feature feature)
        {
            lock (_semaphore)
            {
                _features.Add(feature);
                // The tree stores the bounds as they are at the time of adding. After a geometry
                // changes, Invalidate rebuilds the tree.
                _featuresTree.Add(feature, feature.Bounds);

                // When a discrete image is active, a new feature is transformed and cached right
                // away. It then appears in the next paint without waiting for the view to change.
                if (_discreteImageInfo != null)
                {
                    Bounds discreteImageBounds = _discreteImageInfo.Bounds;
                    if (feature.Geometry.IsPartiallyInside(discreteImageBounds))
                    {
                        feature.Geometry.TransformToDiscreteImage(_discreteImageInfo, _precise);
                        _featuresInsideDiscreteImage.Add(feature);
                    }
                }
            }
        }

        /// <summary>
        /// Kept for compatibility; does nothing.
        /// </summary>
        public void UpdateBounds()
        {
        }

        /// <summary>
        /// Forces a new transformation of all the features.
        /// </summary>
        public override void Invalidate()
        {
            List<Feature> features;

            lock (_semaphore)
            {
                // The snapshot is needed because AddFeature appends to _features. Re-adding from a
                // copy into a fresh list rebuilds the tree with current bounds and re-runs the
                // discrete-image transformation for each feature.
                features = new List<Feature>(_features);
                _features = new List<Feature>();
                _featuresTree.Clear();

                if (_featuresInsideDiscreteImage != null)
                    _featuresInsideDiscreteImage.Clear();

                foreach (Feature feature in features)
                    AddFeature(feature);
            }
        }

        /// <summary>
        /// Deletes a feature by index from the layer.
        /// </summary>
        /// <param name="index">The index</param>
        public void DeleteFeature(int index)
        {
            lock (_semaphore)
            {
                // An out-of-range index is ignored silently.
                if (index >= 0 && index < _features.Count)
                {
                    DeleteFeature(_features[index]);
                }
            }
        }

        /// <summary>
        /// Deletes the specified feature from the layer.
        /// </summary>
        /// <param name="f">The feature to be deleted.</param>
        public void DeleteFeature(Feature f)
        {
            // Null is ignored. Removing a feature that is not in the layer has no effect on the
            // list.
            if (f == null)
                return;

            lock (_semaphore)
            {
                _features.Remove(f);
                _featuresTree.Delete(f);
                if (_featuresInsideDiscreteImage != null)
                    _featuresInsideDiscreteImage.Remove(f);
            }
        }

        /// <summary>
        /// Deletes the specified features from the layer.
        /// </summary>
        /// <param name="features">The features to be deleted.</param>
        public void DeleteFeatures(List<Feature> features)
        {
            if (features == null)
                return;

            foreach (Feature f in features)
            {
                if (f != null)
                {
                    // The lock is taken per feature, so other threads may run between individual
                    // removals.
                    lock (_semaphore)
                    {
                        _features.Remove(f);
                        _featuresTree.Delete(f);
                        if (_featuresInsideDiscreteImage != null)
                            _featuresInsideDiscreteImage.Remove(f);
                    }
                }
            }
        }

        /// <summary>
        /// Delete not editable feature
        /// </summary>
        public void DeleteNonEditableFeatures()
        {
            try
            {
                List<Feature> notEditableFeature;

                lock (_semaphore)
                {
                    notEditableFeature = new List<Feature>();

                    foreach (Feature f in _features)
                    {
                        // Any value other than String.Empty counts as non-editable. Matches are
                        // collected first and removed afterwards, so _features is not changed
                        // while it is being enumerated.
                        if (f.Attributes.GetAttribute("NonEditable") != String.Empty)
                        {
                            notEditableFeature.Add(f);
                        }
                    }

                    DeleteFeatures(notEditableFeature);
                }
            }
            catch (Exception ex)
            {
                // Errors are logged and swallowed. A failure part-way leaves the features removed
                // so far deleted.
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, ex.ToString());
            }
        }
        /// <summary>
        /// Deletes all features from the layer.
        /// </summary>
        public void DeleteAllFeatures()
        {
            lock (_semaphore)
            {
                // A new list replaces the old one rather than clearing it. References obtained
                // earlier from Collection keep the old contents.
                _features = new List<Feature>();
                _featuresTree.Clear();
                if (_featuresInsideDiscreteImage != null)
                    _featuresInsideDiscreteImage.Clear();
            }
        }

        /// <summary>
        /// The total number of features in the layer.
        /// </summary>
        public int FeatureCount
        {
            get { return _features.Count; }
        }

        /// <summary>
        /// A very simple accessor for a selected feature.
        /// </summary>
        /// <param name="N">The index to the feature.</param>
        /// <returns>A <see cref="Feature"/></returns>
        public virtual Feature Feature(int N)
        {
            return _features[N];
        }

        /// <summary>
        /// Index for easy accesing of the features in the layer.
        /// </summary>
        public virtual Feature this[int index]
        {
            get { return _features[index]; }
        }

        /// <summary>
        /// A list of all features in the layer.
        /// </summary>
        public virtual List<Feature> Collection
        {
            // This returns the live list, not a copy. DeleteAllFeatures and Invalidate replace it,
            // so a stored reference goes stale after either call.
            get { return _features; }
        }

        /// <summary>
        /// Returns true if the layer contains no features.
        /// </summary>
        public override bool IsEmpty
        {
            get { return _features.Count <= 0; }
        }

        private void DrawItem(DrawingContext dc, VectorLayerDrawing drawing, Feature feature)
        {
            // A feature's own AdvancedPens replace both the line pens and the polygon pens. Null
            // or an empty list falls back to the layer defaults. Symbols and TextStyle fall back
            // only on null, so an empty Symbols list on a feature is passed on as is.
            drawing.DrawGeometry(dc, feature.Geometry, feature.AdvancedBrushes == null || feature.AdvancedBrushes.Count == 0 ? _advancedBrushes : feature.AdvancedBrushes, feature.AdvancedPens == null || feature.AdvancedPens.Count == 0 ? _advancedLinePens : feature.AdvancedPens, feature.AdvancedPens == null || feature.AdvancedPens.Count == 0 ? _advancedPolygonPens : feature.AdvancedPens, feature.Symbols == null ? _symbols : feature.Symbols, feature.TextStyle == null ? _textStyle : feature.TextStyle);
        }

        private void DrawLabel(DrawingContext dc, VectorLayerDrawing drawing, Feature feature)
        {
            string label = null;
            // Labels are drawn only after SetCaptionColumn has been called with a non-null name.
            if (_captionColumn != null)
            {
                label = feature.Attributes.GetCachedParameter(_captionColumn);
                float rotationAngle = 0.0f;
                // The rotation stays 0 when no rotation column is set. float.TryParse also yields
                // 0 when parsing fails, and it parses with the current culture.
                if (_rotationAngleColumn != String.Empty)
                    float.TryParse(feature.Attributes.GetCachedParameter(_rotationAngleColumn), out rotationAngle);
                // Null or empty captions are skipped, so features without the attribute draw no
                // label.
                if(label != null && label.Length > 0)
                    drawing.DrawText(dc, label, feature.TextStyle == null ? _textStyle : feature.TextStyle, feature.Geometry.Centroid, rotationAngle);
            }
        }

        private void UpdateFeaturesInsideDiscreteImage(MapMode mapMode)
        {
            // Outside interactive view the pixel cache is dropped, and the next switch back to
            // interactive rebuilds it in full.
            if (mapMode.View != MapMode.ViewType.View_Interactive)
            {
                if (_discreteImageInfo != null)
                {
                    lock (_semaphore)
                    {
                        _discreteImageInfo = null;
                        _featuresInsideDiscreteImage = null;
                    }
                }
            }
            else
            {
                // This is a reference comparison. A new DiscreteImageInfo instance rebuilds the
                // cache and re-transforms every feature. The same instance reuses the pixel data
                // already stored in each Geometry, so changing fields on an existing instance does
                // not trigger a rebuild.
                if (_discreteImageInfo != mapMode.DiscreteImageInfo)
                {
                    lock (_semaphore)
                    {
                        // _discreteImageInfo and _featuresInsideDiscreteImage are always set or
                        // cleared together under the lock. AddFeature therefore relies on the list
                        // being non-null whenever the info is non-null.
                        _discreteImageInfo = mapMode.DiscreteImageInfo;
                        _featuresInsideDiscreteImage = new List<Feature>();

                        Bounds discreteImageBounds = _discreteImageInfo.Bounds;
                        foreach (Feature feature in _features)
                        {
                            if (feature.Geometry.IsPartiallyInside(discreteImageBounds))
                            {
                                feature.Geometry.TransformToDiscreteImage(_discreteImageInfo, _precise);
                                _featuresInsideDiscreteImage.Add(feature);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Draw all features
        /// </summary>
        /// <param name="mapMode">metrics</param>
        protected override void PaintLayer(DrawingContext dc, MapMode mapMode, bool synchro)
        {
            // Update transformed pixel data before drawing
            UpdateFeaturesInsideDiscreteImage(mapMode);

            VectorLayerDrawing drawing = new VectorLayerDrawing(mapMode);

            lock (_semaphore)
            {
                // A null ScaledExtent selects the pixel-space path through the cached
                // discrete-image list. Otherwise the R-tree returns only the features whose bounds
                // meet the extent.
                if (mapMode.ScaledExtent == null)
                {
                    foreach (Feature feature in _featuresInsideDiscreteImage)
                        DrawItem(dc, drawing, feature);
                }
                else
                {
                    foreach (Feature feature in _featuresTree.InvokeForAllVisible(mapMode.ScaledExtent))
                        DrawItem(dc, drawing, feature);
                }
            }
        }

        /// <summary>
        /// Draws labels only
        /// </summary>
        /// <param name="dc"></param>
        /// <param name="mapMode"></param>
        /// <param name="synchro"></param>
        protected override void PaintLayerLabels(DrawingContext dc, MapMode mapMode, bool synchro)
        {
            // Update transformed pixel data before drawing
            UpdateFeaturesInsideDiscreteImage(mapMode);

            VectorLayerDrawing drawing = new VectorLayerDrawing(mapMode);
            lock (_semaphore)
            {
                if (mapMode.ScaledExtent == null)
                {
                    foreach (Feature feature in _featuresInsideDiscreteImage)
                        DrawLabel(dc, drawing, feature); 
                }
                else
                {
                    foreach (Feature feature in _featuresTree.InvokeForAllVisible(mapMode.ScaledExtent))
                        DrawLabel(dc, drawing, feature);
                }
            }
        }

        /// <summary>
        /// Returns layer bounds
        /// </summary>
        public override Bounds ServiceBounds
        {
            get
            {
                // Bounds come from the R-tree, so they cover all features, not only those
                // currently visible.
                return _featuresTree.GetBounds();
            }
        }

        /// <summary>
        /// Enumerates the features of the layer
        /// </summary>
        /// <returns>Features</returns>
        public virtual IEnumerator<Feature> GetEnumerator()
        {
            foreach (Feature feature in Collection)
                yield return feature;
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            foreach (Feature feature in Collection)
                yield return feature;
        }

        #region Cloneable Member
         /// <summary>
        /// Clone method
        /// </summary>
        public override object Clone()
        {
            // The clone carries only the map and the precision flag. It has no features, styles,
            // caption settings or reader.
            return new VectorLayer(_map, _precise);
        }                
        #endregion

        #region IDisposable Member
        /// <summary>
        /// Disposes all kind of unmanagedresources used by this object.
        /// </summary>
        public void Dispose()
        {
        }
        #endregion
        #region Selections
        /// <summary>
        /// decides, what grographycs are selected by given map coordinates
        /// </summary>
        /// <param name="mapMode">metric</param>
        /// <param name="x">mouse position X</param>
        /// <param name="y">mouse position Y</param>
        /// <returns>features which user selected</returns>
        public List<Feature> SelectGeometries(MapMode mapMode, int x, int y)
        {
            List<Feature> features = new List<Feature>();

            // A disabled layer reports no hits and returns an empty list rather than null.
            if (Enabled)
            {
                // The extent decides between the R-tree query and the pixel-space scan, as in
                // PaintLayer.
                Bounds discreteScaledExtent = mapMode.ScaledExtent;
                lock (_semaphore)
                {
                    // The cache is refreshed inside the outer lock so the hit-test sees the same
                    // feature set that was transformed for this mapMode.
                    UpdateFeaturesInsideDiscreteImage(mapMode);

                    if (discreteScaledExtent == null)
                    {
                        foreach (Feature feature in _featuresInsideDiscreteImage)
                        {
                            if (feature.ConstainsPoint(mapMode, x, y))
                                features.Add(feature);
                        }
                    }

                    else    // this is faster
                    {
                        foreach (Feature feature in _featuresTree.InvokeForAllVisible(discreteScaledExtent))
                        {
                            if (feature.ConstainsPoint(mapMode, x, y))
                                features.Add(feature);
                        }
                    }
                }
            }
            return features;
        }
        /// <summary>
        /// events fires when user MB-double-clicked
        /// </summary>
        void VectorFileReader_OnMapDoubleClick(object sender, MapMouseEventArgs e)
        {
            // The hit-test runs only when someone is subscribed, and the event fires only for at
            // least one hit.
            if (GeometrySelectedEvent != null)
            {
                List<Feature> features = SelectGeometries(_map.MapMode, e.X, e.Y);
                if (features.Count > 0)
                    GeometrySelectedEvent(this, new GeometrySelectedArgs(this, features));
            }
        }

        #endregion
    }
    #endregion
}
