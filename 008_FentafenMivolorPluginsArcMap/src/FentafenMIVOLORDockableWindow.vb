' Mirrors the extents and selected point of a MultiMapFrame viewer (MivolorViewer1) onto the
' ArcMap focus map, and feeds vector features from the map back into the viewer as overlays.
' Viewer events drive the flow: extent, layout and mode changes refresh the per-view Bound arrays,
' which RefreshMap redraws as rectangles and a cross. When overlays are permitted, layer names are
' gathered into _layernames, registered with the viewer, and the features inside each view's total
' extent are queried and streamed in as vertices. Measurement events write the measured value into
' the selected features of a named layer inside an editor operation. Most state is Shared so the
' static event handlers can reach it, and any handler needs a constructed window first.
Imports System.Globalization
Imports Fentafen.Mivolor.Controls.Ext

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor
Partial Public Class FentafenMIVOLORDockableWindow

    ''' <summary>
    ''' Shared, like _doc and _editor, so the static handlers can use it; constructing another
    ''' window overwrites all three.
    ''' </summary>
    Private Shared _application As IApplication
    ''' <summary>
    ''' Cached focus document used by every map-drawing and query routine; each of them exits early
    ''' when it is Nothing.
    ''' </summary>
    Private Shared _doc As IMxDocument
    Private _docEvents As IDocumentEvents_Event
    Private _activeviewEvents As IActiveViewEvents_Event
    ''' <summary>
    ''' Editor extension found in the constructor; SaveMeasurement uses it to open edit sessions and
    ''' operations.
    ''' </summary>
    Private Shared _editor As IEditor
    ''' <summary>
    ''' Visible extent of each viewer view, where view index 1..5 maps to array slot 0..4;
    ''' RefreshMap draws these in red when ShowVisibleExtents is on.
    ''' </summary>
    Private Shared _innerBounds() As Bound = {New Bound, New Bound, New Bound, New Bound, New Bound}
    ''' <summary>
    ''' Total extent of each viewer view, using the same 1..5 to 0..4 mapping; RefreshMap draws
    ''' these in blue when ShowTotalExtents is on.
    ''' </summary>
    Private Shared _outerBounds() As Bound = {New Bound, New Bound, New Bound, New Bound, New Bound}
    Private _numberFormat_EnUS As NumberFormatInfo = New CultureInfo("en-US", False).NumberFormat
    ''' <summary>
    ''' NaN marks "no point selected"; RefreshMap draws the cross only once both coordinates are
    ''' numbers.
    ''' </summary>
    Private Shared _selectedx As Double = Double.NaN
    Private Shared _selectedy As Double = Double.NaN
    Private _lastmapcenterx As Double = 0
    Private _lastmapcentery As Double = 0
    Private Shared _overlays As Boolean = False
    Private Const _pointLayerLimit As Integer = 10000
    Private Const _otherLayerLimit As Integer = 5000
    Private Shared _layernames As New List(Of String)
    Private _bothSyncs As Boolean = False
    Private Shared s_enabled As Boolean
    ''' <summary>
    ''' GetViewType results are compared against these two strings: "MOSAIC" views get DrawLayer,
    ''' and "DISCRETE" views get TransformFeatures.
    ''' </summary>
    Private Const ViewTypeOrtho = "MOSAIC"
    Private Const ViewTypeOblique = "DISCRETE"

    ''' <summary>
    ''' Because the field is WithEvents, assigning a new MultiMapFrame in InitializeMivolorViewer
    ''' moves every Handles-bound shared handler below onto the new instance.
    ''' </summary>
    Friend Shared WithEvents MivolorViewer1 As MultiMapFrame

    Private m_hook As Object

    Friend Shared ReadOnly Property Exists() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' These Friend Shared wrappers forward straight to the viewer, so they need a window to have
    ''' been constructed first, or MivolorViewer1 is Nothing.
    ''' </summary>
    Friend Shared Sub GoToCoord(ByVal x As Double, ByVal y As Double)
        MivolorViewer1.GoToCoord(x, y)
    End Sub

    Friend Shared Sub RemoveAllTableInfo()
        MivolorViewer1.RemoveAllTableInfo()
    End Sub

    Friend Shared Sub AddTableInfo(ByVal s As String)
        MivolorViewer1.AddTableInfo(s)
    End Sub

    ''' <summary>
    ''' Order matters here: the application must be cast before the document and the editor are
    ''' read, and the viewer is created last so its events find _doc and _editor already set.
    ''' </summary>
    Public Sub New(ByVal hookObject As Object)
        InitializeComponent()

        Me.Hook = hookObject

        ' The hook handed over by AddinImpl.OnCreateChild is the hosting application.
        _application = CType(hookObject, IApplication)

        ' Get the active document from the ArcMap application.
        ' Note: The document may change so it's best to get it from the application each time it is needed.
        If (_application.Document IsNot Nothing) Then
            _doc = CType(_application.Document, IMxDocument)
            SetUpDocumentEvent(_doc)
        End If

        'get a UID to use with FindExtensionByCLSID
        Dim uidEditor As New UID
        uidEditor.Value = "esriEditor.Editor"
        'get a reference to the extension itself. it's already instantiated
        _editor = CType(_application.FindExtensionByCLSID(uidEditor), IEditor)

        ' Builds the viewer and wires its events through the WithEvents field.
        InitializeMivolorViewer()
    End Sub

    ''' <summary>
    ''' Layout is suspended while the control is configured and added, so the form lays out once;
    ''' Dock Fill makes the 200x200 size only a starting value.
    ''' </summary>
    Public Sub InitializeMivolorViewer()
        Me.SuspendLayout()

        MivolorViewer1 = New MultiMapFrame
        MivolorViewer1.Location = New System.Drawing.Point(0, 0)
        MivolorViewer1.Name = "MivolorViewer1"
        MivolorViewer1.Size = New System.Drawing.Size(200, 200)
        MivolorViewer1.Dock = System.Windows.Forms.DockStyle.Fill
        MivolorViewer1.TabIndex = 1

        MivolorViewer1.SetProductNameAndVersion("FentafenMIVOLOR plugin for ArcMap 10.x", My.ThisAddIn.Version)
        MivolorViewer1.SetPluginType("ArcGIS")

        Me.Controls.Add(MivolorViewer1)

        Me.ResumeLayout(False)

    End Sub

    ''' <summary>Host object of the dockable window</summary>
    Public Property Hook() As [Object]
        Get
            Return m_hook
        End Get
        Set(ByVal value As [Object])
            m_hook = value
        End Set
    End Property

    ''' <summary>
    ''' Only stores the flag in s_enabled.
    ''' </summary>
    Friend Shared Sub SetEnabled(ByVal enabled As Boolean)
        s_enabled = enabled
    End Sub

    ''' <summary>
    ''' Each of the seven measurement events routes to SaveMeasurement unchanged, so all measurement
    ''' kinds share one write path.
    ''' </summary>
    Private Shared Sub MivolorViewer1_AreaMeasured(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String) Handles MivolorViewer1.AreaMeasured
        SaveMeasurement(measure, tablename, fieldname)
    End Sub

    Private Shared Sub MivolorViewer1_BearingMeasured(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String) Handles MivolorViewer1.BearingMeasured
        SaveMeasurement(measure, tablename, fieldname)
    End Sub

    Private Shared Sub MivolorViewer1_DistanceMeasured(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String) Handles MivolorViewer1.DistanceMeasured
        SaveMeasurement(measure, tablename, fieldname)
    End Sub

    Private Shared Sub MivolorViewer1_ElevationMeasured(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String) Handles MivolorViewer1.ElevationMeasured
        SaveMeasurement(measure, tablename, fieldname)
    End Sub

    Private Shared Sub MivolorViewer1_HeightMeasured(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String) Handles MivolorViewer1.HeightMeasured
        SaveMeasurement(measure, tablename, fieldname)
    End Sub

    Private Shared Sub MivolorViewer1_LocationXMeasured(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String) Handles MivolorViewer1.LocationXMeasured
        SaveMeasurement(measure, tablename, fieldname)
    End Sub

    Private Shared Sub MivolorViewer1_LocationYMeasured(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String) Handles MivolorViewer1.LocationYMeasured
        SaveMeasurement(measure, tablename, fieldname)
    End Sub


    ''' <summary>
    ''' A layout change can alter which views exist, so all bounds are reset before being re-read.
    ''' Every overlay is then dropped and rebuilt from scratch for each active view.
    ''' </summary>
    Private Shared Sub MivolorViewer1_LayoutChanged(ByVal layout As String) Handles MivolorViewer1.LayoutChanged
        Try
            InitializeAllBounds()
            UpdateAllBounds()
            RefreshMap()

            ' Clears the viewer's overlay layers before the permission check, so the overlays are
            ' gone even when _overlays is False.
            MivolorViewer1.RemoveLayers(0, True, True, True)
            If _overlays Then
                InitLayerNames()
                ' Nothing makes GetLayerNames walk the whole focus map; InitLayerNames empties the
                ' list first so names do not accumulate between rebuilds.
                GetLayerNames(Nothing)
                AddLayers(0, False)
                If _doc Is Nothing Then Exit Try
                Dim spatialReference As ISpatialReference = _doc.FocusMap.SpatialReference
                Dim viewIndex As Integer
                ' The viewer's views are numbered 1 to 5. Only active views are queried, using a
                ' filter built from that view's total extent.
                For viewIndex = 1 To 5
                    If MivolorViewer1.IsViewActive(viewIndex) Then
                        Dim queryFilter As IQueryFilter = GetQueryFilter(viewIndex, spatialReference)
                        If queryFilter IsNot Nothing Then
                            AddFeatures(viewIndex, queryFilter)
                            ' Oblique views get features transformed into image space; every other
                            ' view type gets the layer drawn directly.
                            Dim oblique As Boolean = (MivolorViewer1.GetViewType(viewIndex) = ViewTypeOblique)
                            For Each layerName As String In _layernames
                                _application.StatusBar.Message(0) = "Wait. Adding vector overlays to view " & viewIndex & " from layer " & layerName & " ..."
                                If oblique Then
                                    MivolorViewer1.TransformFeatures(layerName, viewIndex, True)
                                Else
                                    MivolorViewer1.DrawLayer(layerName, viewIndex, True)
                                End If
                            Next
                            MivolorViewer1.RepaintViewer(viewIndex)
                        End If
                    End If
                Next
            End If
        Finally
            ' Runs even on Exit Try, so any "Wait..." progress message never stays on the status
            ' bar.
            _application.StatusBar.Message(0) = String.Empty
        End Try
    End Sub

    ''' <summary>
    ''' Same bounds refresh as a layout change, but the overlays are left untouched.
    ''' </summary>
    Private Shared Sub MivolorViewer1_ModeChanged(ByVal mode As String, ByVal ViewIndex As Integer) Handles MivolorViewer1.ModeChanged
        Try
            InitializeAllBounds()
            UpdateAllBounds()
            RefreshMap()
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Bound to ObliqueLoaded. It refreshes only the view that loaded, and only when that view is
    ''' active and oblique. It reuses the existing _layernames without rebuilding them, so the
    ''' layers registered earlier stay valid.
    ''' </summary>
    Private Shared Sub MivolorViewer1_ObliqueChanged(ByVal id As String, ByVal width As Integer, ByVal height As Integer, ByVal ulx As Double, ByVal uly As Double, ByVal urx As Double, ByVal ury As Double, ByVal llx As Double, ByVal lly As Double, ByVal lrx As Double, ByVal lry As Double, ByVal ViewIndex As Integer) Handles MivolorViewer1.ObliqueLoaded
        Try
            UpdateAllBounds()
            RefreshMap()
            ' Skipped entirely while overlays are not permitted.
            If _overlays Then
                If _doc Is Nothing Then Exit Try
                Dim spatialReference As ISpatialReference = _doc.FocusMap.SpatialReference
                If MivolorViewer1.IsViewActive(ViewIndex) AndAlso MivolorViewer1.GetViewType(ViewIndex) = ViewTypeOblique Then
                    Dim queryFilter As IQueryFilter = GetQueryFilter(ViewIndex, spatialReference)
                    If queryFilter IsNot Nothing Then
                        AddFeatures(ViewIndex, queryFilter)
                        For Each layerName As String In _layernames
                            _application.StatusBar.Message(0) = "Wait. Adding vector overlays to view " & ViewIndex & " from layer " & layerName & " ..."
                            MivolorViewer1.TransformFeatures(layerName, ViewIndex, True)
                        Next
                        MivolorViewer1.RepaintViewer(ViewIndex)
                    End If
                End If
            End If
        Finally
            _application.StatusBar.Message(0) = String.Empty
        End Try
    End Sub

    ''' <summary>
    ''' Records the viewer's overlay permission and rebuilds overlays for all active views. Oblique
    ''' views finish with RedrawViewer, while the others use RepaintViewer.
    ''' </summary>
    Private Shared Sub MivolorViewer1_OverlaysPermissionChanged(ByVal accept As Boolean) Handles MivolorViewer1.OverlaysPermissionChanged
        Try
            ' Stored before anything else, so later extent and oblique events follow the new
            ' permission even if this rebuild fails.
            _overlays = accept
            MivolorViewer1.RemoveLayers(0, True, True, True)
            If _overlays Then
                InitLayerNames()
                GetLayerNames(Nothing)
                AddLayers(0, False)
                If _doc Is Nothing Then Exit Try
                Dim spatialReference As ISpatialReference = _doc.FocusMap.SpatialReference
                Dim viewIndex As Integer
                For viewIndex = 1 To 5
                    If MivolorViewer1.IsViewActive(viewIndex) Then
                        Dim queryFilter As IQueryFilter = GetQueryFilter(viewIndex, spatialReference)
                        If queryFilter IsNot Nothing Then
                            AddFeatures(viewIndex, queryFilter)
                            Dim oblique As Boolean = (MivolorViewer1.GetViewType(viewIndex) = ViewTypeOblique)
                            For Each layerName As String In _layernames
                                _application.StatusBar.Message(0) = "Wait. Adding vector overlays to view " & viewIndex & " from layer " & layerName & " ..."
                                If oblique Then
                                    MivolorViewer1.TransformFeatures(layerName, viewIndex, True)
                                Else
                                    MivolorViewer1.DrawLayer(layerName, viewIndex, True)
                                End If
                            Next
                            If oblique Then
                                MivolorViewer1.RedrawViewer(viewIndex)
                            Else
                                MivolorViewer1.RepaintViewer(viewIndex)
                            End If
                        End If
                    End If
                Next
            End If
        Finally
            _application.StatusBar.Message(0) = String.Empty
        End Try
    End Sub

    ''' <summary>
    ''' Redraws only when the point actually moved. Initially both fields are NaN, and NaN &lt;&gt;
    ''' x is always True, so the first event always stores the point and draws it.
    ''' </summary>
    Private Shared Sub MivolorViewer1_SelectedPointChanged(ByVal x As Double, ByVal y As Double) Handles MivolorViewer1.SelectedPointChanged
        Try
            ' Or evaluates both sides; a change in either coordinate alone triggers a redraw.
            If _selectedx <> x Or _selectedy <> y Then
                _selectedx = x
                _selectedy = y
                RefreshMap()
            End If
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Follows a pan or zoom in one view: it re-reads all bounds, redraws the rectangles,
    ''' optionally centers the map, and re-queries overlays.
    ''' </summary>
    Private Shared Sub MivolorViewer1_ExtentChanged(ByVal ULx As Double, ByVal ULy As Double, ByVal URx As Double, ByVal URy As Double, ByVal LRx As Double, ByVal LRy As Double, ByVal LLx As Double, ByVal LLy As Double, ByVal x As Double, ByVal y As Double, ByVal ViewIndex As Integer) Handles MivolorViewer1.ExtentChanged
        Try
            UpdateAllBounds()
            RefreshMap()
            ' The map follows the viewer only when CenterMapAtView is on and the view that moved
            ' is synchronized; (x, y) is the view's reported center.
            If MivolorViewer1.CenterMapAtView AndAlso MivolorViewer1.IsViewSynchronized(ViewIndex) Then CenterMap(x, y)
            If _overlays Then
                If _doc Is Nothing Then Exit Try
                Dim spatialReference As ISpatialReference = _doc.FocusMap.SpatialReference
                Dim activeIndex As Integer
                For activeIndex = 1 To 5
                    ' Only MOSAIC (ortho) views are re-overlaid here; oblique views get their
                    ' overlays through ObliqueLoaded instead.
                    If MivolorViewer1.IsViewActive(activeIndex) AndAlso MivolorViewer1.GetViewType(activeIndex) = ViewTypeOrtho Then
                        Dim queryFilter As IQueryFilter = GetQueryFilter(activeIndex, spatialReference)
                        If queryFilter IsNot Nothing Then
                            AddFeatures(activeIndex, queryFilter)
                            For Each layerName As String In _layernames
                                _application.StatusBar.Message(0) = "Wait. Adding vector overlays to view " & activeIndex & " from layer " & layerName & " ..."
                                MivolorViewer1.DrawLayer(layerName, activeIndex, True)
                            Next
                            MivolorViewer1.RepaintViewer(activeIndex)
                        End If
                    End If
                Next
            End If
        Finally
            ' Checks both for Nothing before clearing the status bar, unlike the other handlers.
            If _application IsNot Nothing AndAlso _application.StatusBar IsNot Nothing Then
                _application.StatusBar.Message(0) = String.Empty
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds all overlays on request, but only when overlays are permitted. The steps are the
    ''' same as in OverlaysPermissionChanged, apart from storing the permission.
    ''' </summary>
    Private Shared Sub MivolorViewer1_ReloadOverlaysClicked() Handles MivolorViewer1.ReloadOverlaysClicked
        Try
            If Not _overlays Then Exit Try
            MivolorViewer1.RemoveLayers(0, True, True, True)
            InitLayerNames()
            GetLayerNames(Nothing)
            AddLayers(0, False)
            If _doc Is Nothing Then Exit Try
            Dim spatialReference As ISpatialReference = _doc.FocusMap.SpatialReference
            Dim viewIndex As Integer
            For viewIndex = 1 To 5
                If MivolorViewer1.IsViewActive(viewIndex) Then
                    Dim queryFilter As IQueryFilter = GetQueryFilter(viewIndex, spatialReference)
                    If queryFilter IsNot Nothing Then
                        AddFeatures(viewIndex, queryFilter)
                        Dim oblique As Boolean = (MivolorViewer1.GetViewType(viewIndex) = ViewTypeOblique)
                        For Each layerName As String In _layernames
                            _application.StatusBar.Message(0) = "Wait. Adding vector overlays to view " & viewIndex & " from layer " & layerName & " ..."
                            If oblique Then
                                MivolorViewer1.TransformFeatures(layerName, viewIndex, True)
                            Else
                                MivolorViewer1.DrawLayer(layerName, viewIndex, True)
                            End If
                        Next
                        If oblique Then
                            MivolorViewer1.RedrawViewer(viewIndex)
                        Else
                            MivolorViewer1.RepaintViewer(viewIndex)
                        End If
                    End If
                End If
            Next
        Finally
            _application.StatusBar.Message(0) = String.Empty
        End Try
    End Sub

    ''' <summary>
    ''' Replaces every entry with a new Bound, so that after UpdateAllBounds only active views hold
    ''' values set through SetValues.
    ''' </summary>
    Private Shared Sub InitializeAllBounds()
        ' initialize all the bounds
        _innerBounds = {New Bound, New Bound, New Bound, New Bound, New Bound}
        _outerBounds = {New Bound, New Bound, New Bound, New Bound, New Bound}
    End Sub

    ''' <summary>
    ''' Copies the viewer's total-extent corners into a Bound, in UL, UR, LR, LL order, which is
    ''' also the ring order DrawExtent uses.
    ''' </summary>
    Private Shared Sub TotalExtentChanged(ByVal ViewIndex As Integer)
        Dim ABound As New Bound
        ABound.SetValues(MivolorViewer1.GetTotalULx(ViewIndex),
            MivolorViewer1.GetTotalULy(ViewIndex),
            MivolorViewer1.GetTotalURx(ViewIndex),
            MivolorViewer1.GetTotalURy(ViewIndex),
            MivolorViewer1.GetTotalLRx(ViewIndex),
            MivolorViewer1.GetTotalLRy(ViewIndex),
            MivolorViewer1.GetTotalLLx(ViewIndex),
            MivolorViewer1.GetTotalLLy(ViewIndex))
        ' Shifts the 1-based view index to the 0-based slot; view 3, for example, goes to
        ' _outerBounds(2).
        _outerBounds(ViewIndex - 1) = ABound
    End Sub

    ''' <summary>
    ''' Same as TotalExtentChanged, but for the visible extent, stored in _innerBounds.
    ''' </summary>
    Private Shared Sub VisibleExtentChanged(ByVal ViewIndex As Integer)
        Dim ABound As New Bound
        ABound.SetValues(MivolorViewer1.GetVisibleULx(ViewIndex),
            MivolorViewer1.GetVisibleULy(ViewIndex),
            MivolorViewer1.GetVisibleURx(ViewIndex),
            MivolorViewer1.GetVisibleURy(ViewIndex),
            MivolorViewer1.GetVisibleLRx(ViewIndex),
            MivolorViewer1.GetVisibleLRy(ViewIndex),
            MivolorViewer1.GetVisibleLLx(ViewIndex),
            MivolorViewer1.GetVisibleLLy(ViewIndex))
        _innerBounds(ViewIndex - 1) = ABound
    End Sub

    ''' <summary>
    ''' Inactive views are skipped, so their slots keep whatever InitializeAllBounds or an earlier
    ''' update left there.
    ''' </summary>
    Private Shared Sub UpdateAllBounds()
        Dim ViewIndex As Integer
        For ViewIndex = 1 To 5
            If MivolorViewer1.IsViewActive(ViewIndex) Then
                TotalExtentChanged(ViewIndex)
                VisibleExtentChanged(ViewIndex)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Removes every graphic named "Fentafen" and then redraws the current rectangles and cross.
    ''' This works because DrawExtent and DrawPoint give all their graphics that name, so calling
    ''' this repeatedly never stacks duplicates.
    ''' </summary>
    Private Shared Sub RefreshMap()
        Dim ViewIndex As Integer

        DeleteGraphics("Fentafen")
        For ViewIndex = 0 To 4
            ' A rectangle is drawn only when its viewer toggle is on and its slot has been given
            ' values.
            If MivolorViewer1.ShowVisibleExtents And _innerBounds(ViewIndex).Initialized Then
                DrawExtent(_innerBounds(ViewIndex).ULx,
                    _innerBounds(ViewIndex).ULy,
                    _innerBounds(ViewIndex).URx,
                    _innerBounds(ViewIndex).URy,
                    _innerBounds(ViewIndex).LRx,
                    _innerBounds(ViewIndex).LRy,
                    _innerBounds(ViewIndex).LLx,
                    _innerBounds(ViewIndex).LLy,
                    "red")
            End If
            If MivolorViewer1.ShowTotalExtents And _outerBounds(ViewIndex).Initialized Then
                DrawExtent(_outerBounds(ViewIndex).ULx,
                    _outerBounds(ViewIndex).ULy,
                    _outerBounds(ViewIndex).URx,
                    _outerBounds(ViewIndex).URy,
                    _outerBounds(ViewIndex).LRx,
                    _outerBounds(ViewIndex).LRy,
                    _outerBounds(ViewIndex).LLx,
                    _outerBounds(ViewIndex).LLy,
                    "blue")
            End If
        Next

        ' Both coordinates must be numbers. A selection with x set but y NaN draws nothing.
        If (Not Double.IsNaN(_selectedx)) And (Not Double.IsNaN(_selectedy)) Then
            DrawPoint(_selectedx, _selectedy)
        End If
    End Sub

    ''' <summary>
    ''' Walks the focus map's graphics container from the start and deletes each element whose
    ''' element name equals name exactly; other graphics are left alone.
    ''' </summary>
    Private Shared Sub DeleteGraphics(ByVal name As String)
        Dim Element As IElement
        If _doc Is Nothing Then Exit Sub
        With CType(_doc.FocusMap, IActiveView).GraphicsContainer
            .Reset()
            Element = .Next
            Do While Not Element Is Nothing
                ' Every element is cast to IElementProperties to read its name.
                If CType(Element, IElementProperties).Name = name Then .DeleteElement(Element)
                Element = .Next
            Loop
        End With
    End Sub

    ''' <summary>
    ''' Adds a hollow polygon with a 2-point outline through the four corners to the focus map's
    ''' graphics, then refreshes only the graphics phase. Any failure is swallowed silently.
    ''' </summary>
    Private Shared Sub DrawExtent(ByVal ULx As Double, ByVal ULy As Double, ByVal URx As Double, ByVal URy As Double, ByVal LRx As Double, ByVal LRy As Double, ByVal LLx As Double, ByVal LLy As Double, ByVal color As String)
        Dim pColor, sColor As IRgbColor
        Dim pOutline As ILineSymbol
        Dim polygon As IPolygon
        Dim pPolygonEle As IElement
        Dim pPolygonFillSym As ISimpleFillSymbol

        Try
            If _doc Is Nothing Then Exit Sub
            pPolygonEle = New PolygonElement
            polygon = CreatePolygon(ULx, ULy, URx, URy, LRx, LRy, LLx, LLy, _doc.FocusMap.SpatialReference)
            pPolygonEle.Geometry = polygon

            pPolygonFillSym = New SimpleFillSymbol
            pColor = New RgbColor

            ' Only the exact string "red" gives red; any other value, including "blue", gives
            ' blue.
            If color = "red" Then
                pColor.Blue = 0
                pColor.Green = 0
                pColor.Red = 255
            Else
                pColor.Blue = 255
                pColor.Green = 0
                pColor.Red = 0
            End If

            sColor = New RgbColor

            pPolygonFillSym.Style = esriSimpleFillStyle.esriSFSHollow
            pOutline = New SimpleLineSymbol
            pOutline.Color = pColor
            pOutline.Width = 2.0
            pPolygonFillSym.Outline = pOutline

            CType(pPolygonEle, IFillShapeElement).Symbol = pPolygonFillSym
            ' The shared name is what lets DeleteGraphics("Fentafen") find this element on the
            ' next RefreshMap.
            CType(pPolygonEle, IElementProperties).Name = "Fentafen"
            CType(_doc.FocusMap, IActiveView).GraphicsContainer.AddElement(pPolygonEle, 0)
            CType(_doc.FocusMap, IActiveView).PartialRefresh(esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)

        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' Adds a red cross marker of size 20 at (x, y) under the same "Fentafen" name. Unlike
    ''' DrawExtent, it reports failures in a message box.
    ''' </summary>
    Private Shared Sub DrawPoint(ByVal x As Double, ByVal y As Double)
        Try
            If _doc Is Nothing Then Exit Sub

            Dim menBeg As IElement = New MarkerElement
            Dim pointBeg As IPoint = New ESRI.ArcGIS.Geometry.Point
            pointBeg.X = x
            pointBeg.Y = y
            menBeg.Geometry = pointBeg
            Dim pColor As IRgbColor
            pColor = New RgbColor
            pColor.Blue = 0
            pColor.Green = 0
            pColor.Red = 255
            Dim menMarker1 As IMarkerSymbol = New SimpleMarkerSymbol
            menMarker1.Color = pColor
            menMarker1.Size = 20
            CType(menMarker1, ISimpleMarkerSymbol).Style = esriSimpleMarkerStyle.esriSMSCross
            CType(menBeg, IMarkerElement).Symbol = menMarker1
            CType(menBeg, IElementProperties).Name = "Fentafen"
            CType(_doc.FocusMap, IActiveView).GraphicsContainer.AddElement(menBeg, 0)
            CType(_doc.FocusMap, IActiveView).PartialRefresh(esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)
        Catch ex As System.Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a single-ring polygon in sr from the four corners. The points go in the order UL, UR,
    ''' LR, LL, and the ring is closed by repeating UL as a fifth point.
    ''' </summary>
    Private Shared Function CreatePolygon(ByVal ULx As Double, ByVal ULy As Double, ByVal URx As Double, ByVal URy As Double, ByVal LRx As Double, ByVal LRy As Double, ByVal LLx As Double, ByVal LLy As Double, ByRef sr As ISpatialReference) As IPolygon
        Dim geoBridge As IGeometryBridge2 = New GeometryEnvironment
        Dim pointColl As IPointCollection4 = New Polygon
        CType(pointColl, IGeometry).SpatialReference = sr
        ' Five points hold four corners plus the closing point, so the array bounds run from 0 to
        ' 4.
        Dim numOuterRingPoints As Long = 5
        Dim pWKSPointOuterRingArray(numOuterRingPoints - 1) As WKSPoint
        pWKSPointOuterRingArray(0) = Nothing
        pWKSPointOuterRingArray(0).X = ULx
        pWKSPointOuterRingArray(0).Y = ULy
        pWKSPointOuterRingArray(1) = Nothing
        pWKSPointOuterRingArray(1).X = URx
        pWKSPointOuterRingArray(1).Y = URy
        pWKSPointOuterRingArray(2) = Nothing
        pWKSPointOuterRingArray(2).X = LRx
        pWKSPointOuterRingArray(2).Y = LRy
        pWKSPointOuterRingArray(3) = Nothing
        pWKSPointOuterRingArray(3).X = LLx
        pWKSPointOuterRingArray(3).Y = LLy
        pWKSPointOuterRingArray(4) = Nothing
        pWKSPointOuterRingArray(4).X = ULx
        pWKSPointOuterRingArray(4).Y = ULy
        ' Loads the WKS point array into the polygon's point collection in one call, rather than
        ' adding points one by one.
        geoBridge.SetWKSPoints(pointColl, pWKSPointOuterRingArray)
        Return CType(pointColl, IPolygon)
    End Function

    ''' <summary>
    ''' Both document handlers reset and re-read the bounds against the new focus map, redraw, and
    ''' re-send table information to the viewer.
    ''' </summary>
    Private Sub OnNewDocument()
        InitializeAllBounds()
        UpdateAllBounds()
        RefreshMap()
        SetTableInfo()
    End Sub

    Private Sub OnOpenDocument()
        InitializeAllBounds()
        UpdateAllBounds()
        RefreshMap()
        SetTableInfo()
    End Sub

    ''' <summary>
    ''' When CenterViewAtMap is on, this moves the viewer to the center of the map's current extent.
    ''' For example, XMin 100 and XMax 300 give centerx 200.
    ''' </summary>
    Private Sub OnViewRefreshed(ByVal view As IActiveView, ByVal phase As esriViewDrawPhase, ByVal Data As Object, ByVal envelope As IEnvelope)
        If Not MivolorViewer1.CenterViewAtMap Then Exit Sub
        If _doc Is Nothing Then Exit Sub
        Dim env As IEnvelope = CType(_doc.FocusMap, IActiveView).Extent
        Dim centerx As Double = (env.XMin + env.XMax) / 2.0
        Dim centery As Double = (env.YMin + env.YMax) / 2.0
        ' When IsNearToLastCoord reports the center within 3.0 of the viewer's last coordinate, it
        ' returns without navigating. This keeps map refreshes, including those caused by
        ' CenterMap, from re-sending nearly the same position.
        If MivolorViewer1.IsNearToLastCoord(centerx, centery, 3.0) Then Exit Sub
        MivolorViewer1.GoToCoord(centerx, centery)
    End Sub

    ''' <summary>
    ''' Moves the map's current extent so that (x, y) is its center, keeping its size; it does
    ''' nothing when there is no document or the map has no layers.
    ''' </summary>
    Private Shared Sub CenterMap(ByVal x As Double, ByVal y As Double)
        If _doc Is Nothing Then Exit Sub
        If _doc.FocusMap.LayerCount = 0 Then Exit Sub

        Dim newpoint As IPoint = New ESRI.ArcGIS.Geometry.Point
        newpoint.SpatialReference = _doc.FocusMap.SpatialReference
        newpoint.PutCoords(x, y)

        ' Takes the current extent, so the zoom level is preserved and only the center moves.
        Dim env As IEnvelope = CType(_doc.FocusMap, IActiveView).Extent
        ' center env at the selected point
        env.CenterAt(newpoint)

        ' set the new extent
        CType(_doc.FocusMap, IActiveView).Extent = env
        CType(_doc.FocusMap, IActiveView).Refresh()
    End Sub

    ''' <summary>
    ''' Must run before GetLayerNames, which only appends to the list.
    ''' </summary>
    Private Shared Sub InitLayerNames()
        _layernames = New List(Of String)
    End Sub

    ''' <summary>
    ''' Called with Nothing, it walks the focus map's top-level layers from last index to first,
    ''' expanding group layers one level. A non-Nothing layer is added only when it is a visible geo
    ''' feature layer. Duplicates are kept.
    ''' </summary>
    Private Shared Sub GetLayerNames(ByRef layer As ILayer)
        If _doc Is Nothing Then Exit Sub
        Dim pMap As IMap = _doc.FocusMap
        If layer Is Nothing Then
            For LayerIndex As Integer = pMap.LayerCount - 1 To 0 Step -1
                layer = pMap.Layer(LayerIndex)
                If TypeOf layer Is IGroupLayer Then
                    ' Children of a group are passed as non-Nothing, so a group nested inside a
                    ' group is not a feature layer and is skipped rather than expanded.
                    For NestedLayerIndex As Integer = CType(layer, ICompositeLayer).Count - 1 To 0 Step -1
                        GetLayerNames(CType(layer, ICompositeLayer).Layer(NestedLayerIndex))
                    Next
                Else
                    GetLayerNames(layer)
                End If
            Next LayerIndex
        Else
            ' Both type tests must pass; any other layer, such as a raster or a nested group, is
            ' ignored.
            If Not TypeOf layer Is IFeatureLayer Then Exit Sub
            If Not TypeOf layer Is IGeoFeatureLayer Then Exit Sub
            If Not layer.Visible Then Exit Sub
            _layernames.Add(layer.Name)
        End If
    End Sub

    ''' <summary>
    ''' Registers each collected name as a vector layer in the viewer, then applies the matching map
    ''' layer's style. Every caller passes view 0 with activeViews False.
    ''' </summary>
    Private Shared Sub AddLayers(ByVal viewIndex As Integer, ByVal activeViews As Boolean)
        Dim pMap As IMap = _doc.FocusMap
        For Each layername As String In _layernames
            MivolorViewer1.AddVectorLayer(layername, viewIndex, activeViews, False, False)
            Dim pLayer As ILayer = GetLayerByName(pMap, layername, Nothing)
            If pLayer Is Nothing Then Continue For
            ' A name with no matching layer in the map is still registered, but gets no style.
            Styles.SetVectorLayerStyle(MivolorViewer1, pLayer)
        Next
    End Sub

    ''' <summary>
    ''' Clears the viewer's features for every collected layer in one view, passing False where
    ''' AddFeatures passes True.
    ''' </summary>
    Private Sub RemoveAllFeatures(ByVal viewIndex As Integer)
        For Each layerName As String In _layernames
            MivolorViewer1.RemoveAllFeatures(layerName, viewIndex, False)
        Next
    End Sub

    ''' <summary>
    ''' Turns a view's total-extent quadrilateral into an axis-aligned envelope query in sr. For
    ''' example, corners (10,50), (30,55), (8,20) and (28,25) give xmin 8, xmax 30, ymin 20 and ymax
    ''' 55. The view's total extent in the viewer is never Nothing-checked, so callers' Nothing test
    ''' never trips here.
    ''' </summary>
    Private Shared Function GetQueryFilter(ByVal viewIndex As Integer, ByRef sr As ISpatialReference) As IQueryFilter
        Dim x0 As Double = MivolorViewer1.GetTotalULx(viewIndex)
        Dim y0 As Double = MivolorViewer1.GetTotalULy(viewIndex)
        Dim x1 As Double = MivolorViewer1.GetTotalURx(viewIndex)
        Dim y1 As Double = MivolorViewer1.GetTotalURy(viewIndex)
        Dim x2 As Double = MivolorViewer1.GetTotalLLx(viewIndex)
        Dim y2 As Double = MivolorViewer1.GetTotalLLy(viewIndex)
        Dim x3 As Double = MivolorViewer1.GetTotalLRx(viewIndex)
        Dim y3 As Double = MivolorViewer1.GetTotalLRy(viewIndex)

        ' The corner order passed in does not matter, because only the minima and maxima are kept.
        Dim xmin As Double = GetMin(x0, x1, x2, x3)
        Dim xmax As Double = GetMax(x0, x1, x2, x3)
        Dim ymax As Double = GetMax(y0, y1, y2, y3)
        Dim ymin As Double = GetMin(y0, y1, y2, y3)

        ' Intersects, rather than contains, so features that only cross the envelope edge are
        ' returned too.
        Dim pQueryFilter As ISpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter()
        Dim envelope As IEnvelope = New Envelope()

        envelope.SpatialReference = sr
        ' Assign the coordinates to the envelope.
        envelope.PutCoords(xmin, ymin, xmax, ymax)
        ' Set the envelope as geometry for spatial query.
        pQueryFilter.Geometry = envelope

        ' Use esriSpatialRelIntersects.
        pQueryFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
        Return pQueryFilter
    End Function

    ''' <summary>
    ''' Returns the largest of four values. NaN never compares greater, so a NaN in v2..v4 is
    ''' ignored, but a NaN in v1 is returned.
    ''' </summary>
    Private Shared Function GetMax(ByVal v1 As Double, ByVal v2 As Double, ByVal v3 As Double, ByVal v4 As Double) As Double
        Dim val As Double = v1
        If v2 > val Then val = v2
        If v3 > val Then val = v3
        If v4 > val Then val = v4
        Return val
    End Function

    ''' <summary>
    ''' Returns the smallest of four values, with the same NaN behavior as GetMax.
    ''' </summary>
    Private Shared Function GetMin(ByVal v1 As Double, ByVal v2 As Double, ByVal v3 As Double, ByVal v4 As Double) As Double
        Dim val As Double = v1
        If v2 < val Then val = v2
        If v3 < val Then val = v3
        If v4 < val Then val = v4
        Return val
    End Function

    ''' <summary>
    ''' Inclusive on all four edges, so a point exactly on XMax still counts as inside.
    ''' </summary>
    Private Function EnvelopeContains(ByVal x As Double, ByVal y As Double, ByRef envelope As IEnvelope) As Boolean
        If Not (x >= envelope.XMin) Then Return False
        If Not (x <= envelope.XMax) Then Return False
        If Not (y >= envelope.YMin) Then Return False
        If Not (y <= envelope.YMax) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Replaces each collected layer's features in one view with those matching queryFilter.
    ''' Missing or hidden layers end up cleared but are not refilled.
    ''' </summary>
    Private Shared Sub AddFeatures(ByVal viewIndex As Integer, ByRef queryFilter As IQueryFilter)
        If _doc Is Nothing Then Exit Sub
        Dim pMap As IMap = _doc.FocusMap
        Dim spatialReference As ISpatialReference = pMap.SpatialReference
        For Each layerName As String In _layernames
            ' Removes and clears first, so that after this loop a layer shows only the current
            ' query's features.
            MivolorViewer1.RemoveAllFeatures(layerName, viewIndex, True)
            MivolorViewer1.ClearLayer(layerName, viewIndex, True)
            Dim pLayer As ILayer = GetLayerByName(pMap, layerName, Nothing)
            If pLayer Is Nothing Then Continue For
            If Not pLayer.Visible Then Continue For
            OverlayVectorLayer(pLayer, queryFilter, viewIndex, spatialReference)
        Next
    End Sub

    ''' <summary>
    ''' Streams every feature that matches the filter into the viewer as vertices. Points and
    ''' multipoints from all features collect into one batch that is emitted after the loop. Each
    ''' polyline and each polygon is emitted per feature, with every polygon exterior ring followed
    ''' by its interior rings.
    ''' </summary>
    Private Shared Sub OverlayVectorLayer(ByVal layer As ILayer, ByVal pQueryFilter As IQueryFilter, ByVal viewIndex As Integer, ByVal sr As ISpatialReference)
        ' Check input.
        If Not TypeOf layer Is IFeatureLayer Then Exit Sub
        If Not TypeOf layer Is IGeoFeatureLayer Then Exit Sub
        If Not layer.Valid Then Exit Sub

        Dim pFeatCursor As IFeatureCursor
        Dim pEnvelope As IEnvelope
        Dim pFeature As IFeature
        Dim pGeom As IGeometry
        Dim pGeometryDim As esriGeometryDimension
        Dim edge As Integer = 0
        Dim first As Boolean = False

        Dim oblique As Boolean = (MivolorViewer1.GetViewType(viewIndex) = ViewTypeOrtho)
        Dim name As String
        Try
            ' With recycling False, the cursor returns a separate feature object for each row. Any
            ' failure opening the cursor quietly ends the layer.
            pFeatCursor = CType(layer, IFeatureLayer).FeatureClass.Search(pQueryFilter, False)
            pEnvelope = CType(pQueryFilter, ISpatialFilter).Geometry
            pFeature = pFeatCursor.NextFeature
        Catch excp As Exception
            Exit Sub
        End Try

        While Not pFeature Is Nothing
            edge += 1
            Try
                pGeom = pFeature.Shape
                name = pGeom.SpatialReference.Name
                ' A geometry with an "Unknown" reference takes the map's reference. Otherwise it
                ' is projected into the map's reference when both are known and their names
                ' differ.
                If name = "Unknown" Then
                    pGeom.SpatialReference = sr
                    name = sr.Name
                End If
                'here we transform the geometry so everything gets transformed
                If name <> "Unknown" And sr.Name <> "Unknown" And name <> sr.Name Then pGeom.Project(sr)
                pGeometryDim = pGeom.Dimension
                Select Case pGeom.GeometryType
                    ' Point and multipoint vertices share one batch, which is started only on the
                    ' first such feature. The first flag also decides whether the batch is emitted
                    ' after the loop.
                    Case esriGeometryType.esriGeometryPoint
                        Dim point As ESRI.ArcGIS.Geometry.IPoint = CType(pGeom, ESRI.ArcGIS.Geometry.IPoint)
                        If Not first Then MivolorViewer1.StartAddingVertexes()
                        first = True
                        MivolorViewer1.AddVertex(point.X, point.Y)

                    Case esriGeometryType.esriGeometryMultipoint
                        Dim multi As ESRI.ArcGIS.Geometry.IMultipoint = CType(pGeom, ESRI.ArcGIS.Geometry.IMultipoint)
                        Dim coll As ESRI.ArcGIS.Geometry.IPointCollection = CType(multi, ESRI.ArcGIS.Geometry.IPointCollection)
                        If Not first Then MivolorViewer1.StartAddingVertexes()
                        first = True
                        Dim ptId As Integer
                        For ptId = 0 To coll.PointCount - 1
                            MivolorViewer1.AddVertex(coll.Point(ptId).X, coll.Point(ptId).Y)
                        Next

                    ' Each polyline starts its own vertex batch, which is emitted at once as a
                    ' polyline of this layer.
                    Case esriGeometryType.esriGeometryPolyline
                        Dim polyline As ESRI.ArcGIS.Geometry.IPolyline = CType(pGeom, ESRI.ArcGIS.Geometry.IPolyline)
                        Dim coll As ESRI.ArcGIS.Geometry.IPointCollection = CType(polyline, ESRI.ArcGIS.Geometry.IPointCollection)
                        MivolorViewer1.StartAddingVertexes()
                        Dim ptId As Integer
                        For ptId = 0 To coll.PointCount - 1
                            MivolorViewer1.AddVertex(coll.Point(ptId).X, coll.Point(ptId).Y)
                        Next
                        MivolorViewer1.AddPolylineFromVertexes(layer.Name, viewIndex, True, True)

                    ' For each exterior ring, the exterior vertices are sent first, then each
                    ' interior ring belonging to it; EndPolygon then closes the whole feature.
                    Case esriGeometryType.esriGeometryPolygon
                        Dim poly As IPolygon4 = CType(pGeom, IPolygon4)
                        Dim extRings As IGeometryBag = poly.ExteriorRingBag
                        Dim extEnumGeom As IEnumGeometry = CType(extRings, IEnumGeometry)
                        extEnumGeom.Reset()
                        Dim extRing As ESRI.ArcGIS.Geometry.IRing = extEnumGeom.Next
                        While Not extRing Is Nothing
                            Dim extColl As ESRI.ArcGIS.Geometry.IPointCollection = CType(extRing, ESRI.ArcGIS.Geometry.IPointCollection)
                            MivolorViewer1.StartAddingVertexes()
                            Dim ptId As Integer
                            For ptId = 0 To extColl.PointCount - 1
                                MivolorViewer1.AddVertex(extColl.Point(ptId).X, extColl.Point(ptId).Y)
                            Next
                            MivolorViewer1.AddExteriorRingFromVertexes(viewIndex)

                            ' InteriorRingBag returns only the holes of this exterior ring, so
                            ' holes stay attached to the correct outer ring in multi-part
                            ' polygons.
                            Dim intRings As IGeometryBag = poly.InteriorRingBag(extRing)
                            Dim intEnumGeom As IEnumGeometry = CType(intRings, IEnumGeometry)
                            intEnumGeom.Reset()
                            Dim intRing As ESRI.ArcGIS.Geometry.IRing = intEnumGeom.Next
                            While Not intRing Is Nothing
                                Dim intColl As ESRI.ArcGIS.Geometry.IPointCollection = CType(intRing, ESRI.ArcGIS.Geometry.IPointCollection)
                                MivolorViewer1.StartAddingVertexes()
                                Dim intPtId As Integer
                                For intPtId = 0 To intColl.PointCount - 1
                                    MivolorViewer1.AddVertex(intColl.Point(intPtId).X, intColl.Point(intPtId).Y)
                                Next
                                MivolorViewer1.AddInteriorRingFromVertexes(viewIndex)
                                intRing = intEnumGeom.Next
                            End While

                            extRing = extEnumGeom.Next
                        End While
                        MivolorViewer1.EndPolygon(layer.Name, viewIndex, True, True)

                    Case Else
                End Select
                _application.StatusBar.Message(0) = "Wait. Adding vector overlays to view " & viewIndex & " from layer " & layer.Name & " ..."
            Finally
                ' Advancing in Finally means the cursor moves forward whether or not the feature
                ' was handled.
                pFeature = pFeatCursor.NextFeature
            End Try
        End While
        ' The COM cursor is released explicitly instead of waiting for garbage collection.
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
        ' Emits the point batch once, after all features have been read.
        If first Then
            MivolorViewer1.AddPointsFromVertexes(layer.Name, viewIndex, True, True)
        End If
    End Sub

    ''' <summary>
    ''' Hands each top-level layer of the focus map to SetTableInfoForLayer along with one names
    ''' string shared across the loop. Any exception ends the pass silently.
    ''' </summary>
    Private Sub SetTableInfo()
        Dim pLayer As ILayer
        Dim pMap As IMap

        Try
            If _doc Is Nothing Then Exit Try

            pMap = _doc.FocusMap
            Dim names As String = String.Empty
            For i As Integer = 0 To pMap.LayerCount - 1
                pLayer = pMap.Layer(i)
                SetTableInfoForLayer(pLayer, names)
            Next
        Catch exc As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Writes measure into fieldname of every selected feature in the layer named tablename. Each
    ''' failed check shows a message and stops. The writes run in one editor operation labeled "Save
    ''' measurement", and the session is opened and closed here only when none was already active.
    ''' </summary>
    Friend Shared Sub SaveMeasurement(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String)
        Dim sessionStartedHere As Boolean = False
        Dim operationOpen As Boolean = False
        Try
            ' "<None>" in either name means no target was chosen, so nothing is written and no
            ' message is shown.
            If tablename = "<None>" Or fieldname = "<None>" Then Exit Try
            If _doc Is Nothing Then Exit Try

            Dim pMap As IMap = _doc.FocusMap
            'find the layer with the specified name
            Dim pLayer As ILayer
            pLayer = GetLayerByName(pMap, tablename, Nothing)
            If pLayer Is Nothing Then
                MsgBox("Layer " & tablename & " not found", , "FentafenMIVOLOR plug-in")
                Exit Try
            End If

            ' Selection is checked before the feature-layer and dataset checks, so a layer that
            ' fails several checks reports only the first.
            If Not TypeOf pLayer Is IFeatureSelection Then
                MsgBox("Layer " & tablename & " is not selectable", , "FentafenMIVOLOR plug-in")
                Exit Try
            End If
            Dim featureSelection As IFeatureSelection = CType(pLayer, IFeatureSelection)

            'get the selection of that layer
            Dim selection As ISelectionSet = featureSelection.SelectionSet
            If selection.Count = 0 Then
                MsgBox("Layer " & tablename & " has no selection", , "FentafenMIVOLOR plug-in")
                Exit Try
            End If

            If Not TypeOf pLayer Is IFeatureLayer Then
                MsgBox("Layer " & tablename & " is not a IFeatureLayer", , "FentafenMIVOLOR plug-in")
                Exit Try
            End If
            Dim pFeatureLayer As IFeatureLayer = CType(pLayer, IFeatureLayer)

            'get the featureclass of that layer
            Dim pFeatureClass As IFeatureClass = pFeatureLayer.FeatureClass
            ' The dataset gives the workspace the edit session must be started on.
            If Not TypeOf pFeatureClass Is IDataset Then
                MsgBox("Layer " & tablename & " is not a IDataset", , "FentafenMIVOLOR plug-in")
                Exit Try
            End If
            'get the workspace of that feature class
            Dim workspace As IWorkspace = (CType(pFeatureClass, IDataset)).Workspace()

            'get a reference to the layers current fields of the featureclass
            Dim fields As IFields = pFeatureClass.Fields
            ' FindField returns -1 when the field does not exist.
            Dim fieldindex As Integer = fields.FindField(fieldname)
            If fieldindex = -1 Then
                MsgBox("Field " & fieldname & " not found in layer " & tablename, , "FentafenMIVOLOR plug-in")
                Exit Try
            End If
            Dim pField As IField = fields.Field(fieldindex)

            Dim fieldtype As esriFieldType = pField.Type
            ' Only small integer, integer, double, single and string fields are accepted. For
            ' integer or string fields, the double measure is converted when it is stored.
            If Not (fieldtype = esriFieldType.esriFieldTypeSmallInteger Or
                    fieldtype = esriFieldType.esriFieldTypeInteger Or
                    fieldtype = esriFieldType.esriFieldTypeDouble Or
                    fieldtype = esriFieldType.esriFieldTypeSingle Or
                    fieldtype = esriFieldType.esriFieldTypeString) Then
                MsgBox("Field " & fieldname & " in layer " & tablename & " is not a valid type for measurements", , "FentafenMIVOLOR plug-in")
                Exit Try
            End If

            ' An edit session that is already running is reused and left open afterwards.
            Dim started As Boolean = (_editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing)

            If Not started Then _editor.StartEditing(workspace)
            sessionStartedHere = Not started

            ' One operation wraps all stores, so undoing "Save measurement" reverts every selected
            ' feature together.
            _editor.StartOperation()
            operationOpen = True

            Dim pFeatCursor As IFeatureCursor = Nothing
            ' A Nothing filter walks the whole selection; for example, three selected features all
            ' receive the same measure.
            selection.Search(Nothing, False, pFeatCursor)
            Dim pFeat As IFeature = pFeatCursor.NextFeature
            While Not pFeat Is Nothing
                pFeat.Value(fieldindex) = measure
                pFeat.Store()
                pFeat = pFeatCursor.NextFeature
            End While

            _editor.StopOperation("Save measurement")
            operationOpen = False

            ' Saves and closes only a session this method started.
            If Not started Then _editor.StopEditing(True)

        Catch exc As Exception
            ' On failure, the open operation is aborted, and a session started here is closed
            ' without saving, so a partial write is not kept.
            If operationOpen Then _editor.AbortOperation()
            If sessionStartedHere Then _editor.StopEditing(False)
            MsgBox(exc.Message, , "FentafenMIVOLOR plug-in")
        End Try
    End Sub

    ''' <summary>
    ''' Add-in entry class for the dockable window: it creates the WinForms window on demand and
    ''' disposes it with the add-in.
    ''' </summary>
    Public Class AddinImpl
        Inherits ESRI.ArcGIS.Desktop.AddIns.DockableWindow

        Private m_windowUI As FentafenMIVOLORDockableWindow

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Builds the window with the add-in's hook and returns its native handle for the host to
        ''' embed.
        ''' </summary>
        Protected Overrides Function OnCreateChild() As IntPtr
            m_windowUI = New FentafenMIVOLORDockableWindow(Me.Hook)
            Return m_windowUI.Handle
        End Function

        ''' <summary>
        ''' Disposes the child window first, if one was created, then the base class.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal Param As Boolean)
            If m_windowUI IsNot Nothing Then
                m_windowUI.Dispose(Param)
            End If
            MyBase.Dispose(Param)
        End Sub

    End Class

End Class
