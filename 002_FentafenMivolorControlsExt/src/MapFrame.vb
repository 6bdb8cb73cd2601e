''' <summary>
''' One view of MultiMapFrame: a Map with the view's mode ("ORTHO", "NORTH", "SOUTH", "EAST" or
''' "WEST") and zoom, its imagery from the data sources, the host's vector layers and the measuring
''' tools. Coordinates in and out are in spherical Mercator, the Map's world; MultiMapFrame turns
''' them into the GIS projection. The layers, oblique images and tools that need WPF are made only
''' in the methods that use them, so that the view also opens where WPF is missing.
''' </summary>
Public Class MapFrame
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' The visible corners in the order UL, UR, LR, LL, then the centre.
    ''' </summary>
    Public Event ExtentChanged(ByVal ULx As Double, ByVal ULy As Double, ByVal URx As Double, ByVal URy As Double, ByVal LRx As Double, ByVal LRy As Double, ByVal LLx As Double, ByVal LLy As Double, ByVal x As Double, ByVal y As Double, ByVal ViewIndex As Integer)
    Public Event LocationMeasured(ByVal x As Double, ByVal y As Double, ByVal ViewIndex As Integer)
    ''' <summary>
    ''' A finished measurement; kind is Area, Distance, Height, Elevation or Bearing.
    ''' </summary>
    Public Event Measured(ByVal kind As String, ByVal measure As Double, ByVal ViewIndex As Integer)
    ''' <summary>
    ''' A new oblique image: its id, full size and corners in the order UL, UR, LL, LR.
    ''' </summary>
    Public Event ObliqueLoaded(ByVal id As String, ByVal width As Integer, ByVal height As Integer, ByVal ULx As Double, ByVal ULy As Double, ByVal URx As Double, ByVal URy As Double, ByVal LLx As Double, ByVal LLy As Double, ByVal LRx As Double, ByVal LRy As Double, ByVal ViewIndex As Integer)
    ''' <summary>
    ''' The user gave the view another mode or zoom.
    ''' </summary>
    Public Event ModeChanged(ByVal mode As String, ByVal zoom As Integer, ByVal ViewIndex As Integer)

    Friend Const MeasurementsLayerName As String = "Measurements"
    Private Shared ReadOnly Modes() As String = {"ORTHO", "NORTH", "SOUTH", "EAST", "WEST"}

    Private WithEvents _map As Global.Mivolor.Controls.Map
    Private WithEvents _menu As ContextMenuStrip
    Private WithEvents _synchronizedItem As ToolStripMenuItem
    Private _viewIndex As Integer = 1
    Private _mode As String = "ORTHO"
    Private _changingMode As Boolean
    Private _units As String = "Meters"
    Private _loader As CALTALOR.BDataLoader
    Private _tool As Global.Fentafen.Mivolor.Controls.IMapButton
    Private _measurements As Global.Mivolor.Controls.Layer
    Private _tileLayers As New List(Of Global.Mivolor.Controls.Layer)
    Private _autoTransformLayers As New List(Of String)
    Private _lastMapMode As Global.Mivolor.Controls.MapMode
    Private _lastImage As Object
    ''' <summary>
    ''' The base length of the facade being measured.
    ''' </summary>
    Private _facadeBase As Double

    Public Sub New()
        _map = New Global.Mivolor.Controls.Map()
        _map.Dock = DockStyle.Fill
        _map.NotifyEvent = AddressOf Logger.NotifyEvent
        _menu = New ContextMenuStrip()
        _menu.Items.Add("Go to coordinate...", Nothing, AddressOf GoToCoordinateItem_Click)
        _menu.Items.Add("Base layers...", Nothing, AddressOf BaseLayersItem_Click)
        _menu.Items.Add("Overlay layers...", Nothing, AddressOf OverlayLayersItem_Click)
        _synchronizedItem = New ToolStripMenuItem("Synchronized with the other views")
        _synchronizedItem.CheckOnClick = True
        _menu.Items.Add(_synchronizedItem)
        _map.ContextMenuStrip = _menu
        _map.AddSprite(New Global.Mivolor.Controls.ZoomBarSprite(_map, 10, 10))
        _map.AddSprite(New Global.Mivolor.Controls.NorthCompassSprite(_map, 45, 10))
        _map.AddSprite(New Global.Mivolor.Controls.ChangeOrientationSprite(_map, 10, 10, True, False))
        Controls.Add(_map)
    End Sub

