using System;
using System.Collections.Generic;
using Mivolor.Controls.Geometries;

namespace Mivolor.Controls
{
    /// <summary>
    /// Mouse event on the map surface, in control pixels. ChangedButton is the button that was
    /// pressed, released or is held while the mouse moves.
    /// </summary>
    public class MapMouseEventArgs : System.Windows.Forms.MouseEventArgs
    {
        public MapMouseEventArgs(System.Windows.Forms.MouseButtons button, int clicks, int x, int y, int delta)
            : base(button, clicks, x, y, delta)
        {
        }

        /// <summary>
        /// Gets the button of this event; None when no button is involved.
        /// </summary>
        public MouseButton ChangedButton
        {
            get
            {
                if ((Button & System.Windows.Forms.MouseButtons.Left) != 0) return MouseButton.Left;
                if ((Button & System.Windows.Forms.MouseButtons.Right) != 0) return MouseButton.Right;
                if ((Button & System.Windows.Forms.MouseButtons.Middle) != 0) return MouseButton.Middle;
                return MouseButton.None;
            }
        }
    }

    /// <summary>
    /// Arguments of the zoom events: the new zoom level.
    /// </summary>
    public class ZoomEventArgs : EventArgs
    {
        private int _zoom;
        public ZoomEventArgs(int zoom) { this._zoom = zoom; }
        public int Zoom { get { return this._zoom; } }
    }

    /// <summary>
    /// Arguments of the view events: the new view.
    /// </summary>
    public class ViewEventArgs : EventArgs
    {
        private ViewType _view;
        public ViewEventArgs(ViewType view) { this._view = view; }
        public ViewType View { get { return this._view; } }
    }

    /// <summary>
    /// Arguments of the orientation events: the new orientation.
    /// </summary>
    public class OrientationEventArgs : EventArgs
    {
        private OrientationType _orientation;
        public OrientationEventArgs(OrientationType orientation) { this._orientation = orientation; }
        public OrientationType Orientation { get { return this._orientation; } }
    }

    /// <summary>
    /// Arguments of the projection events: the new projection.
    /// </summary>
    public class ProjectionEventArgs : EventArgs
    {
        private ProjectionOsr _projection;
        public ProjectionEventArgs(ProjectionOsr projection) { this._projection = projection; }
        public ProjectionOsr Projection { get { return this._projection; } }
    }

    /// <summary>
    /// Arguments of the layer events: the layer that was added, removed or changed.
    /// </summary>
    public class LayerEventArgs : EventArgs
    {
        private Layer _layer;
        public LayerEventArgs(Layer layer) { this._layer = layer; }
        public Layer Layer { get { return this._layer; } }
    }

    /// <summary>
    /// Arguments of the loading event: true when work started, false when the last task ended.
    /// </summary>
    public class LoadingEventArgs : EventArgs
    {
        private bool _isLoading;
        public LoadingEventArgs(bool isLoading) { this._isLoading = isLoading; }
        public bool IsLoading { get { return this._isLoading; } }
    }

    /// <summary>
    /// Arguments of the busy state event of a BusyStateIndicator.
    /// </summary>
    public class BusyStateEventArgs : EventArgs
    {
        private bool _isBusy;
        public BusyStateEventArgs(bool isBusy) { this._isBusy = isBusy; }
        public bool IsBusy { get { return this._isBusy; } }
    }

    /// <summary>
    /// Asks the map to center on the bounds and zoom so that they fit.
    /// </summary>
    public class CenterOnRectangleEventArgs : EventArgs
    {
        private Bounds _bounds;
        public CenterOnRectangleEventArgs(Bounds bounds) { this._bounds = bounds; }
        public Bounds Bounds { get { return this._bounds; } }
    }

    /// <summary>
    /// Progress of a map tool.
    /// </summary>
    public class ToolStateChangedArgs : EventArgs
    {
        private ToolTypes _toolType;
        private ToolStates _state;
        public ToolStateChangedArgs(ToolTypes toolType, ToolStates state)
        {
            this._toolType = toolType;
            this._state = state;
        }
        public ToolTypes ToolType { get { return this._toolType; } }
        public ToolStates State { get { return this._state; } }
    }

    /// <summary>
    /// A value measured on a map (length, height, bearing...).
    /// </summary>
    public class SingleValueMeasuredEventArgs : EventArgs
    {
        private double _value;
        private Map _map;
        private bool _isMeasurementComplete;
        public SingleValueMeasuredEventArgs(double value, Map map, bool isMeasurementComplete)
        {
            this._value = value;
            this._map = map;
            this._isMeasurementComplete = isMeasurementComplete;
        }
        public double Value { get { return this._value; } }
        public Map Map { get { return this._map; } }
        /// <summary>
        /// False while the measurement is still being drawn.
        /// </summary>
        public bool IsMeasurementComplete { get { return this._isMeasurementComplete; } }
    }

