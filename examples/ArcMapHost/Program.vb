''' <summary>
''' Does ArcMap's part for the ArcMap add-in (008): starts the stand-in with a map holding a point,
''' a line and a polygon layer around X Y (given on the command line), loads the add-in, creates its
''' dockable window by ID, clicks the viewer button and uses the centre tool at the map's middle
''' pixel. Runs until the viewer window is closed.
''' </summary>
Module Program

    Sub Main(ByVal args As String())
        Dim x As Double = If(args.Length >= 2, Double.Parse(args(0), CultureInfo.InvariantCulture), 155000)
        Dim y As Double = If(args.Length >= 2, Double.Parse(args(1), CultureInfo.InvariantCulture), 463000)

        Dim map As New Map()
        Dim extent As New Envelope()
        extent.PutCoords(x - 400, y - 300, x + 400, y + 300)
        map.Extent = extent
        map.AddLayer(NewLayer("Wells", NewGeometry(New Multipoint(), x, y)))
        map.AddLayer(NewLayer("Roads", NewGeometry(New Polyline(), x - 200, y - 50, x + 200, y + 50)))
        Dim ring As Ring = NewGeometry(New Ring(), x - 100, y - 100, x - 100, y + 100, x + 100, y + 100, x + 100, y - 100)
        Dim parcel As New Polygon()
        parcel.AddGeometry(ring)
        map.AddLayer(NewLayer("Parcels", parcel))

        Dim app As New MxApplication(map)
        Dim startup As New Fentafen.Mivolor.Plugins.ArcMap.My.Internal.AddInStartupObject()
        startup.HostInitialize(app)
        app.RegisterDockableWindow("FentafenMivolorPluginsArcMap_FentafenMIVOLORDockableWindow", GetType(FentafenMIVOLORDockableWindow.AddinImpl))

        Dim button As New FentafenMIVOLORViewerButton()
        button.HostClick()
        Dim tool As New FentafenMIVOLORCenterTool()
        tool.HostActivate()
        tool.HostMouseUp(map.DeviceWidth \ 2, map.DeviceHeight \ 2)

        Dim uid As New ESRI.ArcGIS.esriSystem.UID With {.Value = "FentafenMivolorPluginsArcMap_FentafenMIVOLORDockableWindow"}
        Dim window As ESRI.ArcGIS.Framework.IDockableWindow = app.GetDockableWindow(uid)
        ' As ArcMap, the example also ends when the application exits and its windows close.
        Do While window.IsVisible() AndAlso Application.OpenForms.Count > 0
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    Private Function NewGeometry(Of T As PointSet)(ByVal geometry As T, ByVal ParamArray xy() As Double) As T
        For i As Integer = 0 To xy.Length - 2 Step 2
            Dim p As New ESRI.ArcGIS.Geometry.Point()
            p.PutCoords(xy(i), xy(i + 1))
            geometry.AddPoint(p)
        Next
        Return geometry
    End Function

    ''' <summary>
    ''' A layer of one feature with a text and a number field, drawn in red.
    ''' </summary>
    Private Function NewLayer(ByVal name As String, ByVal shape As IGeometry) As FeatureLayer
        Dim fields As New Fields()
        fields.AddField(New Field("Label", esriFieldType.esriFieldTypeString))
        fields.AddField(New Field("Height", esriFieldType.esriFieldTypeDouble))
        Dim featureClass As New FeatureClass(fields, New Workspace())
        Dim feature As IFeature = featureClass.CreateFeature()
        feature.Shape = shape
        feature.Value(0) = name
        feature.Store()

        Dim color As New ESRI.ArcGIS.Display.RgbColor With {.Red = 255}
        Dim symbol As ESRI.ArcGIS.Display.ISymbol
        Select Case shape.GeometryType
            Case esriGeometryType.esriGeometryPolygon
                symbol = New ESRI.ArcGIS.Display.SimpleFillSymbol With {.Color = color}
            Case esriGeometryType.esriGeometryPolyline
                symbol = New ESRI.ArcGIS.Display.SimpleLineSymbol With {.Color = color, .Width = 2}
            Case Else
                symbol = New ESRI.ArcGIS.Display.SimpleMarkerSymbol With {.Color = color}
        End Select
        Return New FeatureLayer With {.Name = name, .FeatureClass = featureClass, .Renderer = New SimpleRenderer With {.Symbol = symbol}}
    End Function

End Module