#Region "Properties"
    Public Property ViewIndex() As Integer
        Get
            Return _viewIndex
        End Get
        Set(ByVal value As Integer)
            _viewIndex = value
        End Set
    End Property

    Public ReadOnly Property Mode() As String
        Get
            Return _mode
        End Get
    End Property

    ''' <summary>
    ''' "DISCRETE" while an oblique image is shown, else "MOSAIC".
    ''' </summary>
    Public ReadOnly Property ViewType() As String
        Get
            If _map.View = Global.Mivolor.Controls.ViewType.Discrete Then Return "DISCRETE"
            Return "MOSAIC"
        End Get
    End Property

    Public ReadOnly Property Map() As Global.Mivolor.Controls.Map
        Get
            Return _map
        End Get
    End Property
#End Region

#Region "View"
    ''' <summary>
    ''' ORTHO shows the mosaic; the other modes show the oblique image that looks at the centre of
    ''' the view from that side. An unknown mode counts as ORTHO.
    ''' </summary>
    Friend Sub SetMode(ByVal mode As String, ByVal zoom As Integer)
        If Array.IndexOf(Modes, UCase(mode)) < 0 Then mode = "ORTHO"
        _mode = UCase(mode)
        Dim center() As Double = GetCenter()
        ShowMode(center(0), center(1))
        Dim offset As Integer = If(_map.View = Global.Mivolor.Controls.ViewType.Discrete, 15, 0)
        _map.SetOrthoZoom(Math.Max(_map.MinimumZoom + offset, Math.Min(_map.MaximumZoom + offset, zoom)), False)
        CheckExtent()
    End Sub

    ''' <summary>
    ''' Centres the view on a world point; an oblique view takes the image that shows it.
    ''' </summary>
    Friend Sub CenterAt(ByVal x As Double, ByVal y As Double)
        If _mode <> "ORTHO" Then ShowMode(x, y)
        _map.CenterAt(New Global.Fentafen.Mivolor.XY(x, y))
        CheckExtent()
    End Sub

    Private Sub ShowMode(ByVal x As Double, ByVal y As Double)
        _changingMode = True
        Try
            If _mode = "ORTHO" Then
                _map.DiscreteImageInfo = Nothing
                _map.Orientation = Global.Mivolor.Controls.OrientationType.Ortho
            Else
                _map.Orientation = CType([Enum].Parse(GetType(Global.Mivolor.Controls.OrientationType), _mode, True), Global.Mivolor.Controls.OrientationType)
                LoadOblique(x, y)
            End If
        Finally
            _changingMode = False
        End Try
    End Sub

    ''' <summary>
    ''' Shows the oblique image of the data sources that looks at the point in the view's
    ''' orientation; without one the view stays as it is.
    ''' </summary>
    Private Sub LoadOblique(ByVal x As Double, ByVal y As Double)
        If _loader Is Nothing Then Return
        Dim image As CALTALOR.BDiscreteImage = Nothing
        Dim orientation As CALTALOR.BLorientation = CType([Enum].Parse(GetType(CALTALOR.BLorientation), "BLO_" & StrConv(_mode, VbStrConv.ProperCase)), CALTALOR.BLorientation)
        Dim result As CALTALOR.BLerror = _loader.LoadDiscreteImage(image, x, y, _map.Projection.Name, orientation, CStr(MultiMapFrame.ReadSetting("BaseLayersDateFilter" & _viewIndex)))
        If result = CALTALOR.BLerror.BL_SUCCESS Then
            _map.DiscreteImageInfo = New Global.Mivolor.Controls.DiscreteImageInfo(image)
        Else
            Logger.WriteEntry(String.Format("View {0}: no {1} oblique image at {2}, {3} ({4})", _viewIndex, _mode, x, y, result), Logger.LogLevels.Information)
        End If
    End Sub

    ''' <summary>
    ''' Raises ExtentChanged, and ObliqueLoaded first when the image changed, if the view moved
    ''' since the last call. Every change of the Map's state gives it a new MapMode.
    ''' </summary>
    Private Sub CheckExtent()
        If _map.MapMode Is _lastMapMode Then Return
        _lastMapMode = _map.MapMode
        If _map.DiscreteImageInfo IsNot _lastImage Then
            _lastImage = _map.DiscreteImageInfo
            If _lastImage IsNot Nothing Then RaiseObliqueLoaded()
        End If
        Dim corners() As Double = GetVisibleCorners()
        Dim center() As Double = GetCenter()
        RaiseEvent ExtentChanged(corners(0), corners(1), corners(2), corners(3), corners(4), corners(5), corners(6), corners(7), center(0), center(1), _viewIndex)
    End Sub

    Private Sub RaiseObliqueLoaded()
        For Each name As String In _autoTransformLayers
            TransformFeatures(name)
        Next
        Dim info As Global.Mivolor.Controls.DiscreteImageInfo = _map.DiscreteImageInfo
        Dim size As Size = ImageSize(info)
        Dim corners() As Double = GetTotalCorners()
        RaiseEvent ObliqueLoaded(info.ObliqueID, size.Width, size.Height, corners(0), corners(1), corners(2), corners(3), corners(6), corners(7), corners(4), corners(5), _viewIndex)
    End Sub

    ''' <summary>
    ''' The oblique image's size in its own full-resolution pixels.
    ''' </summary>
    Private Shared Function ImageSize(ByVal info As Global.Mivolor.Controls.DiscreteImageInfo) As Size
        Dim size As Size = info.GetCurrentSize(0)
        Dim ratio As Integer = Global.Mivolor.Controls.DiscreteImageInfo.GetObliqueZoomRatio(0)
        Return New Size(size.Width * ratio, size.Height * ratio)
    End Function

    Private Function GetCenter() As Double()
        Return WorldPoints(New Point(_map.Width \ 2, _map.Height \ 2))
    End Function

    ''' <summary>
    ''' UL, UR, LR and LL of the view as x, y pairs; NaN where an oblique image does not reach.
    ''' </summary>
    Friend Function GetVisibleCorners() As Double()
        Dim w As Integer = _map.Width
        Dim h As Integer = _map.Height
        Return WorldPoints(New Point(0, 0), New Point(w, 0), New Point(w, h), New Point(0, h))
    End Function

    ''' <summary>
    ''' The corners of the whole oblique image, in the same order; in the mosaic, the view's.
    ''' </summary>
    Friend Function GetTotalCorners() As Double()
        Dim info As Global.Mivolor.Controls.DiscreteImageInfo = _map.DiscreteImageInfo
        If info Is Nothing Then Return GetVisibleCorners()
        Dim size As Size = ImageSize(info)
        Dim result(7) As Double
        Dim pixels() As Point = {New Point(0, 0), New Point(size.Width, 0), New Point(size.Width, size.Height), New Point(0, size.Height)}
        For i As Integer = 0 To 3
            Dim world As Global.Fentafen.Mivolor.XY = info.TransformPointToWorld(New Global.Fentafen.Mivolor.XY(pixels(i).X, pixels(i).Y), _map.Projection.Name)
            result(2 * i) = If(world Is Nothing, Double.NaN, world.X)
            result(2 * i + 1) = If(world Is Nothing, Double.NaN, world.Y)
        Next
        Return result
    End Function

    Private Function WorldPoints(ByVal ParamArray screenPoints() As Point) As Double()
        Dim result(2 * screenPoints.Length - 1) As Double
        For i As Integer = 0 To screenPoints.Length - 1
            Dim world As Global.Fentafen.Mivolor.XY = _map.MapMode.TransformFromScreenToWorld(screenPoints(i))
            result(2 * i) = If(world Is Nothing, Double.NaN, world.X)
            result(2 * i + 1) = If(world Is Nothing, Double.NaN, world.Y)
        Next
        Return result
    End Function

    ''' <summary>
    ''' The oblique image's id and orientation, or the mosaic's zoom, for printing.
    ''' </summary>
    Friend Function GetImageProperties() As String
        If _map.DiscreteImageInfo Is Nothing Then Return String.Format("View {0}: {1}, zoom {2}", _viewIndex, _mode, _map.Zoom)
        Return String.Format("View {0}: {1} image {2}, zoom {3}", _viewIndex, _mode, _map.DiscreteImageInfo.ObliqueID, _map.Zoom)
    End Function

    ''' <summary>
    ''' The shoot dates of the imagery at the centre of the view, as its base layer reports them,
    ''' for printing.
    ''' </summary>
    Friend Function GetShootDate() As String
        Dim layer As Global.Mivolor.Controls.MossaicImageryLayer = _tileLayers.OfType(Of Global.Mivolor.Controls.MossaicImageryLayer)().FirstOrDefault()
        If layer Is Nothing Then Return String.Empty
        Dim center() As Double = GetCenter()
        Dim lon As Double = center(0) / 6378137 * 180 / Math.PI
        Dim lat As Double = (2 * Math.Atan(Math.Exp(center(1) / 6378137)) - Math.PI / 2) * 180 / Math.PI
        Dim copyright As String = Nothing
        Dim minDate As String = Nothing
        Dim maxDate As String = Nothing
        layer.GetCopyright(_map.MapMode, copyright, minDate, maxDate, _map.Zoom, lon, lat)
        If String.IsNullOrEmpty(minDate) Then Return String.Empty
        Return "Shoot date: " & If(minDate = maxDate, minDate, minDate & " - " & maxDate)
    End Function

    ''' <summary>
    ''' The view as a bitmap of its size, with or without the measurements drawn on it.
    ''' </summary>
    Friend Function GetBitmap(ByVal withMeasurements As Boolean) As Bitmap
        Dim bitmap As New Bitmap(Math.Max(_map.Width, 1), Math.Max(_map.Height, 1))
        Dim shown As Boolean = (_measurements IsNot Nothing AndAlso _measurements.Enabled)
        If shown AndAlso Not withMeasurements Then _measurements.Enabled = False
        Try
            _map.DrawToBitmap(bitmap, New Rectangle(0, 0, bitmap.Width, bitmap.Height))
        Finally
            If shown Then _measurements.Enabled = True
        End Try
        Return bitmap
    End Function

    Friend Sub SetUnits(ByVal units As String)
        _units = units
    End Sub
#End Region

#Region "Data sources and imagery"
    ''' <summary>
    ''' Takes the loader of the data sources and puts the view's base and overlay layers on it.
    ''' </summary>
    Friend Sub SetDataLoader(ByVal loader As CALTALOR.BDataLoader)
        _loader = loader
        _map.DataLoader = loader
        LoadImagery()
    End Sub

    ''' <summary>
    ''' The base layers (BaseLayersN, the default one when none is chosen) and the tiled overlays
    ''' (TiledOverlayLayersN) of this view, with their date filters and orientation, below the
    ''' host's layers.
    ''' </summary>
    Private Sub LoadImagery()
        For Each layer As Global.Mivolor.Controls.Layer In _tileLayers
            _map.RemoveLayer(layer)
        Next
        _tileLayers.Clear()
        Dim sources As New List(Of String)
        _loader.GetDataSources(sources)
        If sources.Count = 0 Then Return
        Dim others As New List(Of Global.Mivolor.Controls.Layer)
        While _map.GetLayerCount() > 0
            others.Add(_map.GetLayer(0))
            _map.RemoveLayer(others.Last())
        End While
        Try
            Dim baseLayers As List(Of String) = LayerNames("BaseLayers")
            If baseLayers.Count = 0 Then baseLayers.Add(String.Empty)
            For Each name As String In baseLayers
                AddImageryLayer(True, name, CStr(MultiMapFrame.ReadSetting("BaseLayersDateFilter" & _viewIndex)), Global.Mivolor.Controls.OrientationType.FollowUserOrientation)
            Next
            Dim orientation As Global.Mivolor.Controls.OrientationType = Global.Mivolor.Controls.OrientationType.FollowUserOrientation
            [Enum].TryParse(CStr(MultiMapFrame.ReadSetting("TiledOverlayLayersOrientation" & _viewIndex)), True, orientation)
            For Each name As String In LayerNames("TiledOverlayLayers")
                AddImageryLayer(False, name, CStr(MultiMapFrame.ReadSetting("TiledOverlayLayersDateFilter" & _viewIndex)), orientation)
            Next
        Catch ex As Exception
            Logger.WriteException(ex)
        End Try
        For Each layer As Global.Mivolor.Controls.Layer In others
            _map.AddLayer(layer)
        Next
    End Sub

    Private Function LayerNames(ByVal setting As String) As List(Of String)
        Return CStr(MultiMapFrame.ReadSetting(setting & _viewIndex)).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).ToList()
    End Function

    ''' <summary>
    ''' An imagery layer on top of the map's; FollowUserOrientation takes the view's.
    ''' </summary>
    Private Sub AddImageryLayer(ByVal isBaseLayer As Boolean, ByVal name As String, ByVal dateFilter As String, ByVal orientation As Global.Mivolor.Controls.OrientationType)
        If orientation = Global.Mivolor.Controls.OrientationType.FollowUserOrientation Then orientation = _map.Orientation
        Dim layer As New Global.Mivolor.Controls.MossaicImageryLayer(_map.MapContext, _loader, isBaseLayer, orientation, dateFilter, name, _map.Projection.Name)
        layer.LayerName = name
        _map.AddLayer(layer)
        _tileLayers.Add(layer)
    End Sub

    Private Function DatasourceNames() As List(Of String)
        Dim names As New List(Of String)
        For Each connString As String In UserSettings.Datasources
            names.Add(New Datasource(connString, True).AsVisibleConnString())
        Next
        Return names
    End Function

    Private Sub BaseLayersItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using form As New ConfigureBaselayers()
            form.SetValues(CStr(MultiMapFrame.ReadSetting("BaseLayersDateFilter" & _viewIndex)), DatasourceNames(), LayerNames("BaseLayers"))
            Dim ok As Boolean
            If form.ShowDialog(Me) = DialogResult.OK Then
                Dim dateFilter As String = form.GetDateFilter(ok)
                If Not ok Then Return
                MultiMapFrame.WriteSetting("BaseLayers" & _viewIndex, form.GetSelectedLayerNames())
                MultiMapFrame.WriteSetting("BaseLayersDateFilter" & _viewIndex, dateFilter)
                If _loader IsNot Nothing Then LoadImagery()
            End If
        End Using
    End Sub

    Private Sub OverlayLayersItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using form As New ConfigureOverlaylayers()
            Dim orientation As Global.Mivolor.Controls.OrientationType = Global.Mivolor.Controls.OrientationType.FollowUserOrientation
            [Enum].TryParse(CStr(MultiMapFrame.ReadSetting("TiledOverlayLayersOrientation" & _viewIndex)), True, orientation)
            form.SetValues(orientation, CStr(MultiMapFrame.ReadSetting("TiledOverlayLayersDateFilter" & _viewIndex)), DatasourceNames(), LayerNames("TiledOverlayLayers"))
            Dim ok As Boolean
            If form.ShowDialog(Me) = DialogResult.OK Then
                Dim dateFilter As String = form.GetDateFilter(ok)
                If Not ok Then Return
                MultiMapFrame.WriteSetting("TiledOverlayLayers" & _viewIndex, form.GetSelectedLayerNames())
                MultiMapFrame.WriteSetting("TiledOverlayLayersDateFilter" & _viewIndex, dateFilter)
                MultiMapFrame.WriteSetting("TiledOverlayLayersOrientation" & _viewIndex, form.GetOrientation().ToString())
                If _loader IsNot Nothing Then LoadImagery()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Asks for a coordinate in any projection and centres the view on it.
    ''' </summary>
    Private Sub GoToCoordinateItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim center() As Double = GetCenter()
        Dim coordinates As New Coordinates()
        coordinates.X = center(0)
        coordinates.Y = center(1)
        coordinates.EPSG = UserSettings.GISProjectionEPSG
        coordinates.EPSGName = UserSettings.GISProjectionName
        coordinates.EPSGParams = UserSettings.GISProjectionParams
        Dim gis As New Reprojecter(coordinates.EPSG, coordinates.EPSGParams)
        gis.ReprojectFromMercator(coordinates.X, coordinates.Y)
        Using form As New CoordinateForm(coordinates)
            If form.ShowForm() Then
                Dim x As Double = form.Coordinates.X
                Dim y As Double = form.Coordinates.Y
                Dim chosen As New Reprojecter(form.Coordinates.EPSG, form.Coordinates.EPSGParams)
                chosen.ReprojectToMercator(x, y)
                CenterAt(x, y)
            End If
        End Using
    End Sub

    Private Sub SynchronizedItem_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _synchronizedItem.CheckedChanged
        MultiMapFrame.WriteSetting("Synchronized" & _viewIndex, _synchronizedItem.Checked)
    End Sub

    Private Sub Menu_Opening(ByVal sender As Object, ByVal e As EventArgs) Handles _menu.Opening
        _synchronizedItem.Checked = CBool(MultiMapFrame.ReadSetting("Synchronized" & _viewIndex))
    End Sub
#End Region

#Region "Layers and features"
    Friend Function GetLayerCount() As Integer
        Return _map.GetLayerCount()
    End Function

    Friend Function GetLayerName(ByVal index As Integer) As String
        If index < 0 OrElse index >= _map.GetLayerCount() Then Return String.Empty
        Return _map.GetLayer(index).LayerName
    End Function

    Friend Sub AddVectorLayer(ByVal name As String, ByVal autoTransformFeatures As Boolean, ByVal useDTM As Boolean)
        Dim layer As New Global.Mivolor.Controls.VectorLayer(_map, useDTM)
        layer.LayerName = name
        _map.AddLayer(layer)
        If autoTransformFeatures AndAlso Not _autoTransformLayers.Contains(name) Then _autoTransformLayers.Add(name)
    End Sub

    Private Function FindVectorLayer(ByVal name As String) As Global.Mivolor.Controls.VectorLayer
        Return TryCast(FindLayerByName(_map, name), Global.Mivolor.Controls.VectorLayer)
    End Function

    ''' <summary>
    ''' Removes the layers, keeping the measurements and the imagery when asked; gives the names of
    ''' those removed.
    ''' </summary>
    Friend Function RemoveLayers(ByVal exceptMeasurements As Boolean, ByVal exceptTileLayers As Boolean) As List(Of String)
        Dim removed As New List(Of String)
        For i As Integer = _map.GetLayerCount() - 1 To 0 Step -1
            Dim layer As Global.Mivolor.Controls.Layer = _map.GetLayer(i)
            If exceptMeasurements AndAlso layer Is _measurements Then Continue For
            If exceptTileLayers AndAlso _tileLayers.Contains(layer) Then Continue For
            RemoveLayer(layer)
            removed.Add(layer.LayerName)
        Next
        Return removed
    End Function

    Friend Function RemoveLayer(ByVal name As String) As Boolean
        Dim layer As Global.Mivolor.Controls.Layer = FindLayerByName(_map, name)
        If layer Is Nothing Then Return False
        RemoveLayer(layer)
        Return True
    End Function

    Private Sub RemoveLayer(ByVal layer As Global.Mivolor.Controls.Layer)
        If layer Is _measurements Then
            SelectTool(Nothing)
            _measurements = Nothing
        End If
        _tileLayers.Remove(layer)
        _autoTransformLayers.Remove(layer.LayerName)
        _map.RemoveLayer(layer)
    End Sub

    Friend Sub RemoveAllFeatures(ByVal name As String)
        Dim layer As Global.Mivolor.Controls.VectorLayer = FindVectorLayer(name)
        If layer IsNot Nothing Then layer.DeleteAllFeatures()
    End Sub

    ''' <summary>
    ''' Paints the layer again from its features.
    ''' </summary>
    Friend Sub DrawLayer(ByVal name As String)
        Dim layer As Global.Mivolor.Controls.Layer = FindLayerByName(_map, name)
        If layer IsNot Nothing Then layer.EmitRequestRepaint()
    End Sub

    ''' <summary>
    ''' Places the features on the oblique image shown, and paints them there.
    ''' </summary>
    Friend Sub TransformFeatures(ByVal name As String)
        Dim layer As Global.Mivolor.Controls.Layer = FindLayerByName(_map, name)
        If layer Is Nothing Then Return
        layer.Invalidate()
        layer.EmitRequestRepaint()
    End Sub

    ''' <summary>
    ''' Shows the view again from the layers' buffers.
    ''' </summary>
    Friend Sub RepaintViewer()
        _map.Invalidate()
    End Sub

    ''' <summary>
    ''' Paints every layer again.
    ''' </summary>
    Friend Sub RedrawViewer()
        For i As Integer = 0 To _map.GetLayerCount() - 1
            _map.GetLayer(i).EmitRequestRepaint()
        Next
    End Sub

    ''' <summary>
    ''' Adds a feature with a world (Mercator) geometry; with useFeatureStyle it takes copies of the
    ''' given pens, brushes and symbols, else the layer's style.
    ''' </summary>
    Friend Sub AddFeature(ByVal layername As String, ByVal geometry As Global.Mivolor.Controls.Geometries.Geometry, ByVal useFeatureStyle As Boolean, ByVal pens As List(Of Pen), ByVal brushes As List(Of Brush), ByVal symbols As List(Of Global.Mivolor.Controls.Symbol))
        Dim layer As Global.Mivolor.Controls.VectorLayer = FindVectorLayer(layername)
        If layer Is Nothing Then Return
        geometry.UpdateBounds()
        If useFeatureStyle Then
            layer.AddFeature(New Global.Mivolor.Controls.Feature(geometry, New List(Of Pen)(pens), New List(Of Brush)(brushes), New List(Of Global.Mivolor.Controls.Symbol)(symbols), layer.TextStyle))
        Else
            layer.AddFeature(New Global.Mivolor.Controls.Feature(geometry))
        End If
    End Sub

    ''' <summary>
    ''' kind is Pen, Brush or Symbol.
    ''' </summary>
    Friend Sub ClearLayerStyle(ByVal layername As String, ByVal kind As Type)
        Dim layer As Global.Mivolor.Controls.VectorLayer = FindVectorLayer(layername)
        If layer Is Nothing Then Return
        If kind Is GetType(Pen) Then
            layer.LinePens = New List(Of Pen)
            layer.PolygonPens = New List(Of Pen)
        ElseIf kind Is GetType(Brush) Then
            layer.Brushes = New List(Of Brush)
        Else
            layer.Symbols = New List(Of Global.Mivolor.Controls.Symbol)
        End If
    End Sub

    ''' <summary>
    ''' Adds a pen (for lines and outlines), a brush or a symbol to the layer's style.
    ''' </summary>
    Friend Sub AddToLayerStyle(ByVal layername As String, ByVal item As Object)
        Dim layer As Global.Mivolor.Controls.VectorLayer = FindVectorLayer(layername)
        If layer Is Nothing Then Return
        If TypeOf item Is Pen Then
            layer.LinePens = New List(Of Pen)(layer.LinePens) From {CType(item, Pen)}
            layer.PolygonPens = New List(Of Pen)(layer.PolygonPens) From {CType(item, Pen)}
        ElseIf TypeOf item Is Brush Then
            layer.Brushes = New List(Of Brush)(layer.Brushes) From {CType(item, Brush)}
        Else
            layer.Symbols = New List(Of Global.Mivolor.Controls.Symbol)(layer.Symbols) From {CType(item, Global.Mivolor.Controls.Symbol)}
        End If
    End Sub
#End Region

#Region "Measuring tools"
    ''' <summary>
    ''' Presses the tool of that name (Location, Distance, Height, GroundLength, Bearing, Area,
    ''' Elevation, FacadeArea, Diagonal) on the map; Nothing puts the current one down.
    ''' </summary>
    Friend Sub SelectTool(ByVal name As String)
        If _tool IsNot Nothing Then
            _tool.Pressed = False
            _map.RemoveMapButton(_tool)
            _tool = Nothing
        End If
        If String.IsNullOrEmpty(name) Then Return
        Try
            _tool = NewTool(name)
            _map.AddMapButton(_tool)
            _tool.Pressed = True
        Catch ex As Exception
            Logger.WriteException(ex)
            _tool = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Empties the "Measurements" layer.
    ''' </summary>
    Friend Sub ClearMeasurements()
        If _measurements IsNot Nothing Then EraseMeasurements()
    End Sub

    Private Sub EraseMeasurements()
        Dim eraser As New Global.Fentafen.Mivolor.Controls.LayerEraserMapButton(_map)
        eraser.VectorLayer = CType(_measurements, Global.Mivolor.Controls.VectorLayer)
        eraser.Pressed = True
    End Sub

    ''' <summary>
    ''' The tools draw into the "Measurements" layer, which is made on first use.
    ''' </summary>
    Private Function NewTool(ByVal name As String) As Global.Fentafen.Mivolor.Controls.IMapButton
        If _measurements Is Nothing Then
            _measurements = New Global.Mivolor.Controls.VectorLayer(_map, True)
            _measurements.LayerName = MeasurementsLayerName
            _map.AddLayer(_measurements)
        End If
        Dim layer As Global.Mivolor.Controls.VectorLayer = CType(_measurements, Global.Mivolor.Controls.VectorLayer)
        Dim units As Global.Mivolor.Controls.SystemOfUnits = If(_units = "Feet", Global.Mivolor.Controls.SystemOfUnits.ImperialSystem, Global.Mivolor.Controls.SystemOfUnits.MetricSystem)
        Select Case name
            Case "Location"
                Dim tool As New Global.Fentafen.Mivolor.Controls.LocationMapButton(_map)
                tool.VectorLayer = layer
                tool.SystemOfUnits = units
                AddHandler tool.LocationMeasured, AddressOf Tool_LocationMeasured
                Return tool
            Case "Distance"
                Dim tool As New Global.Fentafen.Mivolor.Controls.LengthMapButton(_map)
                tool.VectorLayer = layer
                tool.SystemOfUnits = units
                AddHandler tool.OnLengthMeasured, AddressOf Tool_DistanceMeasured
                Return tool
            Case "GroundLength"
                Dim tool As New Global.Fentafen.Mivolor.Controls.GroundLengthMapButton(_map)
                tool.VectorLayer = layer
                tool.SystemOfUnits = units
                AddHandler tool.OnLengthMeasured, AddressOf Tool_DistanceMeasured
                Return tool
            Case "Height"
                Dim tool As New Global.Fentafen.Mivolor.Controls.HeightMapButton(_map)
                tool.VectorLayer = layer
                tool.SystemOfUnits = units
                AddHandler tool.HeightMeasured, AddressOf Tool_HeightMeasured
                Return tool
            Case "Bearing"
                Dim tool As New Global.Fentafen.Mivolor.Controls.BearingMapButton(_map)
                tool.VectorLayer = layer
                tool.SystemOfUnits = units
                AddHandler tool.OnBearingMeasured, AddressOf Tool_BearingMeasured
                Return tool
            Case "Elevation"
                Dim tool As New Global.Fentafen.Mivolor.Controls.ElevationMapButton(_map)
                tool.VectorLayer = layer
                tool.SystemOfUnits = units
                AddHandler tool.ElevationMeasured, AddressOf Tool_ElevationMeasured
                Return tool
            Case "Diagonal"
                Dim tool As New Global.Mivolor.Controls.DiagonalMapButton(_map)
                tool.VectorLayer = layer
                tool.SystemOfUnits = units
                AddHandler tool.OnDiagonalMeasured, AddressOf Tool_DistanceMeasured
                Return tool
            Case "FacadeArea"
                ' The diagonal tool's three clicks: the two base corners of the facade, then its top.
                Dim tool As New Global.Mivolor.Controls.DiagonalMapButton(_map)
                tool.VectorLayer = layer
                tool.SystemOfUnits = units
                AddHandler tool.DrawLineStringEvent, AddressOf Tool_FacadeBaseDrawn
                AddHandler tool.OnDiagonalMeasured, AddressOf Tool_FacadeMeasured
                Return tool
            Case "Area"
                Dim tool As New Global.Mivolor.Controls.DrawPolygonMapButton(_map)
                tool.VectorLayer = layer
                AddHandler tool.DrawPolygonEvent, AddressOf Tool_PolygonDrawn
                Return tool
        End Select
        Throw New NotSupportedException("No measuring tool " & name)
    End Function

    Friend Sub Tool_LocationMeasured(ByVal sender As Object, ByVal e As Global.Mivolor.Controls.PointMeasuredEventArgs)
        RaiseEvent LocationMeasured(e.X, e.Y, _viewIndex)
    End Sub

    Friend Sub Tool_DistanceMeasured(ByVal sender As Object, ByVal e As Global.Mivolor.Controls.SingleValueMeasuredEventArgs)
        If e.IsMeasurementComplete Then RaiseEvent Measured("Distance", e.Value, _viewIndex)
    End Sub

    Friend Sub Tool_HeightMeasured(ByVal sender As Object, ByVal e As Global.Mivolor.Controls.SingleValueMeasuredEventArgs)
        If e.IsMeasurementComplete Then RaiseEvent Measured("Height", e.Value, _viewIndex)
    End Sub

    Friend Sub Tool_BearingMeasured(ByVal sender As Object, ByVal e As Global.Mivolor.Controls.SingleValueMeasuredEventArgs)
        If e.IsMeasurementComplete Then RaiseEvent Measured("Bearing", e.Value, _viewIndex)
    End Sub

    Friend Sub Tool_ElevationMeasured(ByVal sender As Object, ByVal e As Global.Mivolor.Controls.SingleValueMeasuredEventArgs)
        If e.IsMeasurementComplete Then RaiseEvent Measured("Elevation", e.Value, _viewIndex)
    End Sub

    ''' <summary>
    ''' The second click of the facade tool closes the facade's base on the ground.
    ''' </summary>
    Private Sub Tool_FacadeBaseDrawn(ByVal sender As Object, ByVal e As Global.Mivolor.Controls.DrawLineStringEventArgs)
        Dim line As Global.Mivolor.Controls.Geometries.LineString = TryCast(e.Feature.Geometry, Global.Mivolor.Controls.Geometries.LineString)
        If line IsNot Nothing AndAlso line.Vertices.Count = 2 Then _facadeBase = New Global.Mivolor.Controls.Geometries.LineString(line.Vertices.ToList()).MercatorLength
    End Sub

    ''' <summary>
    ''' The facade's area is its base times its height, the height taken from the diagonal that the
    ''' tool measured over base and height.
    ''' </summary>
    Friend Sub Tool_FacadeMeasured(ByVal sender As Object, ByVal e As Global.Mivolor.Controls.SingleValueMeasuredEventArgs)
        If e.IsMeasurementComplete Then RaiseEvent Measured("Area", _facadeBase * Math.Sqrt(Math.Max(0, e.Value * e.Value - _facadeBase * _facadeBase)), _viewIndex)
    End Sub

    ''' <summary>
    ''' A finished polygon gives its area in square meters.
    ''' </summary>
    Friend Sub Tool_PolygonDrawn(ByVal sender As Object, ByVal e As Global.Mivolor.Controls.DrawPolygonEventArgs)
        If e.IsFinalPoint Then RaiseEvent Measured("Area", CType(e.Feature.Geometry, Global.Mivolor.Controls.Geometries.Polygon).MercatorArea, _viewIndex)
    End Sub
#End Region

#Region "Map events"
    ''' <summary>
    ''' The orientation sprite gives the view the oblique mode of that side.
    ''' </summary>
    Private Sub Map_OrientationChanged(ByVal sender As Object, ByVal e As Global.Mivolor.Controls.OrientationEventArgs) Handles _map.OrientationChanged
        If _changingMode Then Return
        Dim center() As Double = GetCenter()
        _mode = If(e.Orientation = Global.Mivolor.Controls.OrientationType.Ortho, "ORTHO", UCase(e.Orientation.ToString()))
        ShowMode(center(0), center(1))
        RaiseEvent ModeChanged(_mode, _map.OrthoZoom, _viewIndex)
        CheckExtent()
    End Sub

    Private Sub Map_ZoomChanged(ByVal sender As Object, ByVal e As Global.Mivolor.Controls.ZoomEventArgs) Handles _map.ZoomChanged
        RaiseEvent ModeChanged(_mode, _map.OrthoZoom, _viewIndex)
        CheckExtent()
    End Sub

    Private Sub Map_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles _map.InternalZoomChanged, _map.ViewChanged, _map.InternalViewChanged, _map.MouseUp, _map.Resize
        CheckExtent()
    End Sub
#End Region

End Class
