' Hosts five map views behind one programmatic surface for a GIS host: each public call names a
' view by its number 1 to 5, or 0 for all of them, can be narrowed to the views the current layout
' shows, and is passed on to those MapFrame objects. Coordinates cross this boundary in the GIS
' projection and are turned into spherical Mercator on the way in, and back on the way out, by one
' lazily built Reprojecter that the settings dialog discards when the projection changes.
' SetLayout picks the active frames, the main view and the splitter positions, reading and writing
' per-layout UserSettings by property name through reflection. Frame events are filtered to active
' views, converted, used to keep synchronized views together and raised again to the host.
' Geometry is built in steps: StartAddingVertexes, AddVertex for each vertex, then one
' Add*FromVertexes call, with polygons finished by EndPolygon.
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class MultiMapFrame
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The component list is released only on an explicit Dispose; during finalization
        ' (disposing False) managed objects are left alone.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' Closes the licensing log that MultiMapFrame_Load opened, so the file is released when
        ' the control is disposed and not left to the finalizer.
        If disposing Then Fentafen.Mivolor.Licensing.Logger.CloseFile()
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Degrees per radian, used by ViewFrame_LocationMeasured when it turns spherical Mercator
    ''' metres into WGS84 longitude and latitude.
    ''' </summary>
    Private Const rad2deg As Double = 57.29577952
    Private Const deg2rad As Double = 0.0174532925199433

    ''' <summary>
    ''' Last point the viewer was sent to or that the main view was centred on, in the GIS
    ''' projection. It stays Nothing until GoToCoord or a main-view ExtentChanged sets it, and
    ''' IsNearToLastCoord and SetLayout both read it.
    ''' </summary>
    Private _lastCoord As Coordinates
    ''' <summary>
    ''' Table descriptions handed to the settings form each time it opens, in the order they were
    ''' added and with duplicates kept.
    ''' </summary>
    Private _tableinfos As List(Of String)
    ''' <summary>
    ''' All five frames, whatever the layout; the frame at index i carries ViewIndex i + 1, which
    ''' GetFrame and PolygonSlots depend on.
    ''' </summary>
    Private _viewframes() As MapFrame
    ''' <summary>
    ''' The frames that the current layout shows, in an order that matters: the first is the
    ''' fallback main view in SetLayout, and printing makes one page per entry in this order. It is
    ''' empty until the first SetLayout.
    ''' </summary>
    Private _activeviewframes() As MapFrame
    ''' <summary>
    ''' Tool name of the button pressed last, or Nothing when no tool is selected; ToolButton_Click
    ''' compares against it so a second click on the same button deselects the tool.
    ''' </summary>
    Private _lastButton As String
    ''' <summary>
    ''' Lowered by SetLayout while it collapses panels and places splitters, so the SplitterMoved
    ''' handler does not store those positions as the user's own.
    ''' </summary>
    Private _allowSplitterMovedEvent As Boolean
    ''' <summary>
    ''' Index into _activeviewframes of the next page to print; BeginPrint resets it and PrintPage
    ''' advances it.
    ''' </summary>
    Private _pagecounter As Integer
    ''' <summary>
    ''' Fixed en-US number format, so that the printed corner coordinates use a point as the decimal
    ''' separator whatever culture the machine uses.
    ''' </summary>
    Private _numberFormat_EnUS As System.Globalization.NumberFormatInfo
    ''' <summary>
    ''' ViewIndex of the main view, the one whose extent updates _lastCoord and the stored last
    ''' position. View 3 is the only view of the Mono layout and is also active in the Dual, Tri and
    ''' Penta layouts.
    ''' </summary>
    Private _lastViewClicked As Integer

    ''' <summary>
    ''' Feature style: pens, brushes and symbols that AddFeature receives when a caller passes
    ''' useLayerStyle False. They persist across features until a Clear*InFeatureStyle call empties
    ''' them.
    ''' </summary>
    Private _pens As List(Of Pen)
    Private _brushes As List(Of Brush)
    Private _symbols As List(Of Global.Mivolor.Controls.Symbol)
    Private _textstyle As Global.Mivolor.Controls.TextStyle
    ''' <summary>
    ''' One polygon under construction per view, in slot ViewIndex - 1. The ring methods fill it and
    ''' EndPolygon consumes it, then clears every slot.
    ''' </summary>
    Private _tempPolygons() As Global.Mivolor.Controls.Geometries.Polygon
    ''' <summary>
    ''' Vertexes collected by AddVertex, already in Mercator; the two lists stay parallel, so X(i)
    ''' pairs with Y(i).
    ''' </summary>
    Private _tempVertexesX As List(Of Double)
    Private _tempVertexesY As List(Of Double)
    Private _changeTime As DateTime

    ' MULTIMAPFRAME
    Private Const _mercatorParams As String = "+proj=merc +a=6378137 +b=6378137 +lat_ts=0.0 +lon_0=0.0 +x_0=0.0 +y_0=0 +k=1.0 +units=m +nadgrids=@null +no_defs"
    ''' <summary>
    ''' Host description passed to SetPluginType; About shows it when it is not empty.
    ''' </summary>
    Private _pluginType As String
    ''' <summary>
    ''' Set by CheckForUpdates, so the quiet check at Load runs at most once even if Load fires
    ''' again.
    ''' </summary>
    Private _checkedNewVersionOnce As Boolean

    'ZOOM CHANGED
    Public Shadows Event ZoomChanged As ZoomChangedEventHandler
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

#Region "Event delegates"
    ' The plug-ins name these types as MultiMapFrame.XxxEventHandler, so they are nested and
    ' Public. Coordinates are in the GIS projection; ViewIndex is 1 to 5.
    Public Delegate Sub ZoomChangedEventHandler(ByVal zoom As Integer, ByVal ViewIndex As Integer)
    Public Delegate Sub MinimumOrthoZoomChangedEventHandler(ByVal zoom As Integer, ByVal ViewIndex As Integer)
    Public Delegate Sub MaximumOrthoZoomChangedEventHandler(ByVal zoom As Integer, ByVal ViewIndex As Integer)
    Public Delegate Sub MinimumObliqueZoomChangedEventHandler(ByVal zoom As Integer, ByVal ViewIndex As Integer)
    Public Delegate Sub MaximumObliqueZoomChangedEventHandler(ByVal zoom As Integer, ByVal ViewIndex As Integer)
    Public Delegate Sub IsIntelligentChangedEventHandler(ByVal isIntelligent As Boolean, ByVal ViewIndex As Integer)
    Public Delegate Sub ViewChangedEventHandler(ByVal view As String, ByVal ViewIndex As Integer)
    Public Delegate Sub OrientationChangedEventHandler(ByVal orientation As String, ByVal ViewIndex As Integer)
    ''' <summary>
    ''' Unlike most events, this one carries no view index: the projection belongs to the whole
    ''' control. ShowSettings raises it after the dialog changes the GIS projection.
    ''' </summary>
    Public Delegate Sub ProjectionChangedEventHandler(ByVal epsg As Integer, ByVal name As String, ByVal params As String)
    Public Delegate Sub GridStyleChangedEventHandler(ByVal gridStyle As String, ByVal ViewIndex As Integer)
    Public Delegate Sub MapClickEventHandler(ByVal x As Double, ByVal y As Double, ByVal ViewIndex As Integer)
    Public Delegate Sub MapDoubleClickEventHandler(ByVal x As Double, ByVal y As Double, ByVal ViewIndex As Integer)
    Public Delegate Sub MapMoveEventHandler(ByVal x As Double, ByVal y As Double, ByVal ViewIndex As Integer)
    Public Delegate Sub PreAddLayerEventHandler(ByVal layername As String, ByVal ViewIndex As Integer)
    Public Delegate Sub AddedLayerEventHandler(ByVal layername As String, ByVal ViewIndex As Integer)
    Public Delegate Sub RemovedLayerEventHandler(ByVal layername As String, ByVal ViewIndex As Integer)
    Public Delegate Sub ChangedLayerEventHandler(ByVal layername As String, ByVal ViewIndex As Integer)
    ''' <summary>
    ''' x and y come in the projection chosen by SaveLocationProjection, which may be Mercator or
    ''' WGS84 degrees rather than the GIS projection; SelectedPointChanged carries the same point in
    ''' the GIS projection.
    ''' </summary>
    Public Delegate Sub LocationMeasuredEventHandler(ByVal x As Double, ByVal y As Double)
    ''' <summary>
    ''' The measurement events carry the saving table, or "&lt;None&gt;" when none is set, and the
    ''' field chosen for that kind of measure, so the host can write the value directly.
    ''' </summary>
    Public Delegate Sub AreaMeasuredEventHandler(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String)
    Public Delegate Sub DistanceMeasuredEventHandler(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String)
    Public Delegate Sub HeightMeasuredEventHandler(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String)
    Public Delegate Sub ElevationMeasuredEventHandler(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String)
    Public Delegate Sub LocationXMeasuredEventHandler(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String)
    Public Delegate Sub LocationYMeasuredEventHandler(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String)
    Public Delegate Sub BearingMeasuredEventHandler(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String)
    Public Delegate Sub SelectedPointChangedEventHandler(ByVal x As Double, ByVal y As Double)
    ''' <summary>
    ''' The corners come in the order UL, UR, LL, LR here, unlike ExtentChanged.
    ''' </summary>
    Public Delegate Sub ObliqueLoadedEventHandler(ByVal id As String, ByVal width As Integer, ByVal height As Integer, ByVal ULx As Double, ByVal ULy As Double, ByVal URx As Double, ByVal URy As Double, ByVal LLx As Double, ByVal LLy As Double, ByVal LRx As Double, ByVal LRy As Double, ByVal ViewIndex As Integer)
    ''' <summary>
    ''' The corners come in the order UL, UR, LR, LL; x and y are the centre of the view.
    ''' </summary>
    Public Delegate Sub ExtentChangedEventHandler(ByVal ULx As Double, ByVal ULy As Double, ByVal URx As Double, ByVal URy As Double, ByVal LRx As Double, ByVal LRy As Double, ByVal LLx As Double, ByVal LLy As Double, ByVal x As Double, ByVal y As Double, ByVal ViewIndex As Integer)
    Public Delegate Sub ModeChangedEventHandler(ByVal mode As String, ByVal ViewIndex As Integer)
    ''' <summary>
    ''' Raised when the user toggles measurement saving; measurements reach the host through the
    ''' *Measured events only while this is checked.
    ''' </summary>
    Public Delegate Sub SaveButtonChangedEventHandler(ByVal checked As Boolean)
    Public Delegate Sub TableForSavingChangedEventHandler(ByVal tablename As String)
    Public Delegate Sub FieldAreaForSavingChangedEventHandler(ByVal fieldname As String)
    Public Delegate Sub FieldBearingForSavingChangedEventHandler(ByVal fieldname As String)
    Public Delegate Sub FieldDistanceForSavingChangedEventHandler(ByVal fieldname As String)
    Public Delegate Sub FieldElevationForSavingChangedEventHandler(ByVal fieldname As String)
    Public Delegate Sub FieldHeightForSavingChangedEventHandler(ByVal fieldname As String)
    Public Delegate Sub FieldXForSavingChangedEventHandler(ByVal fieldname As String)
    Public Delegate Sub FieldYForSavingChangedEventHandler(ByVal fieldname As String)
    Public Delegate Sub LayoutChangedEventHandler(ByVal layout As String)
    Public Delegate Sub OverlaysPermissionChangedEventHandler(ByVal accept As Boolean)
    Public Delegate Sub SynchronizeViewsChangedEventHandler(ByVal synchronize As Boolean)
    Public Delegate Sub ReloadOverlaysClickedEventHandler()
