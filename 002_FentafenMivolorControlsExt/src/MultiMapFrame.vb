<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class MultiMapFrame
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Managed components are released only on an explicit Dispose call. When disposing is
        ' False the call comes from finalization, and other managed objects must not be
        ' touched then. components stays Nothing when the designer added no container-owned
        ' components, hence the check.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' The base dispose runs whether disposing is True or False, so the control's own
        ' handle and resources are always released.
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Degrees per radian, 180 divided by pi, so 1 radian is about 57.2958 degrees. It holds
    ''' fewer digits than deg2rad, so converting from degrees to radians and back can differ in
    ''' the last decimal places.
    ''' </summary>
    Private Const rad2deg As Double = 57.29577952
    ''' <summary>
    ''' Radians per degree, pi divided by 180. For example, 90 degrees times this gives about
    ''' 1.5708 radians, and 45 degrees gives about 0.7854.
    ''' </summary>
    Private Const deg2rad As Double = 0.0174532925199433

    Private _c As Coordinates
    Private _tableinfos As List(Of String)
    ''' <summary>
    ''' Every MapFrame the control owns. It is kept apart from the list of currently active
    ''' frames below, which a smaller layout shortens.
    ''' </summary>
    Private _viewframes() As MapFrame
    Private _activeviewframes() As MapFrame
    Private _lastButton As String
    Private _allowSplitterMovedEvent As Boolean
    Private _pagecounter As Integer
    ''' <summary>
    ''' Declared as its own NumberFormatInfo rather than taken from the current culture.
    ''' </summary>
    Private _numberFormat_EnUS As System.Globalization.NumberFormatInfo
    Private _lastViewClicked As Integer

    Private _pens As List(Of Pen)
    Private _brushes As List(Of Brush)
    Private _symbols As List(Of Global.Mivolor.Controls.Symbol)
    Private _textstyle As Global.Mivolor.Controls.TextStyle
    Private _tempPolygons() As Global.Mivolor.Controls.Geometries.Polygon
    ''' <summary>
    ''' Vertex X and Y values are kept in two separate lists, paired by index.
    ''' </summary>
    Private _tempVertexesX As List(Of Double)
    Private _tempVertexesY As List(Of Double)
    Private _changeTime As DateTime

    ' MULTIMAPFRAME
    Private Const _mercatorParams As String = "+proj=merc +a=6378137 +b=6378137 +lat_ts=0.0 +lon_0=0.0 +x_0=0.0 +y_0=0 +k=1.0 +units=m +nadgrids=@null +no_defs"
    Private _pluginType As String
    Private _checkedNewVersionOnce As Boolean

    'ZOOM CHANGED
    Public Shadows Event ZoomChanged As ZoomChangedEventHandler
    ''' <summary>
    ''' Shadows hides any inherited member with the same name. Handlers added through a
    ''' MultiMapFrame reference attach to these events rather than to a base-class member. Each
    ''' event has its own delegate type, so a handler must match that event's signature.
    ''' </summary>
    Public Shadows Event MinimumOrthoZoomChanged As MinimumOrthoZoomChangedEventHandler
    Public Shadows Event MaximumOrthoZoomChanged As MaximumOrthoZoomChangedEventHandler
    Public Shadows Event MinimumObliqueZoomChanged As MinimumObliqueZoomChangedEventHandler
    Public Shadows Event MaximumObliqueZoomChanged As MaximumObliqueZoomChangedEventHandler
    Public Shadows Event IsIntelligentChanged As IsIntelligentChangedEventHandler
    Public Shadows Event ViewChanged As ViewChangedEventHandler
    Public Shadows Event OrientationChanged As OrientationChangedEventHandler
    Public Shadows Event ProjectionChanged As ProjectionChangedEventHandler
    Public Shadows Event GridStyleChanged As GridStyleChangedEventHandler
    Public Shadows Event MapClick As MapClickEventHandler
    Public Shadows Event MapDoubleClick As MapDoubleClickEventHandler
    Public Shadows Event MapMove As MapMoveEventHandler
    Public Shadows Event PreAddLayer As PreAddLayerEventHandler
    Public Shadows Event AddedLayer As AddedLayerEventHandler
    Public Shadows Event RemovedLayer As RemovedLayerEventHandler
    Public Shadows Event ChangedLayer As ChangedLayerEventHandler
    Public Shadows Event LocationMeasured As LocationMeasuredEventHandler
    Public Shadows Event AreaMeasured As AreaMeasuredEventHandler
    Public Shadows Event DistanceMeasured As DistanceMeasuredEventHandler
    Public Shadows Event HeightMeasured As HeightMeasuredEventHandler
    Public Shadows Event ElevationMeasured As ElevationMeasuredEventHandler
    Public Shadows Event LocationXMeasured As LocationXMeasuredEventHandler
    Public Shadows Event LocationYMeasured As LocationYMeasuredEventHandler
    Public Shadows Event BearingMeasured As BearingMeasuredEventHandler
    Public Shadows Event SelectedPointChanged As SelectedPointChangedEventHandler
    Public Shadows Event ObliqueLoaded As ObliqueLoadedEventHandler
    Public Shadows Event ExtentChanged As ExtentChangedEventHandler
    Public Shadows Event ModeChanged As ModeChangedEventHandler
    Public Shadows Event SaveButtonChanged As SaveButtonChangedEventHandler
    Public Shadows Event TableForSavingChanged As TableForSavingChangedEventHandler
    Public Shadows Event FieldAreaForSavingChanged As FieldAreaForSavingChangedEventHandler
    Public Shadows Event FieldBearingForSavingChanged As FieldBearingForSavingChangedEventHandler
    Public Shadows Event FieldDistanceForSavingChanged As FieldDistanceForSavingChangedEventHandler
    Public Shadows Event FieldElevationForSavingChanged As FieldElevationForSavingChangedEventHandler
    Public Shadows Event FieldHeightForSavingChanged As FieldHeightForSavingChangedEventHandler
    Public Shadows Event FieldXForSavingChanged As FieldXForSavingChangedEventHandler
    Public Shadows Event FieldYForSavingChanged As FieldYForSavingChangedEventHandler
    Public Shadows Event LayoutChanged As LayoutChangedEventHandler
    Public Shadows Event OverlaysPermissionChanged As OverlaysPermissionChangedEventHandler
    Public Shadows Event SynchronizeViewsChanged As SynchronizeViewsChangedEventHandler
    Public Shadows Event ReloadOverlaysClicked As ReloadOverlaysClickedEventHandler

End Class
