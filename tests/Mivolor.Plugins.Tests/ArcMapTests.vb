''' <summary>
''' The ArcMap add-in's jobs through its real classes, hosted as examples/ArcMapHost does. ArcMap
''' loads an add-in once per session and the add-in keeps its first hook, so every test shares one
''' application and starts a new document with a map of its own. Overlaying the layers in the viewer,
''' with their symbology translated, goes through the viewer's VectorLayer, which cannot load under
''' Mono (WPF), and is not run.
''' </summary>
Public Class ArcMapTests
    Implements IDisposable

    Private Const WindowId As String = "FentafenMivolorPluginsArcMap_FentafenMIVOLORDockableWindow"
    Private Shared s_app As MxApplication

    ''' <summary>
    ''' Each test instance owns this map. The constructor gives it a fixed extent and makes it the
    ''' document's map through StartNew, so layers and graphics from one test never reach another.
    ''' </summary>
    Private ReadOnly _map As New Map()
    ''' <summary>
    ''' Read by reflection from a non-public shared property of the dockable window. It holds
    ''' whatever viewer that property returns when the test is constructed, so every test inspects
    ''' the viewer the add-in itself drives.
    ''' </summary>
    Private ReadOnly _viewer As MultiMapFrame

    Public Sub New()
        ' Each test starts with view synchronisation and both footprints switched off. A test that
        ' checks one of them switches it on before it acts.
        Setting("SynchronizeViews", False)
        Setting("ShowVisibleExtent", False)
        Setting("ShowTotalExtent", False)
        Setting("Synchronized3", False)
        Dim extent As New Envelope()
        ' The extent is 800 by 600 map units (155400 - 154600 and 463300 - 462700). This matches
        ' an 800 x 600 display one unit per pixel, which the centre-tool test relies on: pixel
        ' 200, 150 gives 154600 + 200 = 154800 and 463300 - 150 = 463150.
        extent.PutCoords(154600, 462700, 155400, 463300)
        _map.Extent = extent
        ' One-time hosting. The application is built around a throwaway map, the add-in is
        ' initialised against it, and the window type is registered under WindowId. Later
        ' instances skip this and reuse the same application and hook.
        If s_app Is Nothing Then
            s_app = New MxApplication(New Map())
            Dim startup As New Fentafen.Mivolor.Plugins.ArcMap.My.Internal.AddInStartupObject()
            startup.HostInitialize(s_app)
            s_app.RegisterDockableWindow(WindowId, GetType(FentafenMIVOLORDockableWindow.AddinImpl))
        End If
        ' The window is shown and pending messages are processed before the new document starts,
        ' and Dispose hides it again. So every test begins with the viewer window visible.
        Window.Show(True)
        Application.DoEvents()
        Document.StartNew(_map)
        ' This reflection lookup is by name, so renaming MivolorViewer1 breaks it at run time, not
        ' at compile time.
        _viewer = CType(GetType(FentafenMIVOLORDockableWindow).GetProperty("MivolorViewer1", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), MultiMapFrame)
    End Sub

    ''' <summary>
    ''' Only the window is hidden here. s_app and the add-in stay alive for the next test, which
    ''' must not depend on state this one left in the viewer.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Window.Show(False)
    End Sub

    Private Shared ReadOnly Property Document As MxDocument
        Get
            Return CType(s_app.Document, MxDocument)
        End Get
    End Property

    Private Shared ReadOnly Property Window As IDockableWindow
        Get
            ' Looks the window up under the same id the constructor registered it with. A mismatch
            ' would find no window.
            Return s_app.GetDockableWindow(New ESRI.ArcGIS.esriSystem.UID With {.Value = WindowId})
        End Get
    End Property

    Private Function Graphics(ByVal map As Map) As List(Of IElement)
        Dim result As New List(Of IElement)
        ' Reset is needed so the walk starts at the first element even after an earlier walk
        ' reached the end. The result keeps the map's order, so index 0 is the first element
        ' added.
        map.Reset()
        Dim e As IElement = map.Next()
        Do While e IsNot Nothing
            result.Add(e)
            e = map.Next()
        Loop
        Return result
    End Function

    Private Function TableInfos() As List(Of String)
        ' Reads the viewer's private _tableinfos field by name. The field name must stay in step
        ' with MultiMapFrame.
        Return CType(GetType(MultiMapFrame).GetField("_tableinfos", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(_viewer), List(Of String))
    End Function

    ''' <summary>
    ''' A feature layer on a workspace of its own, with the given fields and one feature per shape.
    ''' </summary>
    Private Shared Function NewLayer(ByVal name As String, ByVal fields As IField(), ByVal ParamArray shapes() As IGeometry) As FeatureLayer
        ' Fields are added in the order given, so field index 0 is the first field passed.
        ' Features are created in shape order; the measurement test fetches its three as 1, 2 and
        ' 3.
        Dim all As New Fields()
        For Each f As IField In fields
            all.AddField(f)
        Next
        Dim featureClass As New FeatureClass(all, New Workspace())
        For Each shape As IGeometry In shapes
            featureClass.CreateFeature().Shape = shape
        Next
        ' Every layer gets a simple marker renderer, whatever its geometry.
        Return New FeatureLayer With {.Name = name, .FeatureClass = featureClass, .Renderer = New SimpleRenderer With {.Symbol = New SimpleMarkerSymbol()}}
    End Function

    Private Shared Function NewPoint(ByVal x As Double, ByVal y As Double) As ESRI.ArcGIS.Geometry.Point
        Dim p As New ESRI.ArcGIS.Geometry.Point()
        p.PutCoords(x, y)
        Return p
    End Function

    <Fact>
    Public Sub ButtonShowsAndHidesTheViewer()
        Dim button As New FentafenMIVOLORViewerButton()
        ' The constructor left the window visible, so the first click hides it and the second
        ' shows it again.
        button.HostClick()
        Assert.False(Window.IsVisible())
        button.HostClick()
        Assert.True(Window.IsVisible())
    End Sub

    <Fact>
    Public Sub CentreToolAsksToOpenTheViewerCentresItAndListsTheLayersAsTables()
        ' Parcels has a double, a date and a string field. Wells has a small integer, and Notes
        ' has only a date. The expected table list at the end leaves out the date fields, lists
        ' the group's children by their own names, and has no entry for Notes.
        Dim parcels As FeatureLayer = NewLayer("Parcels", {New Field("Height", esriFieldType.esriFieldTypeDouble), New Field("Built", esriFieldType.esriFieldTypeDate), New Field("Owner", esriFieldType.esriFieldTypeString)}, NewPoint(155000, 463000))
        Dim group As New GroupLayer With {.Name = "Group"}
        group.Add(NewLayer("Wells", {New Field("Depth", esriFieldType.esriFieldTypeSmallInteger)}, NewPoint(155100, 463100)))
        group.Add(NewLayer("Notes", {New Field("Built", esriFieldType.esriFieldTypeDate)}, NewPoint(155100, 463100)))
        _map.AddLayer(parcels)
        _map.AddLayer(group)
        ' The window is hidden first, so a click with the tool has to ask before opening the
        ' viewer.
        Window.Show(False)
        Dim tool As New FentafenMIVOLORCenterTool()
        tool.HostActivate()
        Assert.Equal(Cursors.Cross, tool.Cursor)

        ' The pixel 200, 150 of the 800 x 600 display is map point 154800, 463150.
        Using answerer As New ModalAnswerer(DialogResult.No)
            tool.HostMouseUp(200, 150)
            ' The answered dialog is recorded as caption|buttons|text. Answering No leaves the
            ' window hidden and the viewer not centred on the clicked point.
            Assert.Equal("FentafenMIVOLOR extension|Yes|No|Open FentafenMIVOLOR viewer?", answerer.Answered.Single())
        End Using
        Assert.False(Window.IsVisible())
        Assert.False(_viewer.IsNearToLastCoord(154800, 463150, 0.01))

        Using answerer As New ModalAnswerer(DialogResult.Yes)
            tool.HostMouseUp(200, 150)
        End Using
        Assert.True(Window.IsVisible())
        Assert.True(_viewer.IsNearToLastCoord(154800, 463150, 0.01))
        Assert.Equal({"Parcels,Height,Owner", "Wells,Depth"}, TableInfos())
    End Sub

    <Fact>
    Public Sub FootprintsAndSelectedPointAreDrawnAsNamedGraphicsAndReplacedOnEachChange()
        Setting("ShowVisibleExtent", True)
        Setting("ShowTotalExtent", True)
        Dim own As New PolygonElement With {.Name = "Mine"}
        ' Inserted at index 0 with a name of its own. It must still be first afterwards, showing
        ' the add-in adds its graphics without touching existing ones.
        _map.AddElement(own, 0)
        _viewer.GoToCoord(155200, 463200)
        Raise(_viewer, "SelectedPointChanged", 155210.0, 463220.0)

        Dim drawn As List(Of IElement) = Graphics(_map)
        Assert.Same(own, drawn(0))
        ' The add-in's graphics are told apart by the name Fentafen. The visible extent comes
        ' first (red outline, point 0 at the upper-left x and point 2 at the lower-right y of view
        ' 3). The total extent comes second (blue outline, point 1 at the upper-right x).
        Dim polygons As List(Of PolygonElement) = drawn.OfType(Of PolygonElement)().Where(Function(e) e.Name = "Fentafen").ToList()
        Assert.Equal(2, polygons.Count)
        Dim visible As IPointCollection = CType(polygons(0).Geometry, IPointCollection)
        Assert.Equal(_viewer.GetVisibleULx(3), visible.Point(0).X, 6)
        Assert.Equal(_viewer.GetVisibleLRy(3), visible.Point(2).Y, 6)
        Assert.Equal(255, CType(polygons(0).Symbol.Outline.Color, IRgbColor).Red)
        Assert.Equal(255, CType(polygons(1).Symbol.Outline.Color, IRgbColor).Blue)
        Assert.Equal(_viewer.GetTotalURx(3), CType(polygons(1).Geometry, IPointCollection).Point(1).X, 6)
        ' The selected point is a single cross marker at the raised x, 155210.
        Dim cross As MarkerElement = drawn.OfType(Of MarkerElement)().Single()
        Assert.Equal(155210, CType(cross.Geometry, IPoint).X)
        Assert.Equal(esriSimpleMarkerStyle.esriSMSCross, CType(cross.Symbol, ISimpleMarkerSymbol).Style)

        _viewer.GoToCoord(155600, 463600)
        drawn = Graphics(_map)
        ' Four elements after the move: the own element, two footprints and one marker. The old
        ' graphics were replaced, not added to.
        Assert.Equal(4, drawn.Count)
        Assert.Equal(_viewer.GetVisibleULx(3), CType(drawn.OfType(Of PolygonElement)().ElementAt(1).Geometry, IPointCollection).Point(0).X, 6)
    End Sub

    <Fact>
    Public Sub LinkedMapAndViewerFollowEachOther()
        Setting("SynchronizeViews", True)
        Setting("Synchronized3", True)
        _map.AddLayer(NewLayer("Parcels", {}, NewPoint(155000, 463000)))
        ' Moving the viewer recentres the map on 156500, 464500 and keeps its 600-unit height, so
        ' only the centre changes and not the scale.
        _viewer.GoToCoord(156500, 464500)
        Dim extent As IEnvelope = _map.Extent
        Assert.Equal(156500, (extent.XMin + extent.XMax) / 2, 6)
        Assert.Equal(464500, (extent.YMin + extent.YMax) / 2, 6)
        Assert.Equal(600, extent.YMax - extent.YMin, 6)

        ' The reverse direction: recentring the map and refreshing moves the viewer to the new
        ' centre within 0.01.
        extent.CenterAt(NewPoint(157000, 465000))
        _map.Extent = extent
        _map.Refresh()
        Assert.True(_viewer.IsNearToLastCoord(157000, 465000, 0.01))
    End Sub

    <Fact>
    Public Sub NewOrOpenedDocumentResetsTheViewer()
        Setting("ShowVisibleExtent", True)
        Setting("SynchronizeViews", True)
        Dim opened As New Map()
        opened.AddLayer(NewLayer("Roads", {New Field("Width", esriFieldType.esriFieldTypeSingle)}, NewPoint(155000, 463000)))
        ' Opening another map draws one footprint polygon, because only the visible extent is on.
        ' It also lists its table, and from then on this opened map, not _map, drives the viewer.
        Document.Open(opened)
        Assert.Single(Graphics(opened).OfType(Of PolygonElement)())
        Assert.Contains("Roads,Width", TableInfos())

        Dim extent As IEnvelope = opened.Extent
        extent.CenterAt(NewPoint(158000, 466000))
        opened.Extent = extent
        opened.Refresh()
        Assert.True(_viewer.IsNearToLastCoord(158000, 466000, 0.01))
    End Sub

    <Fact>
    Public Sub MeasurementIsStoredInTheSelectedFeaturesInOneEditOperation()
        ' Field indexes are Height 0, Label 1, Built 2 and Floors 3. Features 1 and 3 are selected
        ' and feature 2 is not.
        Dim layer As FeatureLayer = NewLayer("Parcels", {New Field("Height", esriFieldType.esriFieldTypeDouble), New Field("Label", esriFieldType.esriFieldTypeString), New Field("Built", esriFieldType.esriFieldTypeDate), New Field("Floors", esriFieldType.esriFieldTypeSmallInteger)}, NewPoint(1, 1), NewPoint(2, 2), NewPoint(3, 3))
        _map.AddLayer(layer)
        Dim selection As SelectionSet = CType(layer.SelectionSet, SelectionSet)
        selection.Add(1)
        selection.Add(3)
        Dim featureClass As FeatureClass = CType(layer.FeatureClass, FeatureClass)
        Dim log As List(Of String) = CType(featureClass.Workspace, Workspace).EditLog

        ' The lower-case field name still reaches Height. The value goes only into the selected
        ' features, and the log shows one session and one operation named Save measurement,
        ' stopped with saving.
        Raise(_viewer, "HeightMeasured", 12.5, "Parcels", "height")
        Assert.Equal(12.5, featureClass.GetFeature(1).Value(0))
        Assert.Null(featureClass.GetFeature(2).Value(0))
        Assert.Equal(12.5, featureClass.GetFeature(3).Value(0))
        Assert.Equal({"StartEditing", "StartOperation", "Store 1", "Store 3", "StopOperation Save measurement", "StopEditing True"}, log)

        ' An edit session the user has open stays open.
        Dim editor As ESRI.ArcGIS.Editor.IEditor = CType(s_app.FindExtensionByCLSID(New ESRI.ArcGIS.esriSystem.UID With {.Value = "esriEditor.Editor"}), ESRI.ArcGIS.Editor.IEditor)
        ' Because the session was started outside the add-in, the log below has an operation but
        ' no StartEditing or StopEditing.
        editor.StartEditing(featureClass.Workspace)
        log.Clear()
        Raise(_viewer, "DistanceMeasured", 7.25, "Parcels", "Label")
        ' The text field receives the measurement as its string form, 7.25.
        Assert.Equal("7.25", featureClass.GetFeature(3).Value(1))
        Assert.Equal({"StartOperation", "Store 1", "Store 3", "StopOperation Save measurement"}, log)
        editor.StopEditing(True)
        log.Clear()

        Using answerer As New ModalAnswerer()
            Raise(_viewer, "AreaMeasured", 30.0, "Parcels", "Built")
            ' A date field is refused with a message before any editing starts, so the log stays
            ' empty and nothing is stored.
            Assert.Equal("FentafenMIVOLOR plug-in|OK|Field Built in layer Parcels is not a valid type for measurements", answerer.Answered.Single())
        End Using
        Assert.Empty(log)
        Assert.Null(featureClass.GetFeature(1).Value(2))

        ' A value the field cannot hold undoes the operation and the session begun for it, and says why.
        Using answerer As New ModalAnswerer()
            ' 40000 exceeds the range of a small integer field (-32768 to 32767). Storing it
            ' fails, the operation is aborted, and the session is stopped without saving, leaving
            ' the editor not editing.
            Raise(_viewer, "AreaMeasured", 40000.0, "Parcels", "Floors")
            Assert.StartsWith("FentafenMIVOLOR plug-in|OK|", answerer.Answered.Single())
        End Using
        Assert.Equal({"StartEditing", "StartOperation", "AbortOperation", "StopEditing False"}, log)
        Assert.Equal(ESRI.ArcGIS.Editor.esriEditState.esriStateNotEditing, editor.EditState)
    End Sub

End Class