#End Region

    ''' <summary>
    ''' True while code moves the splitters, so that SplitterMoved does not store those positions.
    ''' True also while one view re-centres the others, so that their ExtentChanged does not echo.
    ''' </summary>
    Private _synchronizing As Boolean
    ''' <summary>
    ''' Built on first use from the GIS projection settings; set back to Nothing when they change,
    ''' so the next conversion builds it again from the new settings.
    ''' </summary>
    Private _reprojecter As Reprojecter

    ''' <summary>
    ''' Builds the designer controls first, because the frame array and the numbering below refer to
    ''' the ViewFrame fields that InitializeComponent creates.
    ''' </summary>
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' The False argument makes the culture ignore the user's regional overrides, so the format
        ' keeps the en-US separators on every machine.
        _numberFormat_EnUS = New System.Globalization.CultureInfo("en-US", False).NumberFormat
        _tableinfos = New List(Of String)
        _pens = New List(Of Pen)
        _brushes = New List(Of Brush)
        _symbols = New List(Of Global.Mivolor.Controls.Symbol)
        _tempVertexesX = New List(Of Double)
        _tempVertexesY = New List(Of Double)
        ' ReDim with upper bound 4 gives five empty slots, 0 to 4, one per view.
        ReDim _tempPolygons(4)
        ' The designer gives every frame ViewIndex 1; each frame is numbered by its place here.
        _viewframes = New MapFrame() {ViewFrame1, ViewFrame2, ViewFrame3, ViewFrame4, ViewFrame5}
        ' Numbering by array position ties ViewIndex to the array index: ViewFrame4 sits at index
        ' 3 and gets ViewIndex 4.
        For i As Integer = 0 To _viewframes.Length - 1
            _viewframes(i).ViewIndex = i + 1
        Next
        ' Stays empty until Load calls SetLayout, so before that any call with activeViews True
        ' reaches no frame and IsViewActive is False for every index.
        _activeviewframes = New MapFrame() {}
        ' Main view until SetLayout picks one from the layout.
        _lastViewClicked = 3
        ' Splitter moves are stored from the start; only SetLayout lowers this flag.
        _allowSplitterMovedEvent = True
    End Sub

