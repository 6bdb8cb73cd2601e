Imports System.Drawing
Imports Mivolor.Tests.VB.ModalAnswerer

''' <summary>
''' The viewer control as the plug-ins host it: in a shown form, driven through its public API and
''' its toolbar, its events read back.
''' </summary>
<Collection("Registry")>
Public Class MultiMapFrameTests

    ''' <summary>
    ''' Shows the viewer in a form, with the given data sources (none by default: the views open
    ''' empty, and no library is refused with a message).
    ''' </summary>
    Private Shared Function Host(ByVal viewer As MultiMapFrame, ByVal ParamArray datasources() As String) As Form
        ' A new, empty collection drops whatever an earlier test stored. Assigning the property
        ' back after AddRange runs its setter again, since AddRange only changed the collection in
        ' place.
        UserSettings.Datasources = New Specialized.StringCollection()
        UserSettings.Datasources.AddRange(datasources)
        UserSettings.Datasources = UserSettings.Datasources
        Dim form As New Form With {.Size = New Size(800, 600)}
        viewer.Dock = DockStyle.Fill
        form.Controls.Add(viewer)
        ' Showing the form and pumping messages once lets the viewer handle what showing it queued
        ' before the test drives it.
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>
    ''' The three settings describe one projection and are set together. Extents are reported in
    ''' this GIS projection, as the GoToCoord test shows.
    ''' </summary>
    Private Shared Sub UseGisProjection(ByVal epsg As Integer, ByVal name As String, ByVal params As String)
        UserSettings.GISProjectionEPSG = epsg
        UserSettings.GISProjectionName = name
        UserSettings.GISProjectionParams = params
    End Sub

    <Fact>
    Public Sub EachLayoutShowsItsViews()
        ' The layout starts at Mono; by the end of the test, Penta is stored in the same setting.
        UserSettings.LayoutType = Layout.Mono
        Dim viewer As New MultiMapFrame()
        Dim layouts As New List(Of String)
        Dim obliques As New List(Of String)
        AddHandler viewer.LayoutChanged, Sub(layout) layouts.Add(layout)
        AddHandler viewer.ObliqueLoaded, Sub(id, width, height, ulx, uly, urx, ury, llx, lly, lrx, lry, view) obliques.Add(view & " " & id)
        Dim centres As New Dictionary(Of Integer, Double())
        ' Only the latest extent of each view is kept, keyed by view number 1 to 5.
        AddHandler viewer.ExtentChanged, Sub(ulx, uly, urx, ury, lrx, lry, llx, lly, x, y, view) centres(view) = New Double() {x, y}
        ' A server account of the imaging stand-in, which has an oblique image for every place.
        Using form As Form = Host(viewer, New Datasource("user", "secret").AsEncryptedConnString())
            Dim items() As ToolStripMenuItem = {viewer.SingleViewMenuItem, viewer.DualViewMenuItem, viewer.ThreeViewMenuItem, viewer.FourViewMenuItem, viewer.PentaViewMenuItem}
            ' These are the views of each layout, in the order of the menu items: Single shows
            ' view 3 only, Dual shows views 1 and 3, Three shows 3, 4 and 5, Four shows the four
            ' obliques, and Penta shows all five. View 3 is the ortho mosaic and the main view.
            Dim views()() As Integer = {New Integer() {3}, New Integer() {1, 3}, New Integer() {3, 4, 5}, New Integer() {1, 2, 4, 5}, New Integer() {1, 2, 3, 4, 5}}
            Dim frames() As MapFrame = {viewer.ViewFrame1, viewer.ViewFrame2, viewer.ViewFrame3, viewer.ViewFrame4, viewer.ViewFrame5}
            ' The centre is set once, before the loop, and every later layout must keep it in each
            ' of its views.
            viewer.GoToCoord(260000, 6250000)
            For i As Integer = 0 To items.Length - 1
                items(i).PerformClick()
                Application.DoEvents()
                For v As Integer = 1 To 5
                    ' Each view is checked both through IsViewActive and through its frame's
                    ' visibility, so inactive views must also be hidden.
                    Assert.Equal(views(i).Contains(v), viewer.IsViewActive(v))
                    Assert.Equal(views(i).Contains(v), frames(v - 1).Visible)
                Next
                ' Every view of the new layout shows the place that the viewer showed before.
                For Each v As Integer In views(i)
                    ' Precision 0 compares after rounding to whole units, so the centre may be off
                    ' by less than half a unit.
                    Assert.Equal(260000, centres(v)(0), 0)
                    Assert.Equal(6250000, centres(v)(1), 0)
                Next
            Next
            Assert.Equal(New String() {"Mono", "Mono", "Dual", "Tri", "Tetra", "Penta"}, layouts.ToArray())
            ' Frames 1, 2, 4 and 5 are the west, east, north and south oblique views, shown as
            ' discrete images; frame 3 is the ortho mosaic.
            Assert.Equal(New String() {"WEST", "EAST", "ORTHO", "NORTH", "SOUTH"}, frames.Select(Function(f) f.Mode).ToArray())
            Assert.Equal(New String() {"DISCRETE", "DISCRETE", "MOSAIC", "DISCRETE", "DISCRETE"}, Enumerable.Range(1, 5).Select(Function(v) viewer.GetViewType(v)).ToArray())
            Assert.True(viewer.IsViewMain(3))
            Assert.Equal(Layout.Penta, UserSettings.LayoutType)
            ' The last image of each oblique view is the one that it shows.
            For Each v As Integer In New Integer() {1, 2, 4, 5}
                ' The ObliqueLoaded log can hold several images per view, and the last one for
                ' each view must match the image its frame shows.
                Assert.Equal(v & " " & frames(v - 1).Map.DiscreteImageInfo.ObliqueID, obliques.Last(Function(o) o.StartsWith(v & " ")))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub TheLicensingLogHoldsWhatTheViewerRefusedFromStartToEnd()
        ' An empty folder has no metadata, so the library is refused with MetadataFileNotFound,
        ' and the answerer closes the refusal message with OK.
        Dim library As String = LicenseTests.NewFolder()
        Using answerer As New ModalAnswerer(DialogResult.OK)
            Using form As Form = Host(New MultiMapFrame(), New Datasource(library).AsEncryptedConnString())
            End Using
        End Using
        Dim log As String = File.ReadAllText(Fentafen.Mivolor.Licensing.Logger.GetFilename())
        ' The expected text is built from the result and the library path, and LastIndexOf finds
        ' its most recent entry in the log.
        Dim refusal As Integer = log.LastIndexOf(Datasource.LibraryLicenseMessage(VerifyLicenseResult.MetadataFileNotFound, library))
        ' The refusal must fall between the last start-up marker and the last finished marker,
        ' bounds included, so it belongs to this run of the viewer.
        Assert.InRange(refusal, log.LastIndexOf("APPLICATION STARTUP"), log.LastIndexOf("APPLICATION FINISHED"))
    End Sub

    <Fact>
    Public Sub GoToCoordReportsTheExtentInTheGisProjection()
        ' With WGS 84 as the GIS projection, the reported extents are longitudes and latitudes.
        UseGisProjection(4326, "WGS 84", "+proj=longlat +datum=WGS84 +no_defs")
        UserSettings.LayoutType = Layout.Mono
        Try
            Dim viewer As New MultiMapFrame()
            Dim extents As New List(Of Double())
            AddHandler viewer.ExtentChanged, Sub(ulx, uly, urx, ury, lrx, lry, llx, lly, x, y, view) extents.Add(New Double() {ulx, uly, urx, ury, lrx, lry, llx, lly, x, y, view})
            Using form As Form = Host(viewer)
                ' Extents raised while hosting are dropped, so only those from GoToCoord are
                ' checked.
                extents.Clear()
                viewer.GoToCoord(2.17, 41.38)
                Dim e() As Double = extents.Last()
                ' The handler's last value is the view number: in Mono this is view 3, the main
                ' view.
                Assert.Equal(3.0, e(10))
                Assert.Equal(2.17, e(8), 4)
                Assert.Equal(41.38, e(9), 4)
                ' Corners come in the order UL, UR, LR, LL. The left corners (indices 0 and 6) lie
                ' west of 2.17, and the right ones (2 and 4) lie east of it.
                Assert.True(e(0) < 2.17 AndAlso 2.17 < e(2) AndAlso e(6) < 2.17 AndAlso 2.17 < e(4))
                ' Likewise, the upper corners (indices 1 and 3) lie north of 41.38, and the lower
                ' ones (5 and 7) lie south of it.
                Assert.True(e(1) > 41.38 AndAlso 41.38 > e(5) AndAlso e(3) > 41.38 AndAlso 41.38 > e(7))
                Dim visible() As Double = {viewer.GetVisibleULx(3), viewer.GetVisibleULy(3), viewer.GetVisibleURx(3), viewer.GetVisibleURy(3), viewer.GetVisibleLRx(3), viewer.GetVisibleLRy(3), viewer.GetVisibleLLx(3), viewer.GetVisibleLLy(3)}
                ' The visible getters return the same eight values, in the same corner order, as
                ' the event.
                Assert.Equal(e.Take(8).ToArray(), visible)
                ' The mosaic has no image beyond the view: the total extent is the visible one.
                Assert.Equal(visible, New Double() {viewer.GetTotalULx(3), viewer.GetTotalULy(3), viewer.GetTotalURx(3), viewer.GetTotalURy(3), viewer.GetTotalLRx(3), viewer.GetTotalLRy(3), viewer.GetTotalLLx(3), viewer.GetTotalLLy(3)})
                ' 2.1701 is 0.0001 from the last coordinate, inside the 0.001 tolerance; 2.2 is
                ' 0.03 away and outside it.
                Assert.True(viewer.IsNearToLastCoord(2.1701, 41.38, 0.001))
                Assert.False(viewer.IsNearToLastCoord(2.2, 41.38, 0.001))
                ' View 7 does not exist, and its corner reads as 0.
                Assert.Equal(0.0, viewer.GetVisibleULx(7))
            End Using
        Finally
            ' This runs whatever the outcome and puts back the spherical Mercator projection (EPSG
            ' 3785) for the tests that follow.
            UseGisProjection(3785, "Mercator Spheric", "+proj=merc +a=6378137 +b=6378137 +lat_ts=0.0 +lon_0=0.0 +x_0=0.0 +y_0=0 +k=1.0 +units=m +nadgrids=@null +no_defs")
        End Try
    End Sub

    <Fact>
    Public Sub SavedMeasurementsCarryTheTableAndFieldsChosenInTheSettings()
        UserSettings.LayoutType = Layout.Mono
        ' With WGS84LatLon, saved locations are given in degrees; the setting is set back to
        ' Mercator once the viewer is closed.
        UserSettings.SaveLocationProjection = "WGS84LatLon"
        Dim viewer As New MultiMapFrame()
        ' The table info is a table name followed by its field names, which the settings dialog
        ' offers in its table and field lists.
        viewer.AddTableInfo("Parcels,AREA,LEN,LON,LAT")
        Dim events As New List(Of String)
        AddHandler viewer.DistanceMeasured, Sub(m, t, f) events.Add(String.Format(Globalization.CultureInfo.InvariantCulture, "Distance {0} {1} {2}", m, t, f))
        AddHandler viewer.LocationXMeasured, Sub(m, t, f) events.Add(String.Format(Globalization.CultureInfo.InvariantCulture, "X {0:0.000} {1} {2}", m, t, f))
        AddHandler viewer.LocationYMeasured, Sub(m, t, f) events.Add(String.Format(Globalization.CultureInfo.InvariantCulture, "Y {0:0.000} {1} {2}", m, t, f))
        AddHandler viewer.TableForSavingChanged, Sub(t) events.Add("Table " & t)
        Using form As Form = Host(viewer)
            Dim frame As MapFrame = viewer.ViewFrame3
            ' The settings dialog is answered by choosing the table and one field for each
            ' measured value, then saving.
            Using New ModalAnswerer(
                Sub(f)
                    Find(Of ComboBox)(f, "cmbTable").SelectedItem = "Parcels"
                    Find(Of ComboBox)(f, "cmbFieldDistance").SelectedItem = "LEN"
                    Find(Of ComboBox)(f, "cmbFieldX").SelectedItem = "LON"
                    Find(Of ComboBox)(f, "cmbFieldY").SelectedItem = "LAT"
                    Click(f, "btnSave")
                End Sub)
                viewer.SettingsButton.PerformClick()
            End Using
            ' Not saved before saving starts.
            frame.Tool_DistanceMeasured(Nothing, New Global.Mivolor.Controls.SingleValueMeasuredEventArgs(12.5, frame.Map, True))
            ' Saving starts only here, so the 12.5 measured just before raised no event; the
            ' expected list begins with the table change.
            viewer.StartSavingMeasurementsMenuItem.PerformClick()
            Assert.True(viewer.SaveButtonChecked)
            ' A line still being drawn is no measurement yet.
            frame.Tool_DistanceMeasured(Nothing, New Global.Mivolor.Controls.SingleValueMeasuredEventArgs(3, frame.Map, False))
            ' The third argument marks a finished measurement, which is why the unfinished 3 above
            ' is missing from the expected list.
            frame.Tool_DistanceMeasured(Nothing, New Global.Mivolor.Controls.SingleValueMeasuredEventArgs(12.5, frame.Map, True))
            ' 111319.49079327357 m is 2π·6378137/360, one degree of longitude at the equator on
            ' the spherical Mercator datum. Saved in WGS84LatLon, it reads as X 1.000 and Y 0.000.
            frame.Tool_LocationMeasured(Nothing, New Global.Mivolor.Controls.PointMeasuredEventArgs(111319.49079327357, 0, frame.Map))
            Using New ModalAnswerer(
                Sub(f)
                    ' Choosing <None> as the table also detaches the fields: the next distance is
                    ' reported with <None> as both table and field.
                    Find(Of ComboBox)(f, "cmbTable").SelectedItem = "<None>"
                    Click(f, "btnSave")
                End Sub)
                viewer.SettingsButton.PerformClick()
            End Using
            frame.Tool_DistanceMeasured(Nothing, New Global.Mivolor.Controls.SingleValueMeasuredEventArgs(7, frame.Map, True))
        End Using
        UserSettings.SaveLocationProjection = "Mercator"
        ' Each event is formatted with the invariant culture, so the expected strings hold in any
        ' locale.
        Assert.Equal(New String() {"Table Parcels", "Distance 12.5 Parcels LEN", "X 1.000 Parcels LON", "Y 0.000 Parcels LAT", "Table <None>", "Distance 7 <None> <None>"}, events.ToArray())
    End Sub

    <Fact>
    Public Sub ExportAndPrintPreviewShowEveryActiveView()
        UserSettings.LayoutType = Layout.Dual
        Dim viewer As New MultiMapFrame()
        Using form As Form = Host(viewer)
            Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".bmp")
            ' The export covers the whole content panel, whose size the bitmap must match.
            viewer.ExportAllViews(file, ExtractFileType.BMP)
            Using image As New Bitmap(file)
                Assert.Equal(viewer.toolStripContainer2.ContentPanel.Size, image.Size)
            End Using
            IO.File.Delete(file)
            ' Mono prints and previews only on an installed printer: the pages are drawn as the
            ' document's controller would draw them, into a bitmap.
            Dim document As Drawing.Printing.PrintDocument = viewer.MivolorPrintDocument1
            ' OnBeginPrint and OnPrintPage are protected, hence the reflection; OnBeginPrint is
            ' called first so the document can set up its pages.
            Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
            GetType(Drawing.Printing.PrintDocument).GetMethod("OnBeginPrint", flags).Invoke(document, New Object() {New Drawing.Printing.PrintEventArgs()})
            Dim pages As Integer
            ' The bitmap is a letter page in hundredths of an inch, 850 by 1100, with 50-unit
            ' margins around a 750 by 1000 area.
            Using page As New Bitmap(850, 1100), g As Graphics = Graphics.FromImage(page)
                Dim e As Drawing.Printing.PrintPageEventArgs
                Do
                    ' A new argument object for each page starts HasMorePages at False, and the
                    ' loop goes on only while the document sets it.
                    e = New Drawing.Printing.PrintPageEventArgs(g, New Rectangle(50, 50, 750, 1000), New Rectangle(0, 0, 850, 1100), New Drawing.Printing.PageSettings())
                    GetType(Drawing.Printing.PrintDocument).GetMethod("OnPrintPage", flags).Invoke(document, New Object() {e})
                    pages += 1
                Loop While e.HasMorePages
            End Using
            ' Dual shows two views, and each active view gets its own page.
            Assert.Equal(2, pages)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateCheckOffersANewerVersionOnly()
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xml")
        ' The update file offers version 4.1.0 and is written as XML to the path that the
        ' UpdateFile machine setting then points to.
        Dim update As New Fentafen.Mivolor.Licensing.UpdateFile With {.Version = "4.1.0", .InstallerPath = "setup.exe", .WhatsNew = "Faster overlays"}
        Using stream As IO.Stream = IO.File.Create(file)
            Dim serializer As New Xml.Serialization.XmlSerializer(GetType(Fentafen.Mivolor.Licensing.UpdateFile))
            serializer.Serialize(stream, update)
        End Using
        MachineSettings.SaveSetting("UpdateFile", file)
        Try
            Dim viewer As New MultiMapFrame()
            viewer.SetProductNameAndVersion("Viewer", "4.1.0")
            Dim answers As New List(Of String)
            Using form As Form = Host(viewer)
                ' First the viewer's version equals the one offered, then it is older: the first
                ' check shows the Update dialog, the second a New version offer.
                For Each version As String In New String() {"4.1.0", "4.0.2"}
                    viewer.SetProductNameAndVersion("Viewer", version)
                    ' Each check's dialog is answered No, and its captions are copied before the
                    ' answerer is disposed.
                    Using answerer As New ModalAnswerer(DialogResult.No)
                        viewer.UpdateMenuItem.PerformClick()
                        answers.AddRange(answerer.Captions)
                    End Using
                Next
            End Using
            Assert.Equal(2, answers.Count)
            Assert.StartsWith("Update|", answers(0))
            Assert.StartsWith("New version|", answers(1))
        Finally
            ' The machine setting is cleared and the file deleted even if an assertion fails.
            MachineSettings.SaveSetting("UpdateFile", String.Empty)
            IO.File.Delete(file)
        End Try
    End Sub

End Class