    /// <summary>
    /// A rectangle measured on a map; the value is its measure.
    /// </summary>
    public class SingleRectangleMeasuredEventArgs : SingleValueMeasuredEventArgs
    {
        public SingleRectangleMeasuredEventArgs(double value, Map map, bool isMeasurementComplete)
            : base(value, map, isMeasurementComplete)
        {
        }
    }

    /// <summary>
    /// A point measured on a map.
    /// </summary>
    public class PointMeasuredEventArgs : EventArgs
    {
        private double _x;
        private double _y;
        private Map _map;
        public PointMeasuredEventArgs(double x, double y, Map map)
        {
            this._x = x;
            this._y = y;
            this._map = map;
        }
        public double X { get { return this._x; } }
        public double Y { get { return this._y; } }
        public Map Map { get { return this._map; } }
    }

    /// <summary>
    /// A point picked by the lidar tool.
    /// </summary>
    public class SingleLidarMeasuredEventArgs : PointMeasuredEventArgs
    {
        public SingleLidarMeasuredEventArgs(double x, double y, Map map) : base(x, y, map) { }
    }

    /// <summary>
    /// Arguments for the DrawPolygon events: the feature so far and the point just added.
    /// </summary>
    public class DrawPolygonEventArgs : EventArgs
    {
        private Feature _feature;
        private Point _lastPoint;
        private bool _isFinalPoint;
        public DrawPolygonEventArgs(Feature feature, Point lastPoint, bool isFinalPoint)
        {
            this._feature = feature;
            this._lastPoint = lastPoint;
            this._isFinalPoint = isFinalPoint;
        }
        public Feature Feature { get { return this._feature; } }
        public Point LastPoint { get { return this._lastPoint; } }
        public bool IsFinalPoint { get { return this._isFinalPoint; } set { this._isFinalPoint = value; } }
    }

    /// <summary>
    /// Arguments for the DrawRectangle events, drawn like a polygon.
    /// </summary>
    public class DrawRectangleEventArgs : DrawPolygonEventArgs
    {
        public DrawRectangleEventArgs(Feature feature, Point lastPoint, bool isFinalPoint)
            : base(feature, lastPoint, isFinalPoint)
        {
        }
    }

    /// <summary>
    /// Features selected in a vector layer.
    /// </summary>
    public class GeometrySelectedArgs : EventArgs
    {
        private Layer _layer;
        private List<Feature> _features;
        public GeometrySelectedArgs(Layer layer, List<Feature> features)
        {
            this._layer = layer;
            this._features = features;
        }
        public Layer Layer { get { return this._layer; } }
        public List<Feature> Features { get { return this._features; } }
    }

    /// <summary>
    /// Features selected in a streamed vector layer, by their index in the file.
    /// </summary>
    public class FeatureIDSelectedArgs : EventArgs
    {
        private Layer _layer;
        private List<int> _featureIDs;
        public FeatureIDSelectedArgs(Layer layer, List<int> featureIDs)
        {
            this._layer = layer;
            this._featureIDs = featureIDs;
        }
        public Layer Layer { get { return this._layer; } }
        public List<int> FeatureIDs { get { return this._featureIDs; } }
    }

    /// <summary>
    /// Raised while a vector file is loaded.
    /// </summary>
    public class ShapeLoadingEventArgs : EventArgs
    {
    }

    /// <summary>
    /// Asks for the map to be repainted.
    /// </summary>
    public class RepaintEventArgs : EventArgs
    {
    }

    /// <summary>
    /// The visible extent changed, by a resize or a movement.
    /// </summary>
    public class ExtentEventArgs : EventArgs
    {
        private Bounds _extent;
        private ExtentEventOrigin _origin;
        public ExtentEventArgs(Bounds extent, ExtentEventOrigin origin)
        {
            this._extent = extent;
            this._origin = origin;
        }
        public Bounds Extent { get { return this._extent; } }
        public ExtentEventOrigin Origin { get { return this._origin; } }
    }

    /// <summary>
    /// The grid style changed.
    /// </summary>
    public class GridStyleEventArgs : EventArgs
    {
        private GridStyle _gridStyle;
        public GridStyleEventArgs(GridStyle gridStyle) { this._gridStyle = gridStyle; }
        public GridStyle GridStyle { get { return this._gridStyle; } }
    }

    /// <summary>
    /// An oblique image was loaded or changed.
    /// </summary>
    public class ObliqueEventArgs : EventArgs
    {
        private string _obliqueID;
        public ObliqueEventArgs(string obliqueID) { this._obliqueID = obliqueID; }
        public string ObliqueID { get { return this._obliqueID; } }
    }

    /// <summary>
    /// The bitmap scale of the map changed.
    /// </summary>
    public class ScaleEventArgs : EventArgs
    {
        private float _scale;
        public ScaleEventArgs(float scale) { this._scale = scale; }
        public float Scale { get { return this._scale; } }
    }

}