#Region "Properties"
    ''' <summary>
    ''' Linking with the GIS is one setting both ways: the GIS follows the views and the views
    ''' follow the GIS.
    ''' </summary>
    Public ReadOnly Property CenterMapAtView() As Boolean
        Get
            ' Both properties read the same setting, so the GIS follows the views and the views
            ' follow the GIS, or neither does.
            Return UserSettings.SynchronizeViews
        End Get
    End Property

    Public ReadOnly Property CenterViewAtMap() As Boolean
        Get
            Return UserSettings.SynchronizeViews
        End Get
    End Property

    Public ReadOnly Property ShowVisibleExtents() As Boolean
        Get
            Return UserSettings.ShowVisibleExtent
        End Get
    End Property

    Public ReadOnly Property ShowTotalExtents() As Boolean
        Get
            Return UserSettings.ShowTotalExtent
        End Get
    End Property

    ''' <summary>
    ''' The menu item's check state is the single record of whether measurements are being saved;
    ''' the event handlers test it through this property.
    ''' </summary>
    Public ReadOnly Property SaveButtonChecked() As Boolean
        Get
            Return StartSavingMeasurementsMenuItem.Checked
        End Get
    End Property

    ''' <summary>
    ''' The folder chosen in the settings, else the default cache folder.
    ''' </summary>
    Public ReadOnly Property CacheFolder() As String
        Get
            ' An empty setting means no folder was chosen, and the default folder from
            ' GetFullCacheFolder is used instead.
            If UserSettings.CacheFolder <> String.Empty Then Return UserSettings.CacheFolder
            Return GetFullCacheFolder()
        End Get
    End Property
#End Region

#Region "Public methods"
    ''' <summary>
    ''' Centres every active view on a point given in the GIS projection.
    ''' </summary>
    Public Sub GoToCoord(ByVal x As Double, ByVal y As Double)
        ' The point is recorded in the GIS projection before the conversion, so IsNearToLastCoord
        ' later compares in the same units the host uses.
        SetLastCoord(x, y)
        ' ToMercator overwrites x and y through ByRef, so from here on they hold Mercator metres,
        ' the units CenterAt is given.
        ToMercator(x, y)
        Dim mx As Double = x
        Dim my As Double = y
        ' Only the views the layout shows are moved; hidden views keep their old position until a
        ' later call or a layout change re-centres them.
        PerformAction(_activeviewframes, Sub(f) f.CenterAt(mx, my))
    End Sub

    ''' <summary>
    ''' True when the point lies within distance of the last point that the viewer was sent to or
    ''' that its main view was centred on, so that a GIS that follows the viewer does not send it
    ''' back where it already is.
    ''' </summary>
    Public Function IsNearToLastCoord(ByVal x As Double, ByVal y As Double, ByVal distance As Double) As Boolean
        ' Before any GoToCoord call or main-view extent change there is no last point, so every
        ' point counts as far away.
        If _lastCoord Is Nothing Then Return False
        ' Plain Euclidean distance in GIS units, inclusive: last point (100, 200) and point (103,
        ' 204) are 5 apart, so distance 5 gives True and 4.9 gives False.
        Return Math.Sqrt((x - _lastCoord.X) * (x - _lastCoord.X) + (y - _lastCoord.Y) * (y - _lastCoord.Y)) <= distance
    End Function

    ''' <summary>
    ''' The sixteen corner getters differ only in their arguments: visible or total extent, corner 0
    ''' to 3 for UL, UR, LR, LL, and x or y. For a view number outside 1 to 5 they return 0.
    ''' </summary>
    Public Function GetVisibleULx(ByVal viewIndex As Integer) As Double
        Return GetCorner(viewIndex, False, 0, False)
    End Function
    Public Function GetVisibleULy(ByVal viewIndex As Integer) As Double
        Return GetCorner(viewIndex, False, 0, True)
    End Function
    Public Function GetVisibleURx(ByVal viewIndex As Integer) As Double
        Return GetCorner(viewIndex, False, 1, False)
    End Function
    Public Function GetVisibleURy(ByVal viewIndex As Integer) As Double
        Return GetCorner(viewIndex, False, 1, True)
    End Function
    Public Function GetVisibleLRx(ByVal viewIndex As Integer) As Double
        Return GetCorner(viewIndex, False, 2, False)
    End Function
    Public Function GetVisibleLRy(ByVal viewIndex As Integer) As Double
        Return GetCorner(viewIndex, False, 2, True)
    End Function
    Public Function GetVisibleLLx(ByVal viewIndex As Integer) As Double
        Return GetCorner(viewIndex, False, 3, False)
    End Function
    Public Function GetVisibleLLy(ByVal viewIndex As Integer) As Double
        Return GetCorner(viewIndex, False, 3, True)
    End Function
    Public Function GetTotalULx(ByVal viewIndex As Integer) As Double
        Return GetCorner(viewIndex, True, 0, False)
    End Function
    Public Function GetTotalULy(ByVal viewIndex As Integer) As Double
        Return GetCorner(viewIndex, True, 0, True)
    End Function
    Public Function GetTotalURx(ByVal viewIndex As Integer) As Double
        Return GetCorner(viewIndex, True, 1, False)
    End Function
    Public Function GetTotalURy(ByVal viewIndex As Integer) As Double
        Return GetCorner(viewIndex, True, 1, True)
    End Function
    Public Function GetTotalLRx(ByVal viewIndex As Integer) As Double
        Return GetCorner(viewIndex, True, 2, False)
    End Function
    Public Function GetTotalLRy(ByVal viewIndex As Integer) As Double
        Return GetCorner(viewIndex, True, 2, True)
    End Function
    Public Function GetTotalLLx(ByVal viewIndex As Integer) As Double
        Return GetCorner(viewIndex, True, 3, False)
    End Function
    Public Function GetTotalLLy(ByVal viewIndex As Integer) As Double
        Return GetCorner(viewIndex, True, 3, True)
    End Function

    ''' <summary>
    ''' A view number outside 1 to 5 has no frame and counts as inactive.
    ''' </summary>
    Public Function IsViewActive(ByVal viewIndex As Integer) As Boolean
        Dim frame As MapFrame = GetFrame(viewIndex)
        Return frame IsNot Nothing AndAlso Array.IndexOf(_activeviewframes, frame) >= 0
    End Function

    ''' <summary>
    ''' The main view is the one last clicked, or after a layout change its ortho view.
    ''' </summary>
    Public Function IsViewMain(ByVal viewIndex As Integer) As Boolean
        ' No range check: a number outside 1 to 5 can never equal the main view's index, so it
        ' simply returns False.
        Return viewIndex = _lastViewClicked
    End Function

    Public Function IsViewSynchronized(ByVal viewIndex As Integer) As Boolean
        ' AndAlso skips the settings lookup for inactive or out-of-range views, so ReadSetting is
        ' reached only for Synchronized1 to Synchronized5.
        Return IsViewActive(viewIndex) AndAlso CBool(ReadSetting("Synchronized" & viewIndex))
    End Function

    ''' <summary>
    ''' "MOSAIC" for an ortho view, "DISCRETE" for an oblique image; "" for a wrong index.
    ''' </summary>
    Public Function GetViewType(ByVal viewIndex As Integer) As String
        ' A view number outside 1 to 5 gives an empty string instead of an exception.
        Dim frame As MapFrame = GetFrame(viewIndex)
        If frame Is Nothing Then Return String.Empty
        Return frame.ViewType
    End Function

    Public Function GetLayerCount(ByVal viewIndex As Integer) As Integer
        Dim frame As MapFrame = GetFrame(viewIndex)
        ' A view number outside 1 to 5 reports no layers rather than failing.
        If frame Is Nothing Then Return 0
        Return frame.GetLayerCount()
    End Function

    Public Function GetLayerName(ByVal layerIndex As Integer, ByVal viewIndex As Integer) As String
        Dim frame As MapFrame = GetFrame(viewIndex)
        If frame Is Nothing Then Return String.Empty
        Return frame.GetLayerName(layerIndex)
    End Function

    ''' <summary>
    ''' The host's product name and version, shown by About and compared by the update check.
    ''' </summary>
    Public Sub SetProductNameAndVersion(ByVal productName As String, ByVal productVersion As String)
        ' Stored in the machine settings rather than in a field, so About and CheckForUpdates read
        ' the same values.
        MachineSettings.ProductName = productName
        MachineSettings.ProductVersion = productVersion
    End Sub

    Public Sub SetPluginType(ByVal pluginType As String)
        _pluginType = pluginType
    End Sub

    ''' <summary>
    ''' "Table,column1,column2..." offered in the settings for saving measurements.
    ''' </summary>
    Public Sub AddTableInfo(ByVal tableinfo As String)
        ' No check for duplicates: a description added twice appears twice in the settings form.
        _tableinfos.Add(tableinfo)
    End Sub

    Public Sub RemoveAllTableInfo()
        _tableinfos.Clear()
    End Sub

    ''' <summary>
    ''' Adds an empty vector layer. With autoTransformFeatures its features follow each new oblique
    ''' image of the view; useDTM places them on the elevation model.
    ''' </summary>
    Public Sub AddVectorLayer(ByVal layername As String, ByVal viewIndex As Integer, ByVal activeViews As Boolean, ByVal autoTransformFeatures As Boolean, Optional ByVal useDTM As Boolean = False)
        ' Each target frame gets its own PreAddLayer before, and AddedLayer after, its layer is
        ' created, so the host sees one pair per view.
        For Each frame As MapFrame In TargetFrames(viewIndex, activeViews)
            RaiseEvent PreAddLayer(layername, frame.ViewIndex)
            frame.AddVectorLayer(layername, autoTransformFeatures, useDTM)
            RaiseEvent AddedLayer(layername, frame.ViewIndex)
        Next
    End Sub

    Public Sub RemoveAllLayers(ByVal viewIndex As Integer, ByVal activeViews As Boolean)
        ' Removes everything: neither the measurements layer nor the imagery layers are kept.
        RemoveLayers(viewIndex, activeViews, False, False)
    End Sub

    ''' <summary>
    ''' Removes the layers of the views, keeping the "Measurements" layer and the imagery (tile)
    ''' layers when asked.
    ''' </summary>
    Public Sub RemoveLayers(ByVal viewIndex As Integer, ByVal activeViews As Boolean, ByVal exceptMeasurements As Boolean, ByVal exceptTileLayers As Boolean)
        For Each frame As MapFrame In TargetFrames(viewIndex, activeViews)
            ' The frame returns the names it actually removed, and the host hears one RemovedLayer
            ' per name per view.
            For Each name As String In frame.RemoveLayers(exceptMeasurements, exceptTileLayers)
                RaiseEvent RemovedLayer(name, frame.ViewIndex)
            Next
        Next
    End Sub

    Public Sub RemoveLayer(ByVal layername As String, ByVal viewIndex As Integer, ByVal activeViews As Boolean)
        For Each frame As MapFrame In TargetFrames(viewIndex, activeViews)
            ' The event fires only for frames that had the layer, so asking for a missing layer is
            ' silent.
            If frame.RemoveLayer(layername) Then RaiseEvent RemovedLayer(layername, frame.ViewIndex)
        Next
    End Sub

    Public Sub RemoveAllFeatures(ByVal layername As String, ByVal viewIndex As Integer, Optional ByVal activeViews As Boolean = True)
        ' activeViews defaults to True here, unlike the Clear*InLayerStyle methods, which default
        ' to all five views.
        PerformAction(TargetFrames(viewIndex, activeViews), Sub(f) f.RemoveAllFeatures(layername))
    End Sub

    ''' <summary>
    ''' Empties the layer and shows it empty at once.
    ''' </summary>
    Public Sub ClearLayer(ByVal layername As String, ByVal viewIndex As Integer, ByVal activeViews As Boolean)
        ' Emptying and redrawing happen per frame in that order, so each view shows the empty
        ' layer immediately rather than at its next redraw.
        PerformAction(TargetFrames(viewIndex, activeViews), Sub(f)
                                                                 f.RemoveAllFeatures(layername)
                                                                 f.DrawLayer(layername)
                                                             End Sub)
    End Sub

    Public Sub DrawLayer(ByVal layername As String, ByVal viewIndex As Integer, Optional ByVal activeViews As Boolean = True)
        PerformAction(TargetFrames(viewIndex, activeViews), Sub(f) f.DrawLayer(layername))
    End Sub

    ''' <summary>
    ''' Places the layer's features on the oblique image that the view shows.
    ''' </summary>
    Public Sub TransformFeatures(ByVal layername As String, ByVal viewIndex As Integer, Optional ByVal activeViews As Boolean = True)
        PerformAction(TargetFrames(viewIndex, activeViews), Sub(f) f.TransformFeatures(layername))
    End Sub

    ''' <summary>
    ''' Repaints the view from the layers' buffers; viewIndex 0 repaints every active view.
    ''' </summary>
    Public Sub RepaintViewer(ByVal viewIndex As Integer)
        ' activeViews is fixed True: a hidden view named by its number is not repainted.
        PerformAction(TargetFrames(viewIndex, True), Sub(f) f.RepaintViewer())
    End Sub

    ''' <summary>
    ''' Redraws every layer of the view; viewIndex 0 redraws every active view.
    ''' </summary>
    Public Sub RedrawViewer(ByVal viewIndex As Integer)
        ' Same targeting as RepaintViewer, but each layer is drawn again rather than copied from
        ' its buffer.
        PerformAction(TargetFrames(viewIndex, True), Sub(f) f.RedrawViewer())
    End Sub

    ''' <summary>
    ''' Must be called before each new shape; otherwise AddVertex keeps appending to the previous
    ''' shape's vertexes.
    ''' </summary>
    Public Sub StartAddingVertexes()
        _tempVertexesX.Clear()
        _tempVertexesY.Clear()
    End Sub

    ''' <summary>
    ''' Adds a vertex given in the GIS projection to the list that the next Add*FromVertexes uses.
    ''' </summary>
    Public Sub AddVertex(ByVal x As Double, ByVal y As Double)
        ' Converted as it arrives, so the lists hold Mercator and every Add*FromVertexes call can
        ' use them without further conversion.
        ToMercator(x, y)
        _tempVertexesX.Add(x)
        _tempVertexesY.Add(y)
    End Sub

    ''' <summary>
    ''' One point feature per vertex. With useLayerStyle False the features take the feature style
    ''' (the *InFeatureStyle methods) instead of the layer's.
    ''' </summary>
    Public Sub AddPointsFromVertexes(ByVal layername As String, ByVal viewIndex As Integer, ByVal activeViews As Boolean, ByVal useLayerStyle As Boolean)
        ' A new Point is built for each frame and vertex, so no geometry object is shared between
        ' views; with no vertexes nothing is added.
        For Each frame As MapFrame In TargetFrames(viewIndex, activeViews)
            For i As Integer = 0 To _tempVertexesX.Count - 1
                frame.AddFeature(layername, New Global.Mivolor.Controls.Geometries.Point(_tempVertexesX(i), _tempVertexesY(i)), Not useLayerStyle, _pens, _brushes, _symbols)
            Next
        Next
    End Sub

    ''' <summary>
    ''' The vertex list is left untouched, so the same vertexes can also go into a polygon ring
    ''' without being added again.
    ''' </summary>
    Public Sub AddPolylineFromVertexes(ByVal layername As String, ByVal viewIndex As Integer, ByVal activeViews As Boolean, ByVal useLayerStyle As Boolean)
        For Each frame As MapFrame In TargetFrames(viewIndex, activeViews)
            ' VertexPoints builds a fresh list on each call, so each frame gets its own
            ' LineString.
            frame.AddFeature(layername, New Global.Mivolor.Controls.Geometries.LineString(VertexPoints()), Not useLayerStyle, _pens, _brushes, _symbols)
        Next
    End Sub

    ''' <summary>
    ''' Starts the polygon of the view (of every view for viewIndex 0) with the vertexes as its
    ''' exterior ring; EndPolygon adds it.
    ''' </summary>
    Public Sub AddExteriorRingFromVertexes(ByVal viewIndex As Integer)
        ' With view 0 all five slots get a polygon, each with its own ring; any polygon already in
        ' a slot is replaced.
        For Each i As Integer In PolygonSlots(viewIndex)
            _tempPolygons(i) = New Global.Mivolor.Controls.Geometries.Polygon(New Global.Mivolor.Controls.Geometries.LinearRing(VertexPoints()))
        Next
    End Sub

    Public Sub AddInteriorRingFromVertexes(ByVal viewIndex As Integer)
        For Each i As Integer In PolygonSlots(viewIndex)
            ' A slot with no exterior ring skips the interior ring, so a hole sent before its
            ' polygon is lost.
            If _tempPolygons(i) IsNot Nothing Then _tempPolygons(i).InteriorRings.Add(New Global.Mivolor.Controls.Geometries.LinearRing(VertexPoints()))
        Next
    End Sub

    Public Sub EndPolygon(ByVal layername As String, ByVal viewIndex As Integer, ByVal activeViews As Boolean, ByVal useLayerStyle As Boolean)
        For Each frame As MapFrame In TargetFrames(viewIndex, activeViews)
            ' Each frame takes the polygon in its own slot: a polygon started with view 0 fills
            ' every slot and so reaches every target frame, while one started for view 2 reaches
            ' only frame 2.
            Dim polygon As Global.Mivolor.Controls.Geometries.Polygon = _tempPolygons(frame.ViewIndex - 1)
            If polygon IsNot Nothing Then
                polygon.UpdateCentroid(True, True)
                frame.AddFeature(layername, polygon, Not useLayerStyle, _pens, _brushes, _symbols)
            End If
        Next
        ' Every slot is cleared, including those of views not targeted, so a polygon started for
        ' one view and ended for another is discarded.
        ReDim _tempPolygons(4)
    End Sub

    ''' <summary>
    ''' With the defaults, view 0 and activeViews False, the style of the layer is cleared in all
    ''' five views, hidden ones included.
    ''' </summary>
    Public Sub ClearBrushesInLayerStyle(ByVal layername As String, Optional ByVal viewIndex As Integer = 0, Optional ByVal activeViews As Boolean = False)
        PerformAction(TargetFrames(viewIndex, activeViews), Sub(f) f.ClearLayerStyle(layername, GetType(Brush)))
    End Sub

    Public Sub ClearPensInLayerStyle(ByVal layername As String, Optional ByVal viewIndex As Integer = 0, Optional ByVal activeViews As Boolean = False)
        PerformAction(TargetFrames(viewIndex, activeViews), Sub(f) f.ClearLayerStyle(layername, GetType(Pen)))
    End Sub

    Public Sub ClearSymbolsInLayerStyle(ByVal layername As String, Optional ByVal viewIndex As Integer = 0, Optional ByVal activeViews As Boolean = False)
        PerformAction(TargetFrames(viewIndex, activeViews), Sub(f) f.ClearLayerStyle(layername, GetType(Global.Mivolor.Controls.Symbol)))
    End Sub

    ''' <summary>
    ''' type is Circle, Square, Cross, X (outlines drawn with the colour) or FilledCircle,
    ''' FilledSquare (filled with it); rotation in degrees.
    ''' </summary>
    Public Sub AddSimpleSymbolInLayerStyle(ByVal layername As String, ByVal viewIndex As Integer, ByVal activeViews As Boolean, ByVal type As String, ByVal r As Integer, ByVal g As Integer, ByVal b As Integer, ByVal a As Integer, ByVal width As Integer, ByVal height As Integer, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal rotation As Integer, ByVal scale As Integer)
        ' The symbol is built inside the lambda, so each frame receives its own Symbol object
        ' rather than a shared one.
        PerformAction(TargetFrames(viewIndex, activeViews), Sub(f) f.AddToLayerStyle(layername, NewSimpleSymbol(type, Color.FromArgb(a, r, g, b), width, height, offsetX, offsetY, rotation, scale)))
    End Sub

    ''' <summary>
    ''' A symbol showing one character of a font; fontStyle as "Bold, Italic".
    ''' </summary>
    Public Sub AddCharacterSymbolInLayerStyle(ByVal layername As String, ByVal viewIndex As Integer, ByVal activeViews As Boolean, ByVal character As String, ByVal r As Integer, ByVal g As Integer, ByVal b As Integer, ByVal a As Integer, ByVal fontName As String, ByVal fontStyle As String, ByVal size As Integer, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal rotation As Integer, ByVal scale As Integer)
        PerformAction(TargetFrames(viewIndex, activeViews), Sub(f)
                                                                 ' The character is drawn once per frame, giving each
                                                                 ' view its own bitmap; NewBitmapSymbol draws it at
                                                                 ' full opacity.
                                                                 Dim bitmap As Bitmap = CharacterBitmap(character, Color.FromArgb(a, r, g, b), fontName, fontStyle, size)
                                                                 f.AddToLayerStyle(layername, NewBitmapSymbol(bitmap, offsetX, offsetY, rotation, 100, scale))
                                                             End Sub)
    End Sub

    ''' <summary>
    ''' A symbol showing an image file, opacity in percent (100 is opaque).
    ''' </summary>
    Public Sub AddBitmapSymbolInLayerStyle(ByVal layername As String, ByVal viewIndex As Integer, ByVal activeViews As Boolean, ByVal file As String, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal rotation As Integer, ByVal opacity As Integer, ByVal scale As Integer)
        ' The file is opened again for each target frame, so each view holds its own copy.
        PerformAction(TargetFrames(viewIndex, activeViews), Sub(f) f.AddToLayerStyle(layername, NewBitmapSymbol(New Bitmap(file), offsetX, offsetY, rotation, opacity, scale)))
    End Sub

    ''' <summary>
    ''' The caps, dash style and join arrive as names ("Round", "Solid") or as numbers ("0").
    ''' </summary>
    Public Sub AddPenInLayerStyle(ByVal layername As String, ByVal viewIndex As Integer, ByVal activeViews As Boolean, ByVal r As Integer, ByVal g As Integer, ByVal b As Integer, ByVal a As Integer, ByVal dashCap As String, ByVal dashOffset As Integer, ByVal dashStyle As String, ByVal startCap As String, ByVal endCap As String, ByVal lineJoin As String, ByVal width As Integer)
        ' Each frame gets its own Pen built from the same arguments; unknown cap, dash or join
        ' names fall back to the defaults in NewPen.
        PerformAction(TargetFrames(viewIndex, activeViews), Sub(f) f.AddToLayerStyle(layername, NewPen(r, g, b, a, dashCap, dashOffset, dashStyle, startCap, endCap, lineJoin, width)))
    End Sub

    Public Sub AddSolidBrushInLayerStyle(ByVal layername As String, ByVal viewIndex As Integer, ByVal activeViews As Boolean, ByVal r As Integer, ByVal g As Integer, ByVal b As Integer, ByVal a As Integer)
        ' Colour arguments follow FromArgb's order: alpha, red, green, blue.
        PerformAction(TargetFrames(viewIndex, activeViews), Sub(f) f.AddToLayerStyle(layername, New SolidBrush(Color.FromArgb(a, r, g, b))))
    End Sub

    ''' <summary>
    ''' A back colour of -1, -1, -1 leaves the back transparent.
    ''' </summary>
    Public Sub AddHatchBrushInLayerStyle(ByVal layername As String, ByVal viewIndex As Integer, ByVal activeViews As Boolean, ByVal hatchType As String, ByVal backRed As Integer, ByVal backGreen As Integer, ByVal backBlue As Integer, ByVal backAlpha As Integer, ByVal foreRed As Integer, ByVal foreGreen As Integer, ByVal foreBlue As Integer, ByVal foreAlpha As Integer)
        ' A negative back colour component leaves the hatch background transparent; see
        ' NewHatchBrush.
        PerformAction(TargetFrames(viewIndex, activeViews), Sub(f) f.AddToLayerStyle(layername, NewHatchBrush(hatchType, backRed, backGreen, backBlue, backAlpha, foreRed, foreGreen, foreBlue, foreAlpha)))
    End Sub

    Public Sub AddTextureBrushInLayerStyle(ByVal layername As String, ByVal viewIndex As Integer, ByVal activeViews As Boolean, ByVal file As String)
        ' The file is opened again for each target frame, so each texture brush wraps its own
        ' bitmap.
        PerformAction(TargetFrames(viewIndex, activeViews), Sub(f) f.AddToLayerStyle(layername, New TextureBrush(New Bitmap(file))))
    End Sub

    Public Sub ClearBrushesInFeatureStyle()
        ' The feature style methods change only the lists that later AddFeature calls receive;
        ' features that already exist are not touched.
        _brushes.Clear()
    End Sub

    Public Sub ClearPensInFeatureStyle()
        _pens.Clear()
    End Sub

    Public Sub ClearSymbolsInFeatureStyle()
        _symbols.Clear()
    End Sub

    Public Sub AddSimpleSymbolInFeatureStyle(ByVal type As String, ByVal r As Integer, ByVal g As Integer, ByVal b As Integer, ByVal a As Integer, ByVal width As Integer, ByVal height As Integer, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal rotation As Integer, ByVal scale As Integer)
        ' A non-zero rotation turns the symbol into a rotated bitmap symbol; see NewSimpleSymbol.
        _symbols.Add(NewSimpleSymbol(type, Color.FromArgb(a, r, g, b), width, height, offsetX, offsetY, rotation, scale))
    End Sub

    Public Sub AddPenInFeatureStyle(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer, ByVal a As Integer, ByVal dashCap As String, ByVal dashOffset As Integer, ByVal dashStyle As String, ByVal startCap As String, ByVal endCap As String, ByVal lineJoin As String, ByVal width As Integer)
        _pens.Add(NewPen(r, g, b, a, dashCap, dashOffset, dashStyle, startCap, endCap, lineJoin, width))
    End Sub

    Public Sub AddSolidBrushInFeatureStyle(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer, ByVal a As Integer)
        _brushes.Add(New SolidBrush(Color.FromArgb(a, r, g, b)))
    End Sub

    Public Sub AddHatchBrushInFeatureStyle(ByVal hatchType As String, ByVal backRed As Integer, ByVal backGreen As Integer, ByVal backBlue As Integer, ByVal backAlpha As Integer, ByVal foreRed As Integer, ByVal foreGreen As Integer, ByVal foreBlue As Integer, ByVal foreAlpha As Integer)
        _brushes.Add(NewHatchBrush(hatchType, backRed, backGreen, backBlue, backAlpha, foreRed, foreGreen, foreBlue, foreAlpha))
    End Sub

    ''' <summary>
    ''' A new file name in the cache folder, for an image that a style then refers to by path.
    ''' </summary>
    Public Function GetNextCacheFile() As String
        ' The folder from the settings, or the default folder when none is chosen.
        Dim folder As String = CacheFolder
        ' CreateDirectory does nothing when the folder already exists, so the call is cheap to
        ' repeat.
        IO.Directory.CreateDirectory(folder)
        ' The "N" format gives 32 hex digits without hyphens; only the name is made, no file is
        ' created.
        Return IO.Path.Combine(folder, Guid.NewGuid().ToString("N") & ".png")
    End Function
