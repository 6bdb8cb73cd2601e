''' <summary>
''' The AutoCAD plug-ins' jobs through the real DockControl, hosted as examples/AutoCADHost does: a
''' drawing in the AutoCAD stand-in, the control in a shown palette, the drawing activated. 005 and
''' 006 give their control the same full name, so it is made from each assembly by name and called
''' late bound. 005's own copy of the code runs each job it has too; it has no Map 3D tables, so
''' those are 006's alone. Overlaying the drawing in the viewer goes through the viewer's
''' VectorLayer, which cannot load under Mono (WPF), and is not run.
''' </summary>
Public Class AutoCADTests
    Implements IDisposable

    ''' <summary>
    ''' Assembly names for Host to load. Both hold a DockControl with the same full type name (see
    ''' Host), so the assembly picks which one is tested.
    ''' </summary>
    Private Const Plugin2012 As String = "Fentafen.Mivolor.Plugins.AutoCAD"
    Private Const Plugin2014 As String = "Fentafen.Mivolor.Plugins.AutoCADFen"

    ''' <summary>
    ''' An 800 x 600 form stands in for the palette that holds the control.
    ''' </summary>
    Private ReadOnly _palette As New Form With {.Size = New Size(800, 600)}
    Private _drawing As AcadDocument
    ''' <summary>
    ''' Typed as Object so that CenterViewer and SetTableInfo bind late and the same test code
    ''' drives either assembly's control.
    ''' </summary>
    Private _dock As Object
    Private _viewer As MultiMapFrame

    Public Sub New()
        ' All four settings are off by default. Hosting happens inside each test after its own
        ' Setting calls, so a test switches settings on before calling Host.
        Setting("SynchronizeViews", False)
        Setting("ShowVisibleExtent", False)
        Setting("ShowTotalExtent", False)
        Setting("Synchronized3", False)
    End Sub

    Private Sub Host(ByVal plugin As String)
        ' Every Host call starts from a new drawing.
        _drawing = New AcadApplication().Documents.Add()
        Dim type As Type = Assembly.Load(plugin).GetType("Fentafen.Mivolor.Plugins.AutoCAD.Fentafen.Mivolor.Plugins.AutoCAD.DockControl")
        Dim dock As UserControl = CType(Activator.CreateInstance(type), UserControl)
        dock.Dock = DockStyle.Fill
        ' The control is added to the palette, which is shown and has its messages processed, and
        ' only then is the drawing activated.
        _palette.Controls.Add(dock)
        _palette.Show()
        Application.DoEvents()
        _drawing.Activate()
        _dock = dock
        ' The viewer is the control's first MultiMapFrame child.
        _viewer = dock.Controls.OfType(Of MultiMapFrame)().First()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _palette.Close()
        _palette.Dispose()
        Dim app As New AcadApplication()
        ' Closes the first document until none are left, so the next test starts without drawings.
        Do While app.Documents.Count > 0
            app.Documents(0).Close()
        Loop
    End Sub

    Private Function Entities(Of T As AcadEntity)(ByVal layer As String) As List(Of T)
        ' Selects model-space entities of type T by layer name.
        Return _drawing.ModelSpace.OfType(Of T)().Where(Function(e) e.Layer = layer).ToList()
    End Function

    ''' <summary>
    ''' The middle of the visible corners of view 3, the one view of the default layout.
    ''' </summary>
    Private Function ViewerCentre() As Double()
        ' Averages the upper-left and lower-right corners. For example, an upper-left x of 154900
        ' and a lower-right x of 155100 give 155000.
        Return New Double() {(_viewer.GetVisibleULx(3) + _viewer.GetVisibleLRx(3)) / 2, (_viewer.GetVisibleULy(3) + _viewer.GetVisibleLRy(3)) / 2}
    End Function

    <Theory>
    <InlineData(Plugin2012)>
    <InlineData(Plugin2014)>
    Public Sub PickCentresTheViewerAndACancelledPickIsPassedOver(ByVal plugin As String)
        Host(plugin)
        ' One queued pick is consumed by the first CenterViewer, which centres the viewer on it.
        _drawing.Utility.Picks.Enqueue(New Double() {155000, 463000, 0})
        _dock.CenterViewer()
        Assert.True(_viewer.IsNearToLastCoord(155000, 463000, 0.01))
        Dim centre As Double() = ViewerCentre()
        Assert.Equal(155000, centre(0), 0)
        Assert.Equal(463000, centre(1), 0)

        Using answerer As New ModalAnswerer()
            ' With no pick queued the pick is cancelled. No dialog appears and the viewer stays on
            ' 155000, 463000.
            _dock.CenterViewer()
            Application.DoEvents()
            Assert.Empty(answerer.Answered)
        End Using
        Assert.True(_viewer.IsNearToLastCoord(155000, 463000, 0.01))
    End Sub

    <Theory>
    <InlineData(Plugin2012)>
    <InlineData(Plugin2014)>
    Public Sub FootprintsAndSelectedPointAreDrawnOnTheirLayersAndRedrawnWhenTheViewerMoves(ByVal plugin As String)
        Setting("ShowVisibleExtent", True)
        Setting("ShowTotalExtent", True)
        Host(plugin)
        _viewer.GoToCoord(155000, 463000)
        Raise(_viewer, "SelectedPointChanged", 155010.0, 463020.0)

        ' The visible footprint is one closed polyline. Its coordinates are the x, y pairs
        ' upper-left, upper-right, lower-right and lower-left of view 3.
        Dim visible As AcadLWPolyline = Entities(Of AcadLWPolyline)("FentafenMivoLorVisibleExtent").Single()
        Assert.True(visible.Closed)
        Dim corners As Double() = {_viewer.GetVisibleULx(3), _viewer.GetVisibleULy(3), _viewer.GetVisibleURx(3), _viewer.GetVisibleURy(3),
                                   _viewer.GetVisibleLRx(3), _viewer.GetVisibleLRy(3), _viewer.GetVisibleLLx(3), _viewer.GetVisibleLLy(3)}
        Assert.Equal(corners, visible.Coordinates)
        ' Index 7 is the y of the fourth pair, the lower-left corner of the total extent.
        Assert.Equal(_viewer.GetTotalLLy(3), Entities(Of AcadLWPolyline)("FentafenMivoLorTotalExtent").Single().Coordinates(7))
        Assert.Equal(AcColor.acRed, _drawing.Layers.Add("FentafenMivoLorVisibleExtent").color)
        Assert.Equal(AcColor.acBlue, _drawing.Layers.Add("FentafenMivoLorTotalExtent").color)
        Dim point As AcadPoint = Entities(Of AcadPoint)("FentafenMivoLorSelectedPoint").Single()
        Assert.Equal({155010.0, 463020.0, 0.0}, point.Coordinates)
        ' The selected point lies at the raised coordinates with z 0, and the drawing's point
        ' display mode is set to 2.
        Assert.Equal(2, _drawing.GetVariable("PDMODE"))

        _viewer.GoToCoord(156000, 464000)
        ' After the move there is still one visible-extent polyline and one selected point, both
        ' redrawn at the new position: index 2 is now the new upper-right x.
        visible = Entities(Of AcadLWPolyline)("FentafenMivoLorVisibleExtent").Single()
        Assert.Equal(_viewer.GetVisibleURx(3), visible.Coordinates(2))
        Assert.Single(Entities(Of AcadPoint)("FentafenMivoLorSelectedPoint"))
    End Sub

    <Theory>
    <InlineData(Plugin2012)>
    <InlineData(Plugin2014)>
    Public Sub LinkedDrawingIsRecentredOnTheViewerAndItsZoomOrPanMovesTheViewer(ByVal plugin As String)
        Setting("SynchronizeViews", True)
        Setting("Synchronized3", True)
        Setting("ShowVisibleExtent", True)
        Host(plugin)
        ' The view size is set before the move. Afterwards it is unchanged, so following the
        ' viewer moves only the view centre.
        _drawing.SetVariable("VIEWSIZE", 250.0)
        _viewer.GoToCoord(155000, 463000)
        Dim centre As Double() = _drawing.GetVariable("VIEWCTR")
        Assert.Equal(155000, centre(0), 3)
        Assert.Equal(463000, centre(1), 3)
        Assert.Equal(250.0, _drawing.GetVariable("VIEWSIZE"))
        ' The selected point is placed at the same centre, z included.
        Assert.Equal(centre, Entities(Of AcadPoint)("FentafenMivoLorSelectedPoint").Single().Coordinates)

        _drawing.SetVariable("VIEWCTR", New Double() {155500, 463200, 0})
        ' Ending a zoom moves the viewer to the drawing's new view centre.
        _drawing.HostEndCommand("zoom")
        Assert.True(_viewer.IsNearToLastCoord(155500, 463200, 0.01))
        ' Other commands, and a pan within 30 of the viewer, leave it where it is.
        _drawing.SetVariable("VIEWCTR", New Double() {157000, 465000, 0})
        _drawing.HostEndCommand("LINE")
        ' This pan ends 10 and 20 away from the viewer's 155500, 463200, a distance of about 22.4.
        ' That is within 30, so the viewer stays put, as it also did after LINE.
        _drawing.SetVariable("VIEWCTR", New Double() {155510, 463220, 0})
        _drawing.HostEndCommand("PAN")
        Assert.True(_viewer.IsNearToLastCoord(155500, 463200, 0.01))
    End Sub

    <Theory>
    <InlineData(Plugin2012)>
    <InlineData(Plugin2014)>
    Public Sub MeasurementIsSavedAsTextDimensionOrAttributeAtThePickedPoints(ByVal plugin As String)
        Host(plugin)
        Using answerer As New ModalAnswerer(DialogResult.No)
            ' With sub-option <None> no dialog is shown. Only the second raise asks, and answering
            ' No draws nothing.
            Raise(_viewer, "AreaMeasured", 12.5, "<Save as text>", "<None>")
            Raise(_viewer, "AreaMeasured", 12.5, "<Save as text>", "<Save as text>")
            Assert.Equal("FentafenMIVOLOR|Yes|No|Saving measuring 12.5 using method <Save as text> and sub-option <Save as text>", answerer.Answered.Single())
        End Using
        Assert.Equal(0, _drawing.ModelSpace.Count)

        _drawing.Utility.Picks.Enqueue(New Double() {10, 20, 0})
        ' Yes confirms the save, and 2.5 is entered as the text height. The text is placed at the
        ' single queued pick.
        Using answerer As New ModalAnswerer(DialogResult.Yes, "2.5")
            Raise(_viewer, "AreaMeasured", 12.5, "<Save as text>", "<Save as text>")
        End Using
        Dim text As AcadText = _drawing.ModelSpace.OfType(Of AcadText)().Single()
        Assert.Equal("12.5", text.TextString)
        Assert.Equal({10.0, 20.0, 0.0}, text.InsertionPoint)
        Assert.Equal(2.5, text.Height)

        ' Seven picks. The linear dimension takes the first three (0,0, 30,0, then 15,5). The
        ' angular dimension takes the last four (vertex 0,0, 10,0, 0,10, and text at 5,5).
        For Each p As Double() In {New Double() {0, 0, 0}, New Double() {30, 0, 0}, New Double() {15, 5, 0}, New Double() {0, 0, 0}, New Double() {10, 0, 0}, New Double() {0, 10, 0}, New Double() {5, 5, 0}}
            _drawing.Utility.Picks.Enqueue(p)
        Next
        ' Each save is answered Yes and then given its text height, 3 for the linear and 4 for the
        ' angular dimension.
        Using answerer As New ModalAnswerer(DialogResult.Yes, "3", DialogResult.Yes, "4")
            Raise(_viewer, "DistanceMeasured", 30.2, "<Save as dimension>", "Linear dimension")
            Raise(_viewer, "BearingMeasured", 90.0, "<Save as dimension>", "Angular dimension")
        End Using
        Dim linear As AcadDimAligned = _drawing.ModelSpace.OfType(Of AcadDimAligned)().Single()
        Assert.Equal("30.2", linear.TextOverride)
        Assert.Equal(3.0, linear.TextHeight)
        Assert.Equal(0.0, linear.ArrowheadSize)
        Assert.Equal({30.0, 0.0, 0.0}, linear.ExtLine2Point)
        Dim angular As AcadDimAngular = _drawing.ModelSpace.OfType(Of AcadDimAngular)().Single()
        ' The bearing 90.0 appears as 90, with no decimals.
        Assert.Equal("90", angular.TextOverride)
        Assert.Equal({0.0, 10.0, 0.0}, angular.ExtLine2EndPoint)
        Assert.Equal({5.0, 5.0, 0.0}, angular.TextPosition)

        ' A cancelled pick leaves the block without its attribute definition; the next save adds it.
        Using answerer As New ModalAnswerer(DialogResult.Yes, "1.5")
            ' No pick is queued, so the pick is cancelled. Three dialogs are still answered.
            Raise(_viewer, "HeightMeasured", 1.0, "<Save as attribute>", "Height")
            Assert.Equal(3, answerer.Answered.Count)
        End Using
        _drawing.Utility.Picks.Enqueue(New Double() {40, 50, 0})
        Using answerer As New ModalAnswerer(DialogResult.Yes, "1.5")
            Raise(_viewer, "HeightMeasured", 8.75, "<Save as attribute>", "Height")
        End Using
        ' Only the second save inserted a block reference, named after the field and placed at its
        ' pick. The block's attribute definition carries this save's value and height, not the
        ' cancelled one's.
        Dim reference As AcadBlockReference = _drawing.ModelSpace.OfType(Of AcadBlockReference)().Single()
        Assert.Equal("Height", reference.Name)
        Assert.Equal({40.0, 50.0, 0.0}, reference.InsertionPoint)
        Dim attribute As AcadAttribute = _drawing.Blocks.Item(0).OfType(Of AcadAttribute)().Single()
        Assert.Equal("Height", attribute.TagString)
        Assert.Equal("8.75", attribute.TextString)
        Assert.Equal(1.5, attribute.Height)

        ' A second save in the same block shows its own value and adds no attribute definition.
        _drawing.Utility.Picks.Enqueue(New Double() {60, 70, 0})
        Using answerer As New ModalAnswerer(DialogResult.Yes, "2")
            Raise(_viewer, "HeightMeasured", 9.5, "<Save as attribute>", "Height")
        End Using
        Assert.Single(_drawing.Blocks.Item(0).OfType(Of AcadAttribute)())
        ' The new reference's own attribute holds this save's value and height. The definition in
        ' the block still has its single attribute.
        Dim value As AcadAttributeReference = CType(_drawing.ModelSpace.OfType(Of AcadBlockReference)().Last().GetAttributes(), AcadAttributeReference()).Single()
        Assert.Equal("9.5", value.TextString)
        Assert.Equal(2.0, value.Height)
    End Sub

    <Theory>
    <InlineData(Plugin2012)>
    <InlineData(Plugin2014)>
    Public Sub HeightIsSavedAsExtrusionOfThePickedRegions(ByVal plugin As String)
        Host(plugin)
        ' A closed 10 x 10 square, area 100, turned into a region. Extruding it by 12.5 gives the
        ' 1250 volume checked below.
        Dim square As AcadLWPolyline = _drawing.ModelSpace.AddLightWeightPolyline(New Double() {0, 0, 10, 0, 10, 10, 0, 10})
        square.Closed = True
        Dim region As AcadRegion = CType(_drawing.ModelSpace.AddRegion(New AcadEntity() {square}), AcadRegion())(0)
        ' Nothing picked at first; the selection set goes, so the next one in the same second can be made.
        _drawing.Utility.ScreenSelections.Enqueue(New AcadEntity() {})
        _drawing.Utility.ScreenSelections.Enqueue(New AcadEntity() {region, square})
        Using answerer As New ModalAnswerer(DialogResult.Yes, DialogResult.Yes)
            ' The first raise gets the empty selection and makes no solid. The second gets the
            ' region and the square, and only one solid results.
            Raise(_viewer, "HeightMeasured", 12.5, "<Save as extrusion (only for heights)>", "<Save as extrusion (only for heights)>")
            Raise(_viewer, "HeightMeasured", 12.5, "<Save as extrusion (only for heights)>", "<Save as extrusion (only for heights)>")
            Assert.Equal(2, answerer.Answered.Count)
        End Using
        Assert.Equal(1250.0, _drawing.ModelSpace.OfType(Of Acad3DSolid)().Single().Volume)
        ' No selection set is left behind by either save.
        Assert.Equal(0, _drawing.SelectionSets.Count)
    End Sub

    <Fact>
    Public Sub MeasurementIsSavedInTheObjectDataOfThePickedEntity()
        ' The object data tables come from a shared application property and outlive this test.
        ' That is why the table is removed in Finally.
        Dim tables As Autodesk.Gis.Map.ObjectData.Tables = Autodesk.Gis.Map.HostMapApplicationServices.Application.ActiveProject.ODTables
        Dim parcels As Autodesk.Gis.Map.ObjectData.Table = tables.Add("Parcels", "Owner", "Area")
        Try
            ' Runs only with Plugin2014, since only its control is called for object data here.
            Host(Plugin2014)
            ' SetTableInfo adds the Parcels table with its fields as the last entry of the
            ' viewer's table list.
            _dock.SetTableInfo()
            Dim infos As List(Of String) = CType(GetType(MultiMapFrame).GetField("_tableinfos", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(_viewer), List(Of String))
            Assert.Equal("Parcels,Owner,Area", infos.Last())

            Dim line As AcadLine = _drawing.ModelSpace.AddLine(New Double() {0, 0, 0}, New Double() {5, 5, 0})
            Dim editor As Autodesk.AutoCAD.EditorInput.Editor = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor
            ' The queued one-entity selection receives the record. Area is field 1, and the prompt
            ' is shown exactly once.
            editor.Selections.Enqueue(New ObjectId() {New ObjectId(line.ObjectID)})
            Using answerer As New ModalAnswerer(DialogResult.Yes, "2")
                Raise(_viewer, "AreaMeasured", 42.5, "Parcels", "Area")
            End Using
            Dim record As Autodesk.Gis.Map.ObjectData.Record = parcels.GetRecords(New ObjectId(line.ObjectID)).Single()
            Assert.Equal(42.5, record(1).DoubleValue)
            Assert.Equal({"Select an entity:"}, editor.Messages.Where(Function(m) m = "Select an entity:"))

            ' A cancelled pick, two entities picked, or an unknown field add no record.
            editor.Selections.Enqueue(New ObjectId() {New ObjectId(line.ObjectID), New ObjectId(line.ObjectID)})
            Using answerer As New ModalAnswerer(DialogResult.Yes, "2", DialogResult.Yes, "2", DialogResult.Yes, "2", DialogResult.OK)
                Raise(_viewer, "AreaMeasured", 1.0, "Parcels", "Area")
                Raise(_viewer, "AreaMeasured", 1.0, "Parcels", "Area")
                Raise(_viewer, "AreaMeasured", 1.0, "Parcels", "Volume")
                Assert.Equal("Fentafen plug-in|OK|Field Volume in object table Parcels not found.", answerer.Answered.Last())
            End Using
            Assert.Contains(vbCrLf & " Invalid selection! ", editor.Messages)
            Assert.Contains(vbCrLf & " User cancelled! ", editor.Messages)
            Assert.Single(parcels.GetRecords(New ObjectId(line.ObjectID)))
        Finally
            ' Removing the table in Finally keeps it from leaking into later tests even when an
            ' assertion fails.
            tables.RemoveTable("Parcels")
        End Try
    End Sub

End Class
