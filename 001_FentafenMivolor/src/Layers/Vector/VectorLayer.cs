/*
 * Keeps an in-memory list of features, a subset of them that passed the current discrete-image
 * filter, and default styling, and draws that subset onto a bitmap when asked. Adding or removing
 * a feature updates the combined layer bounds. Setting or resetting the filter rebuilds the subset
 * through FilterFeature, which can transform each geometry in place into image coordinates.
 * GetBitmap walks the subset under a lock and sends each geometry through DrawGeometry to the
 * point, line, polygon or text drawing code. Every label goes through DrawText, which skips a
 * label that overlaps one already drawn in the same pass. Initialize hooks map double-clicks so
 * they run SelectGeometries and raise GeometrySelectedEvent, and Uninitialize unhooks them.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;
using Fentafen.Mivolor.Controls;
using Fentafen.Mivolor.Geometries;
using Point = System.Drawing.Point;

namespace Fentafen.Mivolor.Layers.Vector
{
	public class VectorLayer : VolatileLayer, IEnumerable<Feature>, IEnumerable, IDisposable
	{
		/// <summary>
		/// All features in insertion order; the index-based members Feature, this[] and
		/// DeleteFeature(int) refer to positions in this list, not in the filtered subset.
		/// </summary>
		private List<Feature> _features = new List<Feature>();
		/// <summary>
		/// Features that passed the current filter; only these are drawn and hit-tested. The list
		/// object also serves as the lock that guards both lists.
		/// </summary>
		private List<Feature> _featuresInsideMap = new List<Feature>();
		/// <summary>
		/// Fallback style lists, used for any feature whose own list is null. Every non-null entry
		/// is drawn in turn, so several pens produce layered outlines.
		/// </summary>
		private List<Pen> _linePens = new List<Pen>();
		private List<Pen> _polygonPens = new List<Pen>();
		private List<Brush> _brushes = new List<Brush>();
		private List<Symbol> _symbols = new List<Symbol>();
		private TextStyle _textStyle = new TextStyle();
		/// <summary>
		/// Union of all feature bounds; stays null while no feature has bounds.
		/// </summary>
		private Bounds _layerBounds;
		/// <summary>
		/// Current filter; null means every feature with a geometry goes into the drawn subset
		/// untransformed.
		/// </summary>
		private DiscreteImageInfo _discreteImageInfo;
		private string _captionColumn;
		private readonly bool _precise;
		/// <summary>
		/// Label rectangles already placed during the current GetBitmap pass; GetBitmap replaces
		/// the list at the start of each pass.
		/// </summary>
		private List<RectangleF> _RectangleTextsForCollisions = new List<RectangleF>();
		/// <summary>
		/// Empty means labels are not rotated; otherwise it names the attribute whose value is
		/// parsed as an angle in degrees.
		/// </summary>
		private string _rotationAngleColumn = string.Empty;
		public event GeometrySelectedHandler GeometrySelectedEvent;
		/// <summary>
		/// Incremented once per GetBitmap call.
		/// </summary>
		public int counter;
		
		/// <summary>
		/// Each style list starts with one default entry, so a layer built without styling still
		/// draws visibly.
		/// </summary>
		public VectorLayer(Map map, bool precise) : base(map)
		{
			_precise = precise;
			_linePens.Add(DefaultPen);
			_polygonPens.Add(DefaultPen);
			_brushes.Add(DefaultBrush);
			_symbols.Add(DefaultSymbol);
			ApplyAntialiasing = true;
		}

		~VectorLayer()
		{
		}

		/// <summary>
		/// A null argument keeps the single-entry default from the other constructor. A non-null
		/// list is stored by reference, so later changes the caller makes to it affect drawing.
		/// </summary>
		public VectorLayer(string layername, Map map, List<Pen> linePens, List<Pen> polygonPens, List<Brush> brushes, List<Symbol> symbols, TextStyle textStyle, bool precise)
			: this(map, precise)
		{
			if (linePens != null) _linePens = linePens;
			if (polygonPens != null) _polygonPens = polygonPens;
			if (brushes != null) _brushes = brushes;
			if (symbols != null) _symbols = symbols;
			if (textStyle != null) _textStyle = textStyle;
		}

		/// <summary>
		/// Pair with Uninitialize so the handler stops receiving double-clicks once the layer is
		/// taken off the map.
		/// </summary>
		public override void Initialize()
		{
			Map.MapDoubleClick += VectorFileReader_OnMapDoubleClick;
		}

		public override void Uninitialize()
		{
			Map.MapDoubleClick -= VectorFileReader_OnMapDoubleClick;
		}

		public List<Pen> LinePens
		{
			get { return _linePens; }
			set { _linePens = value; }
		}

		public List<Pen> PolygonPens
		{
			get { return _polygonPens; }
			set { _polygonPens = value; }
		}

		public List<Brush> Brushes
		{
			get { return _brushes; }
			set { _brushes = value; }
		}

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
        /// Attribute whose cached value becomes the label of non-text geometries; null turns those
        /// labels off.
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

		public override bool IsScaled
		{
			get { return true; }
		}

        /// <summary>
        /// Each read builds a new pen, so every caller gets its own instance.
        /// </summary>
        public static Pen DefaultPen
		{
			get { return new Pen(Color.Cyan, 2) { MiterLimit = 1 }; }
        }

        public static Brush DefaultBrush
		{
			get { return new SolidBrush(Color.FromArgb(50, Color.Cyan)); }
        }

        /// <summary>
        /// A 14x14 circle built from a fresh default pen and brush.
        /// </summary>
        public static Symbol DefaultSymbol
		{
			get
			{
				List<Pen> pens = new List<Pen>();
				pens.Add(DefaultPen);

				List<Brush> brushs = new List<Brush>();
				brushs.Add(DefaultBrush);

				return new SimpleSymbol(SymbolIconType.Circle, new Size(14, 14), pens, brushs);
			}
        }

		/// <summary>
		/// The new feature is filtered at once against the current filter, so it can show without
		/// SetFeaturesFilter being called again. Bounds grow incrementally, and a feature with null
		/// bounds leaves them unchanged.
		/// </summary>
		public void AddFeature(Feature feature)
		{
			lock (_featuresInsideMap)
			{
				_features.Add(feature);
			}

			FilterFeature(feature);

			Bounds featureBounds = feature.Bounds;
			if (featureBounds != null)
			{
				if (_layerBounds == null)
				{
					_layerBounds = new Bounds(featureBounds);
				}
				else
				{
					_layerBounds.Expand(featureBounds);
				}
			}
		}

		/// <summary>
		/// Recomputes from every feature, including filtered-out ones. The delete methods need this
		/// because a union cannot be shrunk incrementally.
		/// </summary>
		public void UpdateBounds()
		{
			_layerBounds = null;
			foreach (Feature feature in _features)
			{
				Bounds featureBounds = feature.Bounds;
				if (featureBounds != null)
				{
					if (_layerBounds == null)
					{
						_layerBounds = new Bounds(featureBounds);
					}
					else
					{
						_layerBounds.Expand(featureBounds);
					}
				}
			}
		}

		/// <summary>
		/// An out-of-range index is ignored. The feature is removed from the subset while it can
		/// still be found by index. Redraw is called only when the layer has just become empty.
		/// </summary>
		public void DeleteFeature(int index)
		{
			bool redraw = false;
			lock (_featuresInsideMap)
			{
				if (index >= 0 && index < _features.Count)
				{
					int index2 = _featuresInsideMap.IndexOf(_features[index]);
					if (index2 != -1) _featuresInsideMap.RemoveAt(index2);
					_features.RemoveAt(index);
					UpdateBounds();
					
                    redraw = (_features.Count == 0);
				}
			}
			if ( redraw) Redraw();
		}

		/// <summary>
		/// A feature that is not present leaves both lists unchanged, but the bounds are still
		/// recomputed.
		/// </summary>
		public void DeleteFeature(Feature feature)
		{
			bool redraw = false;
			lock (_featuresInsideMap)
			{
				_features.Remove(feature);
				_featuresInsideMap.Remove(feature);
				UpdateBounds();

                redraw = (_features.Count == 0);
			}
			if (redraw) Redraw();
		}
        
        /// <summary>
        /// A feature counts as non-editable when its NonEditable attribute is anything other than
        /// an empty string. Matches are collected first, because removing from _features while
        /// iterating it would throw. Exceptions are logged, not rethrown.
        /// </summary>
        public void DeleteNonEditableFeatures()
        {
            try
            {
                bool redraw = false;
                lock (_featuresInsideMap)
                {
                    List<Feature> features = new List<Feature>();

                    foreach (Feature feature in _features)
                    {
                        if (feature.Attributes.GetAttribute("NonEditable") != string.Empty)
                        {
                            features.Add(feature);                           
                        }
                    }

                    foreach (Feature feature in features)
                    {
                        _features.Remove(feature);
                        _featuresInsideMap.Remove(feature);                        
                    }

                    UpdateBounds();

                    redraw = (_features.Count == 0);
                }
                if (redraw) Redraw();
            }
            catch (System.Exception ex)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, ex.ToString());
            }
        }

		/// <summary>
		/// Replaces the full list with a new instance, so a list obtained earlier from Collection
		/// keeps its old contents. UpdateBounds then leaves the bounds null, and a redraw always
		/// follows.
		/// </summary>
		public void DeleteAllFeatures()
		{
			lock (_featuresInsideMap)
			{
				_features = new List<Feature>();
				_featuresInsideMap.Clear();
			}
			UpdateBounds();
			Redraw();
		}

		/// <summary>
		/// Plain casts. The int versions truncate toward zero, so 12.7 becomes 12 and -3.9 becomes
		/// -3.
		/// </summary>
		public PointF XYToPointF(XY xy)
		{
			return new PointF((float)xy.X, (float)xy.Y);
		}
		
		public Point XYToPoint(XY xy)
		{
			return new Point((int)xy.X, (int)xy.Y);
		}

		public PointF[] XYToPointF(XY[] xys)
		{
			PointF[] points = new PointF[xys.Length];
			for (int i = 0; i < xys.Length; i++)
			{
				points[i] = new PointF((float)xys[i].X, (float)xys[i].Y);
			}
			return points;
		}

		public Point[] XYToPoint(XY[] xys)
		{
			Point[] points = new Point[xys.Length];
			for (int i = 0; i < xys.Length; i++)
			{
				points[i] = new Point((int)xys[i].X, (int)xys[i].Y);
			}
			return points;
		}

		public int FeatureCount
		{
			get { return _features.Count; }
		}

		/// <summary>
		/// Reads the full list; an index outside 0..FeatureCount-1 throws
		/// ArgumentOutOfRangeException.
		/// </summary>
		public virtual Feature Feature(int N)
		{
			return _features[N];
		}

		public virtual Feature this[int index]
		{
			get { return _features[index]; }
		}

		/// <summary>
		/// Returns the live list. Adding or removing through it skips the bounds update and
		/// filtering that AddFeature and the delete methods perform.
		/// </summary>
		public virtual List<Feature> Collection
		{
			get { return _features; }
        }

		/// <summary>
		/// Clears the filter and rebuilds the subset, so every feature with a geometry is drawn
		/// again.
		/// </summary>
		public void ResetFeaturesFilter()
        {
			_discreteImageInfo = null;
			lock (_featuresInsideMap)
			{
				_featuresInsideMap.Clear();
				foreach (Feature feature in _features)
				{
					FilterFeature(feature);
				}
			}
		}

		/// <summary>
		/// Empties the drawn subset but leaves the filter in place. Later AddFeature calls, or a
		/// call to ResetFeaturesFilter or SetFeaturesFilter, fill it again.
		/// </summary>
		public void FilterAllFeatures()
        {
            lock (_featuresInsideMap)
            {
                _featuresInsideMap.Clear();            
            }
        }

		/// <summary>
		/// Stores the filter first, because FilterFeature reads it. Each feature that partly
		/// overlaps the image bounds has its geometry transformed in place and is added to the
		/// subset.
		/// </summary>
		public void SetFeaturesFilter(DiscreteImageInfo discreteImageInfo)
		{
			_discreteImageInfo = discreteImageInfo;
			lock (_featuresInsideMap)
			{
				_featuresInsideMap.Clear();
				foreach (Feature feature in _features)
				{
					FilterFeature(feature);
				}
			}
		}

		/// <summary>
		/// A feature without a geometry never enters the subset. Callers already hold this lock; C#
		/// locks are re-entrant on the same thread, so the nested lock does not deadlock.
		/// </summary>
		private void FilterFeature(Feature feature)
		{
			if (feature.Geometry == null) return;
			if (_discreteImageInfo == null)
			{
				lock (_featuresInsideMap)
				{
					_featuresInsideMap.Add(feature);
				}
				return;
			}

			Bounds discreteImageBounds = _discreteImageInfo.Bounds;
			// A feature entirely outside the image bounds is neither transformed nor added.
			if (!feature.Geometry.IsPartiallyInside(discreteImageBounds)) return;

			lock (_featuresInsideMap)
			{
				feature.Geometry.TransformToDiscreteImage(_discreteImageInfo, _precise);
				_featuresInsideMap.Add(feature);
			}
		}

		protected override Color BaseColor
		{
			get { return Color.Transparent; }
		}

		/// <summary>
		/// Counts the full list, so a layer whose features are all filtered out still reports that
		/// it is not empty.
		/// </summary>
		public override bool IsEmpty
		{
			get { return _features.Count <= 0; }
		}

		/// <summary>
		/// Draws onto a bitmap 512 pixels narrower and shorter than BufferBitmap; for example, a
		/// 1536x1280 buffer gives 1024x768. The BufferBitmap lock is taken first, then the feature
		/// lock. Features with null bounds are skipped, and a null screenExtent draws every feature
		/// in the subset.
		/// </summary>
		protected override VolatileBitmap GetBitmap(Bounds screenExtent, Size screenSize)
        {
            // A fresh collision list per pass, so labels from the previous render do not block
            // this one.
            _RectangleTextsForCollisions = new List<RectangleF>();
            this.counter++;
			lock (BufferBitmap)
			{
				VolatileBitmap volatileBitmap = new VolatileBitmap();
				Bitmap bitmap = new Bitmap(BufferBitmap.Width-512, BufferBitmap.Height-512);
				Graphics g = Graphics.FromImage(bitmap);
                
                g.Clear(BaseColor);
				
				lock (_featuresInsideMap)
				{
					foreach (Feature feature in _featuresInsideMap)
					{
						if (feature != null && feature.Geometry != null && feature.Geometry.Bounds != null)
						{
							if (screenExtent == null || feature.Geometry.Bounds.Intersects(screenExtent))
							{
								string text = null;
								if (_captionColumn != null)
								{
									text = feature.Attributes.GetCachedParameter(_captionColumn);
								}
								float rotationAngle = 0;
								if (_rotationAngleColumn != string.Empty)
								{
									// If parsing fails, TryParse sets the angle to 0 and the label
									// is not rotated. Parsing uses the current culture.
									float.TryParse(feature.Attributes.GetCachedParameter(_rotationAngleColumn), out rotationAngle);
								}
								// A feature's own Pens list replaces both the line pens and the
								// polygon pens.
								DrawGeometry(g, feature.Geometry, text, rotationAngle, feature.Brushes == null ? _brushes : feature.Brushes, feature.Pens == null ? _linePens : feature.Pens, feature.Pens == null ? _polygonPens : feature.Pens, feature.Symbols == null ? _symbols : feature.Symbols, feature.TextStyle == null ? _textStyle : feature.TextStyle);
							}
						}
					}
				}
				
				g.Dispose();

				Rectangle rectangle = new Rectangle(0, 0, bitmap.Width, bitmap.Height);
				// ImageExtent is built by passing the bitmap's top-left and bottom-right corners
				// through TransformFromScreenToPixelPoint.
				Fentafen.Mivolor.Geometries.Point p1 = Map.TransformFromScreenToPixelPoint(rectangle.Location);
				Fentafen.Mivolor.Geometries.Point p2 = Map.TransformFromScreenToPixelPoint(new Point(rectangle.Right, rectangle.Bottom));
				Bounds bitmapExtent = new Bounds(p1.X, p1.Y, p2.X, p2.Y);
				volatileBitmap.Image = bitmap;
				volatileBitmap.DestinationRectangle = rectangle;
				volatileBitmap.ImageExtent = bitmapExtent;
				return volatileBitmap;
			}			
		}

		public override void Invalidate()
		{
		}

		public override Bounds ServiceBounds
		{
			get { return _layerBounds; }
		}
		
		/// <summary>
		/// Enumerates the full list, not the subset. Changing the list during enumeration throws
		/// InvalidOperationException.
		/// </summary>
		public virtual IEnumerator<Feature> GetEnumerator()
		{
			foreach (Feature f in this.Collection) yield return f;
		}
		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
		{
			foreach (Feature f in this.Collection) yield return f;
		}

		public override object Clone()
		{
			return new VectorLayer(Map, _precise);
		}

		public void Dispose()
		{
		}

		/// <summary>
		/// GeographicText is tested first, so it is drawn as text even if it also matches a later
		/// type. Collection members are drawn recursively with the same label, and geometries of
		/// any other type draw nothing.
		/// </summary>
		private void DrawGeometry(Graphics g, IGeometry geometry, string text, float rotationAngle, List<Brush> brushes, List<Pen> linePens, List<Pen> polygonPens, List<Symbol> symbols, TextStyle textstyle)
		{
			if (geometry is GeographicText)
			{
				DrawGeographicText(g, geometry as GeographicText, textstyle);
			}
			else if (geometry is Fentafen.Mivolor.Geometries.Point)
			{
                DrawPoint(g, geometry as Fentafen.Mivolor.Geometries.Point, symbols, text, textstyle, rotationAngle);
            }
			else if (geometry is LineString)
			{
                DrawLineString(g, geometry as LineString, linePens, text, textstyle, rotationAngle);
			}
			else if (geometry is Polygon)
			{
                DrawPolygon(g, geometry as Polygon, brushes, polygonPens, text, textstyle, rotationAngle);
			}
            else if ((geometry as GeometryCollection) != null)
            {
                foreach (Geometry geom in (geometry as GeometryCollection))
                    DrawGeometry(g, geom, text, rotationAngle, brushes, linePens, polygonPens, symbols, textstyle);
            }
		}

		/// <summary>
		/// A line with fewer than two vertices draws nothing. The label goes at the midpoint of the
		/// segment that holds the halfway length; if that yields null, the label goes at the
		/// average of the vertices.
		/// </summary>
		private void DrawLineString(Graphics g, LineString line, List<Pen> pens, string text, TextStyle textStyle, float rotationAngle)
		{
			if (line == null || line.Vertices.Count < 2) return;

			GraphicsPath gP = new GraphicsPath();
			PointF[] pp = XYToPointF(Map.TransformFromPixelPointToScreen(line.Vertices));
			gP.AddLines(pp);

			for (int i = 0; i < pens.Count; i++)
			{
				if (pens[i] == null) continue;
				g.DrawPath(pens[i], gP);
			}

			XY pc = GetPolylineCenter(pp);
			        
            // This happens, for example, when all vertices coincide: the total length is 0, the
            // running sum never exceeds it, and GetPolylineCenter returns null.
            if (pc == null)
            {
                pc = new XY();
                foreach (PointF point in pp)
                {
                    pc.X += point.X;
                    pc.Y += point.Y;
                }

                pc.X /= pp.Length;
                pc.Y /= pp.Length;
            }
            
            DrawText(g, text, pc, rotationAngle, textStyle, TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter);
		}

		/// <summary>
		/// Finds half the total length, then adds up segment lengths until the sum passes that half
		/// and returns that segment's centroid, which is its midpoint. For (0,0),(10,0),(10,30),
		/// half is 20; the sum is 10 after the first segment and 40 after the second, so the result
		/// is (10,15).
		/// </summary>
		private XY GetPolylineCenter(PointF[] vertices)
		{
			double lineLength = (new DotSpatial.Topology.LineString(from v in vertices select new DotSpatial.Topology.Coordinate(v.X, v.Y)).Length)/2;

			double sumLength = 0;
            DotSpatial.Topology.IPoint centre = null;
            for (int i = 0; i < vertices.Length - 1; i++)
            {
                DotSpatial.Topology.LineString partialLine = new DotSpatial.Topology.LineString(new[]
                                                   {
                                                       new DotSpatial.Topology.Coordinate(vertices[i].X, vertices[i].Y),
                                                       new DotSpatial.Topology.Coordinate(vertices[i + 1].X, vertices[i + 1].Y)
                                                   });
                
                sumLength += partialLine.Length;
                if (sumLength > lineLength)
                {
                    centre = partialLine.Centroid;                    
                    break;
                }
            }

            if (centre != null)
                return new XY(centre.X, centre.Y);
            else
                return null;
        }

		/// <summary>
		/// A two-vertex ring is only stroked as a line. Three or more vertices are filled and
		/// stroked, with each interior ring added as an extra figure; under the default alternate
		/// fill mode, holes stay unfilled. The label goes at the plain vertex average of the
		/// exterior ring in screen coordinates.
		/// </summary>
		private void DrawPolygon(Graphics g, Fentafen.Mivolor.Geometries.Polygon polygon, List<Brush> brushes, List<Pen> pens, string text, TextStyle textStyle, float rotationAngle)
		{
			if (polygon.ExteriorRing == null || polygon.ExteriorRing.Vertices.Count < 2) return;

			GraphicsPath gP = new GraphicsPath();
			PointF[] pp = XYToPointF(Map.TransformFromPixelPointToScreen(polygon.ExteriorRing.Vertices));

			if (polygon.ExteriorRing.Vertices.Count == 2)
			{
				gP.AddLines(pp);
				for (int i = 0; i < pens.Count; i++)
				{
					if (pens[i] == null) continue;
					g.DrawPath(pens[i], gP);
				}
			}
			else if (polygon.ExteriorRing.Vertices.Count > 2)
			{
				gP.AddPolygon(pp);
				for (int i = 0; i < polygon.InteriorRings.Count; i++)
				{
					gP.AddPolygon(XYToPointF(Map.TransformFromPixelPointToScreen(polygon.InteriorRings[i].Vertices)));
				}

				for (int i = 0; i < brushes.Count; i++)
				{
					if (brushes[i] == null)
						continue;

					// Reference comparison, so only the shared Brushes.Transparent instance is
					// skipped.
					if (brushes[i] == System.Drawing.Brushes.Transparent)
						continue;

					g.FillPath(brushes[i], gP);
				}
				for (int i = 0; i < pens.Count; i++)
				{
					if (pens[i] == null) continue;
					g.DrawPath(pens[i], gP);
				}
			}

			XY centroid = null;

			if (centroid == null)
				centroid = GetCentroidOfPolygon(pp);
			
			DrawText(g, text, centroid, rotationAngle, textStyle, TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter);
		}

		/// <summary>
		/// Up to three points returns their average. Otherwise a line running horizontally from
		/// Left to Right at mid-height of the bounds is intersected with the exterior edges. With
		/// fewer than two hits the vertex average is used; otherwise the hit pair whose midpoint
		/// lies closest to the bounds center wins.
		/// </summary>
		private XY GetPolygonCenter(Fentafen.Mivolor.Geometries.Polygon polygon, PointF[] exteriorPoints)
		{
			switch (exteriorPoints.Length)
			{
				case 0:
					return null;
				case 1:
				case 2:
				case 3:
					return new XY(exteriorPoints.Select(p => p.X).Average(), exteriorPoints.Select(p => p.Y).Average());
			}

			XY center = new XY();
			double distance = double.MaxValue;

			DotSpatial.Topology.GeometryFactory factory = new DotSpatial.Topology.GeometryFactory();
			List<DotSpatial.Topology.IGeometry> intersections = new List<DotSpatial.Topology.IGeometry>();

			XY boundCenter = polygon.Bounds.Center;

			var vertLine = new DotSpatial.Topology.LineString(new DotSpatial.Topology.Coordinate[]
                {
                    new DotSpatial.Topology.Coordinate(polygon.Bounds.Left, (polygon.Bounds.Top+polygon.Bounds.Bottom)/2),
                    new DotSpatial.Topology.Coordinate(polygon.Bounds.Right, (polygon.Bounds.Top+polygon.Bounds.Bottom)/2)
                });

            intersections = GetPolygonIntersectionsWithLine(polygon, vertLine);

			if (intersections.Count < 2)
			{
				center = GetCentroidOfPolygon(exteriorPoints);
			}
			else
			{
				intersections.Sort();

				center.X = boundCenter.X;
				center.Y = boundCenter.Y;

				// The bound is Count/2, not Count. With 4 hits both ii=0 and ii=2 run; with 6 hits
				// only ii=0 and ii=2 run, since 4 > 3.
				for (int ii = 0; ii <= intersections.Count / 2; ii += 2)
				{
					DotSpatial.Topology.Coordinate p = new DotSpatial.Topology.Coordinate((intersections[ii].Coordinate.X + intersections[ii + 1].Coordinate.X) / 2, intersections[ii].Coordinate.Y);
					double curDist = p.Distance(new DotSpatial.Topology.Coordinate(boundCenter.X, boundCenter.Y));
					if (distance > curDist)
					{
						distance = curDist;
						center.X = p.X;
						center.Y = p.Y;
					}
				}

				// The chosen point is then converted to screen coordinates.
				center = Map.TransformFromPixelPointToScreen(new Fentafen.Mivolor.Geometries.Point(center.X, center.Y));
			}
			return center;
		}

		/// <summary>
		/// An arithmetic mean of the vertices, not an area centroid. The square
		/// (0,0),(4,0),(4,4),(0,4) gives (2,2), and a repeated closing vertex is counted twice.
		/// </summary>
		private XY GetCentroidOfPolygon(PointF[] vertices)
		{
			XY centroid = new XY();
			foreach (PointF vertex in vertices)
			{
				centroid.X += vertex.X;
				centroid.Y += vertex.Y;
			}
			centroid.X /= vertices.Length;
			centroid.Y /= vertices.Length;
			return centroid;
		}

		/// <summary>
		/// Tests every edge, including the closing edge from the last vertex back to the first. If
		/// the line passes through a vertex, both edges that meet there report it, so the point
		/// appears twice.
		/// </summary>
		private List<DotSpatial.Topology.IGeometry> GetPolygonIntersectionsWithLine(Fentafen.Mivolor.Geometries.Polygon polygon, DotSpatial.Topology.LineString line)
		{
			var allIntersections = new List<DotSpatial.Topology.IGeometry>();

			for (int i = 0; i < polygon.ExteriorRing.Vertices.Count; i++)
			{
				int prev_i = i;
				int next_i = (i + 1 == polygon.ExteriorRing.Vertices.Count) ? 0 : i + 1;

                var side = new DotSpatial.Topology.LineString(new[]
                {
                    new DotSpatial.Topology.Coordinate(polygon.ExteriorRing.Vertices[prev_i].X, polygon.ExteriorRing.Vertices[prev_i].Y),
                    new DotSpatial.Topology.Coordinate(polygon.ExteriorRing.Vertices[next_i].X, polygon.ExteriorRing.Vertices[next_i].Y)
                });

                DotSpatial.Topology.IGeometry intersections = line.Intersection(side);

				if (!intersections.IsEmpty)
					allIntersections.Add(intersections);
			}

			return allIntersections;
		}

		/// <summary>
		/// Each symbol bitmap is centered on the point. At scale 1 it is drawn at native size;
		/// otherwise the size and offset are both scaled. For example, a 20x20 bitmap at 1.5 draws
		/// 30x30 starting 15 left of and above the point, and an offset of (2,0) moves it 3 to the
		/// right.
		/// </summary>
		private void DrawPoint(Graphics g, Fentafen.Mivolor.Geometries.Point point, List<Symbol> symbols, string text, TextStyle textStyle, float rotationAngle)
		{
			if (point == null) return;

			XY pp = Map.TransformFromPixelPointToScreen(point);

			for (int i = 0; i < symbols.Count; i++)
			{
				if (symbols[i] == null) continue;

				Bitmap bitmap = symbols[i].GetBitmap();
				float scale = symbols[i].Scale;
				Point offset = symbols[i].Offset;

				if (scale == 1)
					g.DrawImage(bitmap, (int)(pp.X - bitmap.Width / 2 + offset.X), (int)(pp.Y - bitmap.Height / 2 + offset.Y));
				else
				{
					float scaleWidth = bitmap.Width * scale;
					float scaleHeight = bitmap.Height * scale;

					g.DrawImage(bitmap, (int)pp.X - (scaleWidth / 2f) + (offset.X * scale), (int)pp.Y - (scaleHeight / 2f) + (offset.Y * scale), scaleWidth, scaleHeight);
				}
			}

            DrawText(g, text, pp, rotationAngle, textStyle, TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter);
		}

		/// <summary>
		/// Uses the geometry's own text and rotation rather than the caption and angle columns.
		/// Nothing is drawn if the text or the style is missing.
		/// </summary>
		private void DrawGeographicText(Graphics g, GeographicText gtext, TextStyle textStyle)
		{
			if (gtext == null || gtext.Text == null || gtext.Text.Length == 0 || textStyle == null || textStyle.Font == null || textStyle.FontColor == null) return;

			XY pp = Map.TransformFromPixelPointToScreen(gtext);
			DrawText(g, gtext.Text, pp, gtext.Rotation, textStyle, TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter);
		}

        /// <summary>
        /// Returns true when the rectangle overlaps any label already placed. Otherwise it records
        /// the rectangle, so the first label in drawing order wins.
        /// </summary>
        private bool TextCollision(RectangleF p_Rectangle)
        {
            bool collision = false; 
            foreach (RectangleF rect in _RectangleTextsForCollisions)
            {
                if (rect.IntersectsWith(p_Rectangle))
                {
                    collision = true; 
                }
            }

            if (!collision)
                _RectangleTextsForCollisions.Add(p_Rectangle); 

            return collision; 
        }

		/// <summary>
		/// Measures the text, then shifts the anchor for centering by DPI/72 times half the
		/// measured size. At 96 DPI, a 60-wide label shifts 40 rather than 30. The collision
		/// rectangle uses the unscaled measured size.
		/// </summary>
		private void DrawText(Graphics g, string text, XY pp, float rotation, TextStyle textStyle, TextFormatFlags formatFlags)
		{
			if (text == null || text.Length == 0 || textStyle == null || textStyle.Font == null || textStyle.FontColor == null) return;

			GraphicsPath gP = new GraphicsPath();
            // XYToPoint truncates to integers before the implicit conversion to PointF.
            PointF p = XYToPoint(pp);
            System.Drawing.SizeF sizeText = g.MeasureString(text, textStyle.Font);
            if ((formatFlags & TextFormatFlags.HorizontalCenter) != 0)
            {
                p.X -= g.DpiX * sizeText.Width / 2 / 72;
            }
            if ((formatFlags & TextFormatFlags.VerticalCenter) != 0)
            {
                p.Y -= g.DpiY * sizeText.Height / 2 / 72;
            }

            RectangleF TextRectangle = new RectangleF(p.X, p.Y, sizeText.Width, sizeText.Height);

            if (!TextCollision(TextRectangle))
            {                
                // NaN is treated as no rotation. The origin is moved to the center of the label
                // rectangle and rotated by the angle in degrees. The string is then added at an x
                // offset of minus half its width, and ResetTransform afterwards clears every
                // transform on g.
                if (rotation != 0 && !float.IsNaN(rotation))
                {
                    g.TranslateTransform(p.X + sizeText.Width / 2, p.Y + sizeText.Height / 2);
                    g.RotateTransform(rotation);

                    gP.AddString(text, textStyle.Font.FontFamily, (int)textStyle.Font.Style, textStyle.Font.Size, new PointF(-(sizeText.Width / 2), 0f), null);

                    // The halo is stroked before the fill, so the glyph interiors are painted on
                    // top of it.
                    if (textStyle.HaloPen != null)
                        g.DrawPath(textStyle.HaloPen, gP);

                    g.FillPath(new SolidBrush(textStyle.FontColor), gP);

                    g.ResetTransform();
                }
                else
                {
                    gP.AddString(text, textStyle.Font.FontFamily, (int)textStyle.Font.Style, textStyle.Font.Size, p, null);

                    if (textStyle.HaloPen != null)
                        g.DrawPath(textStyle.HaloPen, gP);

                    g.FillPath(new SolidBrush(textStyle.FontColor), gP);
                }
            }
        }

		/// <summary>
		/// Returns an empty list when the layer is disabled. Only features in the filtered subset
		/// whose bounds intersect the map's ScaledExtent are tested, and every hit is returned, not
		/// just the first.
		/// </summary>
		public List<Feature> SelectGeometries(int x, int y)
		{
			List<Feature> selectedList = new List<Feature>();
			if (Enabled)
			{
				Bounds bounds = Map.ScaledExtent;
				lock (_featuresInsideMap)
				{
					foreach (Feature feature in _featuresInsideMap)
					{
						if (feature != null && feature.Geometry != null && feature.Geometry.Bounds != null)
						{
							if (bounds == null || feature.Geometry.Bounds.Intersects(bounds))
							{
								if (feature.ConstainsPoint(Map, x, y))
								{
									selectedList.Add(feature);
								}
							}
						}
					}
				}
			}
			return selectedList;
		}

		/// <summary>
		/// The hit test runs only when someone has subscribed, and the event fires only when at
		/// least one feature was hit.
		/// </summary>
		private void VectorFileReader_OnMapDoubleClick(object sender, MapMouseEventArgs e)
		{
			if (GeometrySelectedEvent != null)
			{
				List<Feature> selectedList = SelectGeometries(e.X, e.Y);
				if (selectedList.Count > 0)
				{
					GeometrySelectedEvent(this, new GeometrySelectedArgs(this, selectedList));
				}
			}
		}
	}
}