#End Region

#Region "Private methods"
    Private Function GetFrame(ByVal viewIndex As Integer) As MapFrame
        ' The frames raise events while InitializeComponent lays them out, before they are numbered.
        If _viewframes Is Nothing OrElse viewIndex < 1 OrElse viewIndex > _viewframes.Length Then Return Nothing
        Return _viewframes(viewIndex - 1)
    End Function

    ''' <summary>
    ''' The frames that a call names: view 1 to 5, or with 0 every view; activeViews keeps only
    ''' those that the layout shows.
    ''' </summary>
    Private Function TargetFrames(ByVal viewIndex As Integer, ByVal activeViews As Boolean) As MapFrame()
        ' Resolution: view 2 gives {ViewFrame2}; view 0 or 9 gives all five. In the Dual layout
        ' with activeViews True, view 0 narrows to {ViewFrame1, ViewFrame3} and view 2 narrows to
        ' an empty array.
        Dim frames() As MapFrame = _viewframes
        Dim frame As MapFrame = GetFrame(viewIndex)
        If frame IsNot Nothing Then frames = New MapFrame() {frame}
        If activeViews Then frames = frames.Where(Function(f) Array.IndexOf(_activeviewframes, f) >= 0).ToArray()
        Return frames
    End Function

    ''' <summary>
    ''' The places in _tempPolygons of view 1 to 5, or of every view for 0.
    ''' </summary>
    Private Function PolygonSlots(ByVal viewIndex As Integer) As Integer()
        ' View 3 gives slot {2}; view 0, or any number outside 1 to 5, gives every slot.
        If GetFrame(viewIndex) IsNot Nothing Then Return New Integer() {viewIndex - 1}
        Return New Integer() {0, 1, 2, 3, 4}
    End Function

    ''' <summary>
    ''' A new list of new points on each call, so each geometry owns its vertexes even when one
    ''' vertex set goes to several frames.
    ''' </summary>
    Private Function VertexPoints() As List(Of Global.Mivolor.Controls.Geometries.Point)
        Dim points As New List(Of Global.Mivolor.Controls.Geometries.Point)
        For i As Integer = 0 To _tempVertexesX.Count - 1
            points.Add(New Global.Mivolor.Controls.Geometries.Point(_tempVertexesX(i), _tempVertexesY(i)))
        Next
        Return points
    End Function

    ''' <summary>
    ''' corner 0 to 3 is UL, UR, LR, LL; the value is in the GIS projection.
    ''' </summary>
    Private Function GetCorner(ByVal viewIndex As Integer, ByVal total As Boolean, ByVal corner As Integer, ByVal y As Boolean) As Double
        ' An unknown view number yields 0 for every corner.
        Dim frame As MapFrame = GetFrame(viewIndex)
        If frame Is Nothing Then Return 0
        ' The frame's array holds x, y pairs in the order UL, UR, LR, LL, so corner 2 (LR) with y
        ' True reads element 2 * 2 + 1 = 5.
        Dim corners() As Double = If(total, frame.GetTotalCorners(), frame.GetVisibleCorners())
        Dim cx As Double = corners(2 * corner)
        Dim cy As Double = corners(2 * corner + 1)
        ' Converted in place from Mercator to the GIS projection.
        ToGIS(cx, cy)
        Return If(y, cy, cx)
    End Function

    Private Function GetReprojecter() As Reprojecter
        ' The GIS projection settings are read only when the reprojecter is built, so later
        ' changes take effect only after ShowSettings sets it back to Nothing.
        If _reprojecter Is Nothing Then _reprojecter = New Reprojecter(UserSettings.GISProjectionEPSG, UserSettings.GISProjectionParams)
        Return _reprojecter
    End Function

    Private Sub ToGIS(ByRef x As Double, ByRef y As Double)
        GetReprojecter().ReprojectFromMercator(x, y)
    End Sub

    Private Sub ToMercator(ByRef x As Double, ByRef y As Double)
        GetReprojecter().ReprojectToMercator(x, y)
    End Sub

    ''' <summary>
    ''' Keeps the projection that the settings named when the point was recorded, along with the
    ''' point itself.
    ''' </summary>
    Private Sub SetLastCoord(ByVal x As Double, ByVal y As Double)
        _lastCoord = New Coordinates()
        _lastCoord.X = x
        _lastCoord.Y = y
        _lastCoord.EPSG = UserSettings.GISProjectionEPSG
        _lastCoord.EPSGName = UserSettings.GISProjectionName
        _lastCoord.EPSGParams = UserSettings.GISProjectionParams
    End Sub

    ''' <summary>
    ''' A UserSettings property read by its name, for the settings numbered per view and per
    ''' layout (Synchronized3, PentaViewFrame2Mode...).
    ''' </summary>
    Friend Shared Function ReadSetting(ByVal name As String) As Object
        ' GetProperty returns Nothing for a name that UserSettings lacks, so an unknown name ends
        ' in a NullReferenceException here, while WriteSetting ignores it.
        Return GetType(UserSettings).GetProperty(name).GetValue(Nothing, Nothing)
    End Function

    ''' <summary>
    ''' A name with no matching property is skipped without an error.
    ''' </summary>
    Friend Shared Sub WriteSetting(ByVal name As String, ByVal value As Object)
        Dim setting As Reflection.PropertyInfo = GetType(UserSettings).GetProperty(name)
        If setting IsNot Nothing Then setting.SetValue(Nothing, value, Nothing)
    End Sub

    ''' <summary>
    ''' Matching is case-insensitive and accepts names or numbers: "round" gives Round and "0" gives
    ''' the value 0. Any text that does not parse, including an empty string, gives the fallback.
    ''' </summary>
    Private Shared Function ParseEnum(Of T As Structure)(ByVal value As String, ByVal fallback As T) As T
        Dim result As T
        If [Enum].TryParse(Of T)(value, True, result) Then Return result
        Return fallback
    End Function

    Private Shared Function NewPen(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer, ByVal a As Integer, ByVal dashCap As String, ByVal dashOffset As Integer, ByVal dashStyle As String, ByVal startCap As String, ByVal endCap As String, ByVal lineJoin As String, ByVal width As Integer) As Pen
        ' The pen starts with the colour and width; each style property below falls back to a
        ' default when its text does not parse.
        Dim pen As New Pen(Color.FromArgb(a, r, g, b), width)
        ' Defaults: flat dash caps, solid line, flat start and end caps, miter joins.
        pen.DashCap = ParseEnum(dashCap, Drawing2D.DashCap.Flat)
        pen.DashOffset = dashOffset
        pen.DashStyle = ParseEnum(dashStyle, Drawing2D.DashStyle.Solid)
        pen.StartCap = ParseEnum(startCap, Drawing2D.LineCap.Flat)
        pen.EndCap = ParseEnum(endCap, Drawing2D.LineCap.Flat)
        pen.LineJoin = ParseEnum(lineJoin, Drawing2D.LineJoin.Miter)
        Return pen
    End Function

    Private Shared Function NewHatchBrush(ByVal hatchType As String, ByVal backRed As Integer, ByVal backGreen As Integer, ByVal backBlue As Integer, ByVal backAlpha As Integer, ByVal foreRed As Integer, ByVal foreGreen As Integer, ByVal foreBlue As Integer, ByVal foreAlpha As Integer) As Brush
        Dim back As Color = Color.Transparent
        ' All three back components must be zero or more; one negative value, as in -1, -1, -1,
        ' keeps the transparent back, and backAlpha is then ignored.
        If backRed >= 0 AndAlso backGreen >= 0 AndAlso backBlue >= 0 Then back = Color.FromArgb(backAlpha, backRed, backGreen, backBlue)
        ' An unknown hatch name gives the Cross pattern.
        Return New Drawing2D.HatchBrush(ParseEnum(hatchType, Drawing2D.HatchStyle.Cross), Color.FromArgb(foreAlpha, foreRed, foreGreen, foreBlue), back)
    End Function

    ''' <summary>
    ''' The Filled* types fill the shape with the colour, the others draw its outline.
    ''' </summary>
    Private Shared Function NewSimpleSymbol(ByVal type As String, ByVal color As Color, ByVal width As Integer, ByVal height As Integer, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal rotation As Integer, ByVal scale As Integer) As Global.Mivolor.Controls.Symbol
        ' "FilledSquare" and "filledsquare" both count as filled, because the prefix test ignores
        ' case.
        Dim filled As Boolean = type.StartsWith("Filled", StringComparison.OrdinalIgnoreCase)
        ' Dropping the six-letter prefix leaves the shape name: "FilledSquare" gives Square. An
        ' unknown shape becomes a circle.
        Dim iconType As Global.Mivolor.Controls.SymbolIconType = ParseEnum(type.Substring(If(filled, 6, 0)), Global.Mivolor.Controls.SymbolIconType.Circle)
        Dim pens As New List(Of Pen)
        Dim brushes As New List(Of Brush)
        ' A filled symbol gets only a brush and an outlined one only a pen, both in the given
        ' colour.
        If filled Then brushes.Add(New SolidBrush(color)) Else pens.Add(New Pen(color))
        Dim symbol As Global.Mivolor.Controls.Symbol = New Global.Mivolor.Controls.SimpleSymbol(iconType, New Size(width, height), pens, brushes)
        ' A rotated symbol is rendered to a bitmap and becomes a bitmap symbol at full opacity,
        ' with the offset and scale applied there.
        If rotation <> 0 Then Return NewBitmapSymbol(symbol.GetBitmap(), offsetX, offsetY, rotation, 100, scale)
        symbol.Offset = New Point(offsetX, offsetY)
        symbol.Scale = scale
        Return symbol
    End Function

    ''' <summary>
    ''' The bitmap is turned by rotation degrees and made opacity percent opaque.
    ''' </summary>
    Private Shared Function NewBitmapSymbol(ByVal bitmap As Bitmap, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal rotation As Integer, ByVal opacity As Integer, ByVal scale As Integer) As Global.Mivolor.Controls.Symbol
        ' The square's side is the bitmap's diagonal, so the image fits at any angle: a 30 by 40
        ' bitmap has diagonal sqrt(900 + 1600) = 50, giving a 50 by 50 canvas.
        Dim side As Integer = CInt(Math.Ceiling(Math.Sqrt(bitmap.Width * bitmap.Width + bitmap.Height * bitmap.Height)))
        ' Without rotation the canvas keeps the bitmap's own size.
        If rotation = 0 Then side = 0
        ' Max keeps the canvas at least as large as the bitmap in each direction.
        Dim image As New Bitmap(Math.Max(side, bitmap.Width), Math.Max(side, bitmap.Height))
        Using g As Graphics = Graphics.FromImage(image)
            ' Moving the origin to the centre first makes the rotation turn the image about its
            ' middle rather than its corner.
            g.TranslateTransform(image.Width / 2.0F, image.Height / 2.0F)
            g.RotateTransform(rotation)
            Dim matrix As New Imaging.ColorMatrix()
            ' Matrix33 scales the alpha channel: opacity 50 gives 0.5, halving every pixel's
            ' alpha, and 100 leaves it unchanged.
            matrix.Matrix33 = opacity / 100.0F
            Using attributes As New Imaging.ImageAttributes()
                attributes.SetColorMatrix(matrix)
                ' The destination rectangle is centred on the moved origin: a 30 by 40 bitmap is
                ' drawn from (-15, -20).
                g.DrawImage(bitmap, New Rectangle(-bitmap.Width \ 2, -bitmap.Height \ 2, bitmap.Width, bitmap.Height), 0, 0, bitmap.Width, bitmap.Height, GraphicsUnit.Pixel, attributes)
            End Using
        End Using
        Dim symbol As Global.Mivolor.Controls.Symbol = New Global.Mivolor.Controls.BitmapSymbol(image)
        symbol.Offset = New Point(offsetX, offsetY)
        symbol.Scale = scale
        Return symbol
    End Function

    Private Shared Function CharacterBitmap(ByVal character As String, ByVal color As Color, ByVal fontName As String, ByVal fontStyle As String, ByVal size As Integer) As Bitmap
        ' Size is in pixels and at least 1; the style text can combine flags such as "Bold,
        ' Italic", and text that does not parse gives a regular font.
        Using font As New Font(fontName, Math.Max(size, 1), ParseEnum(fontStyle, Drawing.FontStyle.Regular), GraphicsUnit.Pixel)
            ' The canvas is twice the font size on each side, leaving room for glyph overhang:
            ' size 20 gives a 40 by 40 bitmap.
            Dim bitmap As New Bitmap(Math.Max(size, 1) * 2, Math.Max(size, 1) * 2)
            Using g As Graphics = Graphics.FromImage(bitmap), brush As New SolidBrush(color), format As New StringFormat()
                format.Alignment = StringAlignment.Center
                format.LineAlignment = StringAlignment.Center
                ' Centred both ways within the whole bitmap, so the character lands in the middle
                ' of the symbol.
                g.DrawString(character, font, brush, New RectangleF(0, 0, bitmap.Width, bitmap.Height), format)
            End Using
            Return bitmap
        End Using
    End Function

    ''' <summary>
    ''' Shows the views of a layout, gives each its mode and zoom as stored for that layout, and
    ''' puts the splitters where they were left, in percent of each container.
    ''' </summary>
    Private Sub SetLayout(ByVal layoutType As Layout)
        ' The views of the layout show the place that the viewer showed last, taken before the
        ' views' own ExtentChanged, as they switch modes, moves it.
        Dim place As Coordinates = If(_lastCoord, New Coordinates() With {.X = UserSettings.LastX, .Y = UserSettings.LastY})
        ' The flag is lowered only around the collapsing and splitter placement, so any
        ' SplitterMoved these raise is not written back as a user position.
        _allowSplitterMovedEvent = False
        Try
            ' Every panel is opened first, so each layout collapses only its own panels from the
            ' full five-view arrangement.
            SplitContainer1.Panel1Collapsed = False
            SplitContainer1.Panel2Collapsed = False
            SplitContainer2.Panel1Collapsed = False
            SplitContainer2.Panel2Collapsed = False
            SplitContainer3.Panel1Collapsed = False
            SplitContainer3.Panel2Collapsed = False
            SplitContainer4.Panel1Collapsed = False
            SplitContainer4.Panel2Collapsed = False
            Select Case layoutType
                ' Mono collapses two panels and shows ViewFrame3 alone.
                Case Ext.Layout.Mono
                    SplitContainer1.Panel1Collapsed = True
                    SplitContainer2.Panel2Collapsed = True
                    _activeviewframes = New MapFrame() {ViewFrame3}
                Case Ext.Layout.Dual
                    SplitContainer3.Panel2Collapsed = True
                    SplitContainer2.Panel2Collapsed = True
                    _activeviewframes = New MapFrame() {ViewFrame1, ViewFrame3}
                Case Ext.Layout.Tri
                    SplitContainer1.Panel1Collapsed = True
                    _activeviewframes = New MapFrame() {ViewFrame3, ViewFrame4, ViewFrame5}
                Case Ext.Layout.Tetra
                    SplitContainer2.Panel1Collapsed = True
                    _activeviewframes = New MapFrame() {ViewFrame1, ViewFrame2, ViewFrame4, ViewFrame5}
                ' Penta, and any layout value not named above, shows all five views with nothing
                ' collapsed.
                Case Else
                    _activeviewframes = New MapFrame() {ViewFrame1, ViewFrame2, ViewFrame3, ViewFrame4, ViewFrame5}
            End Select
            For Each split As SplitContainer In New SplitContainer() {SplitContainer1, SplitContainer2, SplitContainer3, SplitContainer4}
                ' The setting name joins layout and container, for example DualSplitContainer2;
                ' when no such setting exists the splitter stays where it is.
                Dim setting As Reflection.PropertyInfo = GetType(UserSettings).GetProperty(layoutType.ToString() & split.Name)
                If setting IsNot Nothing Then SetSplitterRatio(split, CDbl(setting.GetValue(Nothing, Nothing)))
            Next
        Finally
            ' Finally restores the flag even when reading a setting or placing a splitter throws.
            _allowSplitterMovedEvent = True
        End Try

        UserSettings.LayoutType = layoutType
        ' The first active frame is main by default; the loop below hands the role to the last
        ' frame in array order that opens in ORTHO mode.
        _lastViewClicked = _activeviewframes(0).ViewIndex
        For Each frame As MapFrame In _activeviewframes
            Dim name As String = layoutType.ToString() & "ViewFrame" & frame.ViewIndex
            ' Mode and zoom are read from settings such as TriViewFrame4Mode and
            ' TriViewFrame4Zoom. ViewFrame_ModeChanged compares against the same settings, so a
            ' report of the values just applied writes nothing.
            frame.SetMode(CStr(ReadSetting(name & "Mode")), CInt(ReadSetting(name & "Zoom")))
            If frame.Mode = "ORTHO" Then _lastViewClicked = frame.ViewIndex
        Next
        ' Exactly one layout item is checked, the one matching the layout just applied.
        SingleViewMenuItem.Checked = (layoutType = Ext.Layout.Mono)
        DualViewMenuItem.Checked = (layoutType = Ext.Layout.Dual)
        ThreeViewMenuItem.Checked = (layoutType = Ext.Layout.Tri)
        FourViewMenuItem.Checked = (layoutType = Ext.Layout.Tetra)
        PentaViewMenuItem.Checked = (layoutType = Ext.Layout.Penta)
        ' Re-centres the newly shown views on the earlier position and records it again as the
        ' last point.
        GoToCoord(place.X, place.Y)
        ' Raised last, after the views, splitters and main view are all in place.
        RaiseEvent LayoutChanged(layoutType.ToString())
    End Sub

    Private Shared Sub SetSplitterRatio(ByVal split As SplitContainer, ByVal percent As Double)
        ' A Vertical orientation splits left and right, so the width is the length being divided.
        Dim size As Integer = If(split.Orientation = Orientation.Vertical, split.Width, split.Height)
        ' For example, an 800 pixel wide container at 37.5 percent gives 300.
        Dim distance As Integer = CInt(size * percent / 100)
        ' A distance that would break either panel's minimum size is skipped, leaving the splitter
        ' where it was, as can happen in a very small control.
        If distance >= split.Panel1MinSize AndAlso distance <= size - split.Panel2MinSize - split.SplitterWidth Then split.SplitterDistance = distance
    End Sub

    ''' <summary>
    ''' Stores the position that the user gave a splitter, in percent, for the current layout.
    ''' </summary>
    Private Sub SplitContainer_SplitterMoved(ByVal sender As Object, ByVal e As SplitterEventArgs) Handles SplitContainer1.SplitterMoved, SplitContainer2.SplitterMoved, SplitContainer3.SplitterMoved, SplitContainer4.SplitterMoved
        ' SetLayout lowers the flag, so the positions it sets itself are not stored.
        If Not _allowSplitterMovedEvent Then Return
        Dim split As SplitContainer = CType(sender, SplitContainer)
        Dim size As Integer = If(split.Orientation = Orientation.Vertical, split.Width, split.Height)
        ' Stored as a percent of the container, so the layout looks the same at other sizes: 320
        ' of 800 pixels saves 40. A zero size, as with a collapsed control, stores nothing.
        If size > 0 Then WriteSetting(UserSettings.LayoutType.ToString() & split.Name, split.SplitterDistance * 100.0 / size)
    End Sub

    ''' <summary>
    ''' Applies what the settings dialog changed, and tells the host what it must know.
    ''' </summary>
    Private Sub ShowSettings()
        ' The table descriptions from the host are loaded into the form each time it opens.
        Using form As New SettingsForm()
            For Each tableinfo As String In _tableinfos
                form.AddTableInfo(tableinfo)
            Next
            If form.ShowDialog(Me) = DialogResult.OK Then
                ' A change to the data sources, licences or proxy rebuilds the shared loader for
                ' every view.
                If form.DatasourcesChanged OrElse form.LicenseListChanged OrElse form.ProxyChanged Then LoadDatasources()
                If form.LanguageChanged Then Fentafen.Mivolor.Controls.Translator.Language = UserSettings.Language
                ' Units go to all five frames, hidden ones included, so a later layout shows them
                ' in the new units.
                If form.MeasurementUnitsChanged Then PerformAction(_viewframes, Sub(f) f.SetUnits(UserSettings.MeasurementUnits))
                If form.GISProjectionChanged Then
                    ' Discarding the reprojecter makes the next conversion use the new GIS
                    ' projection before the host is told about it.
                    _reprojecter = Nothing
                    RaiseEvent ProjectionChanged(UserSettings.GISProjectionEPSG, UserSettings.GISProjectionName, UserSettings.GISProjectionParams)
                End If
                If form.SynchronizeViewsChanged Then RaiseEvent SynchronizeViewsChanged(UserSettings.SynchronizeViews)
                If form.TableChanged Then RaiseEvent TableForSavingChanged(UserSettings.SavingTable)
                If form.ColumnAreaChanged Then RaiseEvent FieldAreaForSavingChanged(UserSettings.SavingFieldArea)
                If form.ColumnBearingChanged Then RaiseEvent FieldBearingForSavingChanged(UserSettings.SavingFieldBearing)
                If form.ColumnDistanceChanged Then RaiseEvent FieldDistanceForSavingChanged(UserSettings.SavingFieldDistance)
                If form.ColumnElevationChanged Then RaiseEvent FieldElevationForSavingChanged(UserSettings.SavingFieldElevation)
                If form.ColumnHeightChanged Then RaiseEvent FieldHeightForSavingChanged(UserSettings.SavingFieldHeight)
                If form.ColumnXChanged Then RaiseEvent FieldXForSavingChanged(UserSettings.SavingFieldX)
                If form.ColumnYChanged Then RaiseEvent FieldYForSavingChanged(UserSettings.SavingFieldY)
            End If
        End Using
        ' Unchecked whether the dialog was confirmed or cancelled.
        SettingsButton.Checked = False
    End Sub

    ''' <summary>
    ''' Opens the data sources of the settings (a local library only with a valid licence) in one
    ''' loader that every view draws from.
    ''' </summary>
    Private Sub LoadDatasources()
        ' A new loader on each call; every frame receives this same instance.
        Dim loader As New CALTALOR.BDataLoader()
        Datasource.LoadDatasources(loader)
        PerformAction(_viewframes, Sub(f) f.SetDataLoader(loader))
    End Sub

    ''' <summary>
    ''' The table chosen for saving, "&lt;None&gt;" when none is.
    ''' </summary>
    Private Shared Function SavingTable() As String
        ' An empty setting reaches the host as the text "<None>", not as an empty string.
        If UserSettings.SavingTable = String.Empty Then Return "<None>"
        Return UserSettings.SavingTable
    End Function

    ''' <summary>
    ''' Draws the active views into one image as the layout places them.
    ''' </summary>
    Friend Function GetAllViewsBitmap() As Bitmap
        ' Positions are measured in the client coordinates of the panel that holds the splitters,
        ' so the image matches what is on screen.
        Dim panel As Control = toolStripContainer2.ContentPanel
        ' Bitmap sizes must be positive, so a collapsed panel still yields a 1 by 1 image.
        Dim image As New Bitmap(Math.Max(panel.Width, 1), Math.Max(panel.Height, 1))
        Using g As Graphics = Graphics.FromImage(image)
            ' White fills the gaps between views, such as splitters.
            g.Clear(Color.White)
            For Each frame As MapFrame In _activeviewframes
                ' The frame's top-left corner is taken to screen coordinates and back into the
                ' panel's, giving its place in the composite.
                Dim place As Point = panel.PointToClient(frame.PointToScreen(Point.Empty))
                ' The print setting also decides whether measurements appear in the exported
                ' image.
                Using view As Bitmap = frame.GetBitmap(UserSettings.PrintMeasurements)
                    g.DrawImage(view, place.X, place.Y, view.Width, view.Height)
                End Using
            Next
        End Using
        Return image
    End Function

    ''' <summary>
    ''' Saves the active views as laid out, in the format of the file type chosen.
    ''' </summary>
    Friend Sub ExportAllViews(ByVal fileName As String, ByVal fileType As ExtractFileType)
        Using image As Bitmap = GetAllViewsBitmap()
            Select Case fileType
                Case ExtractFileType.BMP
                    image.Save(fileName, Imaging.ImageFormat.Bmp)
                Case ExtractFileType.TIF
                    image.Save(fileName, Imaging.ImageFormat.Tiff)
                Case ExtractFileType.JPEG2000
                    ' GDI+ has no JPEG 2000 encoder: the image goes through GDAL's.
                    Dim temp As String = IO.Path.GetTempFileName()
                    image.Save(temp, Imaging.ImageFormat.Tiff)
                    ' GDAL's drivers must be registered before Open and GetDriverByName can find
                    ' them.
                    OSGeo.GDAL.Gdal.AllRegister()
                    Using source As OSGeo.GDAL.Dataset = OSGeo.GDAL.Gdal.Open(temp, OSGeo.GDAL.Access.GA_ReadOnly)
                        ' The copy is disposed at once so the output file is written and closed
                        ' before the temporary file is deleted.
                        OSGeo.GDAL.Gdal.GetDriverByName("JP2OpenJPEG").CreateCopy(fileName, source, 0, Nothing, Nothing, Nothing).Dispose()
                    End Using
                    IO.File.Delete(temp)
                Case Else
                    ' JPEG is the default for any file type not listed above.
                    image.Save(fileName, Imaging.ImageFormat.Jpeg)
            End Select
        End Using
    End Sub

    ''' <summary>
    ''' Reads the update descriptor (an UpdateFile as XML) from the path or URL that the machine
    ''' settings hold under "UpdateFile", and offers the installer when it names a newer version
    ''' than the host's. Verbose also reports the other outcomes; a failure is logged.
    ''' </summary>
    Private Sub CheckForUpdates(ByVal verbose As Boolean)
        ' Set before anything can fail, so a failed check also counts as done.
        _checkedNewVersionOnce = True
        Dim location As String = MachineSettings.ReadSetting("UpdateFile")
        Try
            ' A missing location is thrown into the same Catch, so it is logged like any other
            ' failure and reported only when verbose.
            If location = String.Empty Then Throw New InvalidOperationException("No update location is set.")
            Dim update As Fentafen.Mivolor.Licensing.UpdateFile
            ' WebClient.OpenRead accepts a web URL or a file path alike.
            Using client As New Net.WebClient(), stream As IO.Stream = client.OpenRead(location)
                update = CType(New Xml.Serialization.XmlSerializer(GetType(Fentafen.Mivolor.Licensing.UpdateFile)).Deserialize(stream), Fentafen.Mivolor.Licensing.UpdateFile)
            End Using
            ' Version compares component by component as numbers, so 2.10 is newer than 2.9; a
            ' malformed version string throws and ends in the Catch.
            If New Version(update.Version) > New Version(MachineSettings.ProductVersion) Then
                Dim text As String = String.Format("A new version of {0} is available: {1} (you have {2}).", MachineSettings.ProductName, update.Version, MachineSettings.ProductVersion)
                If Not String.IsNullOrEmpty(update.WhatsNew) Then text &= vbCrLf & vbCrLf & update.WhatsNew
                ' The installer path from the descriptor is started only after the user answers
                ' Yes.
                If MessageBox.Show(text & vbCrLf & vbCrLf & "Download it now?", "New version", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then Process.Start(update.InstallerPath)
            ElseIf verbose Then
                MessageBox.Show(String.Format("{0} {1} is the latest version.", MachineSettings.ProductName, MachineSettings.ProductVersion), "Update", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            ' Every failure is logged; the user sees a message only for a check started from the
            ' menu.
            Logger.WriteException(ex)
            If verbose Then MessageBox.Show("The update information could not be read: " & ex.Message, "Update", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
#End Region

#Region "Event handlers"
    ''' <summary>
    ''' The order matters: logging first, then language and units, then the data loader, so the
    ''' frames have a loader before SetLayout gives them their modes.
    ''' </summary>
    Private Sub MultiMapFrame_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' The licensing log (in the preferences folder) is open while the viewer runs.
        Fentafen.Mivolor.Licensing.Preferences.CreateDefaultPreferencesPath()
        Fentafen.Mivolor.Licensing.Logger.OpenFile()
        Fentafen.Mivolor.Licensing.Logger.WriteStartupLog()
        ' The interface language comes from the settings before any view is shown.
        Fentafen.Mivolor.Controls.Translator.Language = UserSettings.Language
        PerformAction(_viewframes, Sub(f) f.SetUnits(UserSettings.MeasurementUnits))
        LoadDatasources()
        ' The stored layout activates its views; until this call no view counts as active.
        SetLayout(UserSettings.LayoutType)
        ' Reloading overlays is offered only while the overlay button is down.
        ReloadOverlaysButton.Enabled = OverlayButton.Checked
        ' The quiet check at start shows a message only when a newer version exists, and is
        ' skipped when no update location is configured.
        If Not _checkedNewVersionOnce AndAlso MachineSettings.ReadSetting("UpdateFile") <> String.Empty Then CheckForUpdates(False)
    End Sub

    Private Sub SingleViewMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SingleViewMenuItem.Click
        ' Each layout item applies its layout through SetLayout, which also updates the check
        ' marks of all five items.
        SetLayout(Ext.Layout.Mono)
    End Sub

    Private Sub DualViewMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DualViewMenuItem.Click
        SetLayout(Ext.Layout.Dual)
    End Sub

    Private Sub ThreeViewMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ThreeViewMenuItem.Click
        SetLayout(Ext.Layout.Tri)
    End Sub

    Private Sub FourViewMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles FourViewMenuItem.Click
        SetLayout(Ext.Layout.Tetra)
    End Sub

    Private Sub PentaViewMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PentaViewMenuItem.Click
        SetLayout(Ext.Layout.Penta)
    End Sub

    ''' <summary>
    ''' The host overlays its vector layers only while the button is down; reloading them makes
    ''' sense only then.
    ''' </summary>
    Private Sub OverlayButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OverlayButton.Click
        ' The reload button follows the overlay button's state, and the host learns whether it may
        ' draw its overlays.
        ReloadOverlaysButton.Enabled = OverlayButton.Checked
        RaiseEvent OverlaysPermissionChanged(OverlayButton.Checked)
    End Sub

    Private Sub ReloadOverlaysButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ReloadOverlaysButton.Click
        ' Unchecked straight away so the reload button behaves as a push button rather than a
        ' toggle.
        ReloadOverlaysButton.Checked = False
        RaiseEvent ReloadOverlaysClicked()
    End Sub

    Private Sub SettingsButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SettingsButton.Click
        ShowSettings()
    End Sub

    Private Sub StartSavingMeasurementsMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles StartSavingMeasurementsMenuItem.Click
        ' The check state is toggled here, and the caption changes with it between start and stop.
        StartSavingMeasurementsMenuItem.Checked = Not StartSavingMeasurementsMenuItem.Checked
        StartSavingMeasurementsMenuItem.Text = If(StartSavingMeasurementsMenuItem.Checked, "Stop saving measurements", "Start saving measurements")
        RaiseEvent SaveButtonChanged(StartSavingMeasurementsMenuItem.Checked)
    End Sub

    Private Sub ExportAllViewsMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ExportAllViewsMenuItem.Click
        Using dialog As New SaveFileDialog()
            ' The filter order follows ExtractFileType.
            dialog.Filter = "JPEG (*.jpg)|*.jpg|BMP (*.bmp)|*.bmp|TIFF (*.tif)|*.tif|JPEG 2000 (*.jp2)|*.jp2"
            ' FilterIndex counts from 1, so subtracting 1 gives the ExtractFileType value: the
            ' first filter maps to 0.
            If dialog.ShowDialog(Me) = DialogResult.OK Then ExportAllViews(dialog.FileName, CType(dialog.FilterIndex - 1, ExtractFileType))
        End Using
    End Sub

    Private Sub PrintAllViewsMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PrintAllViewsMenuItem.Click
        Using dialog As New PrintDialog()
            ' Printing goes through the same document as the preview and page setup, so the page
            ' settings chosen there apply.
            dialog.Document = MivolorPrintDocument1
            If dialog.ShowDialog(Me) = DialogResult.OK Then MivolorPrintDocument1.Print()
        End Using
    End Sub

    Private Sub PrintAllViewsPreviewMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PrintAllViewsPreviewMenuItem.Click
        ' Mono's preview leaves its own controller on the document, which a later Print would then
        ' only preview; .NET puts the earlier one back itself.
        Dim controller As Drawing.Printing.PrintController = MivolorPrintDocument1.PrintController
        Using dialog As New PrintPreviewDialog()
            dialog.Document = MivolorPrintDocument1
            dialog.ShowDialog(Me)
        End Using
        ' Puts back the controller saved before the preview.
        MivolorPrintDocument1.PrintController = controller
    End Sub

    Private Sub PageSetupMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PageSetupMenuItem.Click
        Using dialog As New PageSetupDialog()
            dialog.Document = MivolorPrintDocument1
            dialog.ShowDialog(Me)
        End Using
    End Sub

    Private Sub MivolorPrintDocument1_BeginPrint(ByVal sender As Object, ByVal e As Drawing.Printing.PrintEventArgs) Handles MivolorPrintDocument1.BeginPrint
        ' Each print run or preview starts from the first active view.
        _pagecounter = 0
    End Sub

    ''' <summary>
    ''' One active view per page, fitted in the margins, with the texts that the print settings ask
    ''' for below it.
    ''' </summary>
    Private Sub MivolorPrintDocument1_PrintPage(ByVal sender As Object, ByVal e As Drawing.Printing.PrintPageEventArgs) Handles MivolorPrintDocument1.PrintPage
        ' With no active views nothing is drawn and HasMorePages stays False, so the job ends.
        If _pagecounter >= _activeviewframes.Length Then Return
        Dim frame As MapFrame = _activeviewframes(_pagecounter)
        Dim lines As New List(Of String)
        If UserSettings.PrintImageProperties Then lines.Add(frame.GetImageProperties())
        If UserSettings.PrintShootDate Then lines.Add(frame.GetShootDate())
        If UserSettings.PrintImageVisibleExtent Then
            Dim vi As Integer = frame.ViewIndex
            ' Up to three decimals with a point separator: 1234.5 prints as "1234.5" and 0.12345
            ' as "0.123".
            lines.Add(String.Format(_numberFormat_EnUS, "UL {0:0.###} {1:0.###}  UR {2:0.###} {3:0.###}  LR {4:0.###} {5:0.###}  LL {6:0.###} {7:0.###}", GetVisibleULx(vi), GetVisibleULy(vi), GetVisibleURx(vi), GetVisibleURy(vi), GetVisibleLRx(vi), GetVisibleLRy(vi), GetVisibleLLx(vi), GetVisibleLLy(vi)))
        End If
        ' Empty texts are dropped so they leave no blank lines.
        Dim text As String = String.Join(vbCrLf, lines.Where(Function(l) Not String.IsNullOrEmpty(l)).ToArray())
        Dim area As Rectangle = e.MarginBounds
        Using font As New Font("Arial", 8)
            ' Height of the text wrapped to the margin width, plus a 4-point gap below the image;
            ' no text means no space is reserved.
            Dim textHeight As Integer = If(text = String.Empty, 0, CInt(e.Graphics.MeasureString(text, font, area.Width).Height) + 4)
            Using image As Bitmap = frame.GetBitmap(UserSettings.PrintMeasurements)
                ' The smaller ratio keeps the aspect: area 700 by 1000, text 20 and image 1400 by
                ' 800 give min(0.5, 1.225) = 0.5, so the image prints 700 by 400.
                Dim scale As Double = Math.Min(area.Width / image.Width, (area.Height - textHeight) / image.Height)
                e.Graphics.DrawImage(image, area.Left, area.Top, CInt(image.Width * scale), CInt(image.Height * scale))
                ' The text sits 4 points under the scaled image, inside the space reserved for it.
                If textHeight > 0 Then e.Graphics.DrawString(text, font, Brushes.Black, New RectangleF(area.Left, area.Top + CSng(image.Height * scale) + 4, area.Width, textHeight))
            End Using
        End Using
        _pagecounter += 1
        ' One page per active view, in the layout's order.
        e.HasMorePages = _pagecounter < _activeviewframes.Length
    End Sub

    Private Sub AboutMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AboutMenuItem.Click
        Dim text As String = String.Format("{0}{1}Version {2}", MachineSettings.ProductName, vbCrLf, MachineSettings.ProductVersion)
        ' The host description is added only when SetPluginType has given a non-empty one.
        If Not String.IsNullOrEmpty(_pluginType) Then text &= vbCrLf & "Plug-in for " & _pluginType
        MessageBox.Show(text, "About " & MachineSettings.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub UpdateMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles UpdateMenuItem.Click
        CheckForUpdates(True)
    End Sub

    ''' <summary>
    ''' One tool at a time in every active view; a second click on its button puts it down. The
    ''' rubber clears the measurements and picks no tool.
    ''' </summary>
    Private Sub ToolButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LocationButton.Click, DistanceButton.Click, HeightButton.Click, GroundLengthButton.Click, BearingButton.Click, AreaButton.Click, ElevationButton.Click, FacadeAreaButton.Click, DiagonalButton.Click, RubberButton.Click
        Dim button As ToolStripButton = CType(sender, ToolStripButton)
        ' The button's name minus "Button" is the tool name: DistanceButton gives "Distance",
        ' RubberButton gives "Rubber".
        Dim tool As String = button.Name.Replace("Button", String.Empty)
        If tool = "Rubber" Then
            ' The rubber clears the measurements of all five views and leaves the selected tool as
            ' it is.
            PerformAction(_viewframes, Sub(f) f.ClearMeasurements())
            Return
        End If
        ' A second click on the current tool's button selects no tool.
        If tool = _lastButton Then tool = Nothing
        _lastButton = tool
        For Each item As ToolStripItem In ToolStrip2.Items
            ' The rubber, overlay, reload and settings buttons are not tools, so their check
            ' states are left alone.
            If TypeOf item Is ToolStripButton AndAlso item IsNot RubberButton AndAlso item IsNot OverlayButton AndAlso item IsNot ReloadOverlaysButton AndAlso item IsNot SettingsButton Then
                ' At most one tool button stays checked, and none when the tool was just
                ' deselected.
                CType(item, ToolStripButton).Checked = (item Is button AndAlso tool IsNot Nothing)
            End If
        Next
        ' Every frame is told: active views get the tool and hidden views get Nothing, so a view
        ' hidden later has no tool left selected.
        PerformAction(_viewframes, Sub(f) f.SelectTool(If(Array.IndexOf(_activeviewframes, f) >= 0, tool, Nothing)))
    End Sub

    Private Sub ViewFrame_Enter(ByVal sender As Object, ByVal e As EventArgs) Handles ViewFrame1.Enter, ViewFrame2.Enter, ViewFrame3.Enter, ViewFrame4.Enter, ViewFrame5.Enter
        ' The view that gets focus becomes the main view, whose extent sets the last point and the
        ' saved position.
        _lastViewClicked = CType(sender, MapFrame).ViewIndex
    End Sub

    ''' <summary>
    ''' Passes the extent on in the GIS projection; a synchronized view takes the other
    ''' synchronized views to its centre.
    ''' </summary>
    Private Sub ViewFrame_ExtentChanged(ByVal ULx As Double, ByVal ULy As Double, ByVal URx As Double, ByVal URy As Double, ByVal LRx As Double, ByVal LRy As Double, ByVal LLx As Double, ByVal LLy As Double, ByVal x As Double, ByVal y As Double, ByVal ViewIndex As Integer) Handles ViewFrame1.ExtentChanged, ViewFrame2.ExtentChanged, ViewFrame3.ExtentChanged, ViewFrame4.ExtentChanged, ViewFrame5.ExtentChanged
        ' Events from views the layout hides are dropped entirely.
        If Not IsViewActive(ViewIndex) Then Return
        ' CenterAt on the other views can raise their own ExtentChanged in turn; with the flag
        ' raised those nested calls skip this block, so the views do not re-centre each other in a
        ' loop, but they still go on to report their extents to the host.
        If Not _synchronizing AndAlso IsViewSynchronized(ViewIndex) Then
            _synchronizing = True
            Try
                For Each frame As MapFrame In _activeviewframes
                    ' x and y are still Mercator here, the units CenterAt takes, which is why
                    ' synchronizing happens before the conversion below.
                    If frame.ViewIndex <> ViewIndex AndAlso IsViewSynchronized(frame.ViewIndex) Then frame.CenterAt(x, y)
                Next
            Finally
                _synchronizing = False
            End Try
        End If
        ' From here on every coordinate is in the GIS projection, as the host expects.
        ToGIS(ULx, ULy)
        ToGIS(URx, URy)
        ToGIS(LRx, LRy)
        ToGIS(LLx, LLy)
        ToGIS(x, y)
        ' Only the main view moves the last point; its position is also stored as LastX and LastY,
        ' which SetLayout uses on the next start.
        If IsViewMain(ViewIndex) Then
            SetLastCoord(x, y)
            UserSettings.LastX = x
            UserSettings.LastY = y
        End If
        RaiseEvent ExtentChanged(ULx, ULy, URx, URy, LRx, LRy, LLx, LLy, x, y, ViewIndex)
    End Sub

    ''' <summary>
    ''' The point is saved in the projection chosen in the settings (spherical Mercator, WGS84
    ''' longitude and latitude, or the GIS projection); the GIS gets it in its own projection.
    ''' </summary>
    Private Sub ViewFrame_LocationMeasured(ByVal x As Double, ByVal y As Double, ByVal ViewIndex As Integer) Handles ViewFrame1.LocationMeasured, ViewFrame2.LocationMeasured, ViewFrame3.LocationMeasured, ViewFrame4.LocationMeasured, ViewFrame5.LocationMeasured
        ' The GIS copy is taken before x and y are overwritten by the chosen projection.
        Dim gisX As Double = x
        Dim gisY As Double = y
        ToGIS(gisX, gisY)
        ' Any value other than the two below leaves x and y in Mercator metres.
        Select Case UserSettings.SaveLocationProjection
            Case "WGS84LatLon"
                ' Inverse spherical Mercator on the sphere of radius 6378137: x = 6378137 is 1
                ' radian, about 57.2958 degrees of longitude; y = 0 gives 2 * atan(1) - pi / 2 =
                ' 0, the equator.
                Dim lon As Double = x / 6378137 * rad2deg
                y = rad2deg * (2 * Math.Atan(Math.Exp(y / 6378137)) - Math.PI / 2)
                x = lon
            Case "Other"
                x = gisX
                y = gisY
        End Select
        ' Raised whether or not saving is on.
        RaiseEvent LocationMeasured(x, y)
        If SaveButtonChecked Then
            RaiseEvent LocationXMeasured(x, SavingTable(), UserSettings.SavingFieldX)
            RaiseEvent LocationYMeasured(y, SavingTable(), UserSettings.SavingFieldY)
        End If
        ' The host's selected point uses the GIS projection, whatever the saving projection is.
        RaiseEvent SelectedPointChanged(gisX, gisY)
    End Sub

    ''' <summary>
    ''' A finished measurement goes to the host with the table and field chosen for its kind, while
    ''' saving is on.
    ''' </summary>
    Private Sub ViewFrame_Measured(ByVal kind As String, ByVal measure As Double, ByVal ViewIndex As Integer) Handles ViewFrame1.Measured, ViewFrame2.Measured, ViewFrame3.Measured, ViewFrame4.Measured, ViewFrame5.Measured
        ' Measurements reach the host only while saving is switched on.
        If Not SaveButtonChecked Then Return
        ' Kinds not listed here raise no event.
        Select Case kind
            Case "Area"
                RaiseEvent AreaMeasured(measure, SavingTable(), UserSettings.SavingFieldArea)
            Case "Distance"
                RaiseEvent DistanceMeasured(measure, SavingTable(), UserSettings.SavingFieldDistance)
            Case "Height"
                RaiseEvent HeightMeasured(measure, SavingTable(), UserSettings.SavingFieldHeight)
            Case "Elevation"
                RaiseEvent ElevationMeasured(measure, SavingTable(), UserSettings.SavingFieldElevation)
            Case "Bearing"
                RaiseEvent BearingMeasured(measure, SavingTable(), UserSettings.SavingFieldBearing)
        End Select
    End Sub

    Private Sub ViewFrame_ObliqueLoaded(ByVal id As String, ByVal width As Integer, ByVal height As Integer, ByVal ULx As Double, ByVal ULy As Double, ByVal URx As Double, ByVal URy As Double, ByVal LLx As Double, ByVal LLy As Double, ByVal LRx As Double, ByVal LRy As Double, ByVal ViewIndex As Integer) Handles ViewFrame1.ObliqueLoaded, ViewFrame2.ObliqueLoaded, ViewFrame3.ObliqueLoaded, ViewFrame4.ObliqueLoaded, ViewFrame5.ObliqueLoaded
        ' The corners arrive in the order UL, UR, LL, LR and are passed on in that order after
        ' conversion.
        ToGIS(ULx, ULy)
        ToGIS(URx, URy)
        ToGIS(LLx, LLy)
        ToGIS(LRx, LRy)
        RaiseEvent ObliqueLoaded(id, width, height, ULx, ULy, URx, URy, LLx, LLy, LRx, LRy, ViewIndex)
    End Sub

    ''' <summary>
    ''' The mode and zoom that the user gives a view are kept for the layout.
    ''' </summary>
    Private Sub ViewFrame_ModeChanged(ByVal mode As String, ByVal zoom As Integer, ByVal ViewIndex As Integer) Handles ViewFrame1.ModeChanged, ViewFrame2.ModeChanged, ViewFrame3.ModeChanged, ViewFrame4.ModeChanged, ViewFrame5.ModeChanged
        ' Mode and zoom changes of hidden views are neither stored nor reported.
        If Not IsViewActive(ViewIndex) Then Return
        ' The setting names combine layout and view, for example TriViewFrame4Mode and
        ' TriViewFrame4Zoom.
        Dim name As String = UserSettings.LayoutType.ToString() & "ViewFrame" & ViewIndex
        ' Storing and raising only on a real change means a view that reports its current values
        ' causes no write and no event.
        If CStr(ReadSetting(name & "Mode")) <> mode Then
            WriteSetting(name & "Mode", mode)
            RaiseEvent ModeChanged(mode, ViewIndex)
        End If
        ' Zoom is checked apart from mode, so a change of both raises ModeChanged and then
        ' ZoomChanged.
        If CInt(ReadSetting(name & "Zoom")) <> zoom Then
            WriteSetting(name & "Zoom", zoom)
            RaiseEvent ZoomChanged(zoom, ViewIndex)
        End If
    End Sub
#End Region

End Class
