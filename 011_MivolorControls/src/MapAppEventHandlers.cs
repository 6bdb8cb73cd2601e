/*
 * Declares the delegate types that the map's events use, each taking the sender and one of the
 * argument classes above, plus the enums those arguments and the map settings carry. Two of the
 * enums, ToolStates and MapBitmapConstructs, are bit flags meant to be combined with bitwise OR
 * and tested with AND; the rest are plain lists of choices.
 */
using System;

namespace Mivolor.Controls
{
    public delegate void BusyStateEventHandler( object sender, BusyStateEventArgs e );
    public delegate void CenterOnRectangleEventHandler( object sender, CenterOnRectangleEventArgs e );
    public delegate void DrawPointEventHandler( object sender, DrawPointEventArgs args );
    public delegate void DrawLineStringEventHandler( object sender, DrawLineStringEventArgs args );
    public delegate void DrawPolygonEventHandler( object sender, DrawPolygonEventArgs args );
    public delegate void DrawRectangleEventHandler( object sender, DrawRectangleEventArgs args );
    public delegate void EditFeatureEventHandler( object sender, EditFeatureEventArgs args );
    public delegate void EditVertexEventHandler( object sender, EditVertexEventArgs args );
    public delegate void ExtentEventHandler( object sender, ExtentEventArgs e );
    public delegate void FeatureIDSelectedHandler( object sender, FeatureIDSelectedArgs e );
    public delegate void GeometrySelectedHandler( object sender, GeometrySelectedArgs e );
    public delegate void GridStyleChangedEventHandler( object sender, GridStyleEventArgs e );
    /// <summary>
    /// These two carry no data beyond the sender; the plain EventArgs argument means handlers learn
    /// only that the event happened.
    /// </summary>
    public delegate void InvalidDrawingHandler( object sender, EventArgs args );
    public delegate void IsIntelligentChangedEventHandler( object sender, EventArgs e );
    public delegate void LayerEventHandler( object sender, LayerEventArgs e );
    public delegate void LoadingEventHandler( object sender, LoadingEventArgs e );
    public delegate void MapMouseEventHandler( object sender, MapMouseEventArgs e );
    public delegate void ObliqueEventHandler( object sender, ObliqueEventArgs e );
    public delegate void OrientationChangedEventHandler( object sender, OrientationEventArgs e );
    public delegate void PointMeasuredEventHandler( object sender, PointMeasuredEventArgs e );
    public delegate void ProjectionChangedEventHandler( object sender, ProjectionEventArgs e );
    /// <summary>
    /// Both progress delegates take ReaderProgressEventArgs, so one handler method can be attached
    /// to either event.
    /// </summary>
    public delegate void RasterImageReaderProgressEventHandler( object sender, ReaderProgressEventArgs e );
    public delegate void RepaintHandler( object sender, RepaintEventArgs e );
    public delegate void ScaleEventHandler( object sender, ScaleEventArgs e );
    public delegate void ShapeLoadingEventHandler( object sender, ShapeLoadingEventArgs e );
    public delegate void SingleLidarMeasuredEventHandler( object sender, SingleLidarMeasuredEventArgs e );
    public delegate void SingleRectangleMeasuredEventHandler( object sender, SingleRectangleMeasuredEventArgs e );
    public delegate void SingleValueMeasuredEventHandler( object sender, SingleValueMeasuredEventArgs e );
    public delegate void TiledRasterImageLayerProgressEventHandler( object sender, ReaderProgressEventArgs e );
    public delegate void ToolStateChangedHandler( object sender, ToolStateChangedArgs e );
    public delegate void VectorFileReaderProgressUpdateEventHandler( object sender, VectorFileReaderProgressUpdateEventArgs e );
    public delegate void ViewChangedEventHandler( object sender, ViewEventArgs e );
    public delegate void ZoomChangedEventHandler( object sender, ZoomEventArgs e );

	public enum EventType { EVENT_TYPE_TRACE_DEBUG, EVENT_TYPE_TRACE_INFO, EVENT_TYPE_TRACE_WARN, EVENT_TYPE_TRACE_ERROR }
	public enum SelectedRegion { Vertex, Edge, None }
	public enum ViewType { Mosaic, Discrete	}
	public enum ExtentEventOrigin { Resize, Movement }
	public enum ContainedType { PartiallyContainedInBounds, CompletelyContainedInBounds, IgnoreIfItIsContained }
	public enum OperationResult { SUCCESS, EXCEPTION, OVERFLOW, FORMATERROR }
	public enum MapControls { No, Navigation }
	public enum ZoomBarDisplayMode { Normal, Shrink }
	/// <summary>
	/// MapMouseEventArgs.ChangedButton maps the WinForms button flags onto this enum, testing Left,
	/// then Right, then Middle, so with Left and Right both held it reports Left; None means no
	/// button is involved.
	/// </summary>
	public enum MouseButton { None, Left, Middle, Right }
	public enum GridStyle { None, Full, Crosshairs, BorderMarks }
	public enum CrossHairSymbol { Cross, ComplexCross, SimpleCross, Point, BigWindow, SmallWindow }
	/// <summary>
	/// Each value is a separate bit, so a tool's progress can hold several states at once, e.g.
	/// Start | FirstPointPicked = 3; None is zero and so cannot be detected with a bitwise AND or
	/// HasFlag.
	/// </summary>
	[Flags]
	public enum ToolStates
	{
		None							= 0,
        Start							= 1,
        FirstPointPicked				= 2,
        SecondPointPicked				= 4,
        ThirdPointPicked				= 8,
        Finished                        = 16
	}

	/// <summary>
	/// Selects which elements are drawn onto the map bitmap; each is one bit, so any subset is a
	/// sum of distinct powers of two.
	/// </summary>
	[Flags]
	public enum MapBitmapConstructs
	{
		None						= 0,
		Sprite						= 1,
		Measurement					= 2,
		CopyrightLogo				= 4,
		DateRangeLabel				= 8,
		LoadingLabel				= 16,
		MagnifyingWindow			= 32,
		ShiftZoomRect				= 64,
		DraggingOffset				= 128,
		Compass						= 256,
		CrossHair					= 512,
		Overlays					= 1024,
		/// <summary>
		/// The sum of all eleven bits, 1 through 1024, which is 2047.
		/// </summary>
		All							= Sprite+Measurement+CopyrightLogo+DateRangeLabel+LoadingLabel+MagnifyingWindow+ShiftZoomRect+DraggingOffset+Compass+CrossHair+Overlays,
		PrinterDefault				= 1294,
		PrinterWithoutOverlays		= 268
	}
}
