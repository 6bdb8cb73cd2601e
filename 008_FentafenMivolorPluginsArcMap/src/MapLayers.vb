''' <summary>
''' Finds the map's layers by name and lists them as tables for the viewer's save options.
''' </summary>
Module MapLayers

    ''' <summary>
    ''' The first feature layer of that name in the map, or in the given group layer when it is not
    ''' Nothing; group layers are searched through. Nothing when there is none.
    ''' </summary>
    Public Function GetLayerByName(ByVal map As ESRI.ArcGIS.Carto.IMap, ByVal name As String, ByVal composite As ESRI.ArcGIS.Carto.ICompositeLayer) As ESRI.ArcGIS.Carto.ILayer
        Dim count As Integer = If(composite Is Nothing, map.LayerCount, composite.Count)
        For i As Integer = 0 To count - 1
            Dim layer As ESRI.ArcGIS.Carto.ILayer = If(composite Is Nothing, map.Layer(i), composite.Layer(i))
            If TypeOf layer Is ESRI.ArcGIS.Carto.ICompositeLayer Then
                Dim found As ESRI.ArcGIS.Carto.ILayer = GetLayerByName(map, name, CType(layer, ESRI.ArcGIS.Carto.ICompositeLayer))
                If found IsNot Nothing Then Return found
            ElseIf layer.Name = name Then
                Return layer
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Adds the layer to the viewer's save options as "layer,field1,field2,...", naming the fields
    ''' that SaveMeasurement accepts (numbers and text); group layers add their layers. A layer with
    ''' no such field adds nothing. summary collects the names added, one per line, so that a name
    ''' standing twice in the map is added once.
    ''' </summary>
    Public Sub SetTableInfoForLayer(ByVal layer As ESRI.ArcGIS.Carto.ILayer, ByRef summary As String)
        If TypeOf layer Is ESRI.ArcGIS.Carto.ICompositeLayer Then
            Dim group As ESRI.ArcGIS.Carto.ICompositeLayer = CType(layer, ESRI.ArcGIS.Carto.ICompositeLayer)
            For i As Integer = 0 To group.Count - 1
                SetTableInfoForLayer(group.Layer(i), summary)
            Next
            Exit Sub
        End If
        If Not TypeOf layer Is ESRI.ArcGIS.Carto.IFeatureLayer Then Exit Sub
        Dim featureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass = CType(layer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass
        If featureClass Is Nothing Then Exit Sub
        If (vbLf & summary).Contains(vbLf & layer.Name & vbLf) Then Exit Sub

        Dim entry As String = layer.Name
        Dim fields As ESRI.ArcGIS.Geodatabase.IFields = featureClass.Fields
        For i As Integer = 0 To fields.FieldCount - 1
            Select Case fields.Field(i).Type
                Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSmallInteger, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger,
                     ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSingle, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
                    entry &= "," & fields.Field(i).Name
            End Select
        Next
        If entry = layer.Name Then Exit Sub

        FentafenMIVOLORDockableWindow.AddTableInfo(entry)
        summary &= layer.Name & vbLf
    End Sub

End Module
