' Translates an ArcMap feature layer's symbology into layer-style entries on a MultiMapFrame,
' keyed by the layer name. SetVectorLayerStyle is the single public entry point: it first clears
' the frame's existing symbols, pens and brushes for the layer, works out one 0–255 opacity value,
' then dispatches on the simple renderer's symbol type to private helpers. Marker helpers add
' symbols, line helpers add pens, and fill helpers add their outline pens followed by a brush.
' Picture-based symbols are first written as image files into the frame's cache folder and then
' referenced by path. Every helper decodes ArcGIS packed colors through ColorCodeToRGB.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto

''' <summary>
''' Stateless helpers: every call works only on the frame and layer passed in, so calls for
''' different layers do not interact except through the frame itself.
''' </summary>
Module Styles


    ''' <summary>
    ''' Rebuilds the style for one layer from scratch. Only a layer that is both IFeatureLayer and
    ''' IGeoFeatureLayer and has an ISimpleRenderer produces entries; any other renderer leaves the
    ''' layer with an empty style, because the clears have already run.
    ''' </summary>
    Public Sub SetVectorLayerStyle(ByRef uv As Controls.Ext.MultiMapFrame, ByRef layer As ESRI.ArcGIS.Carto.ILayer)

        Dim pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pGeoFeatureLayer As ESRI.ArcGIS.Carto.IGeoFeatureLayer
        Dim pLayerEffects As ESRI.ArcGIS.Carto.ILayerEffects

        ' Default is fully opaque; it stays 255 when the layer has no ILayerEffects.
        Dim transparency As Integer = 255

        ' The clears run before the type checks so that a re-run never appends duplicates to an
        ' older style, and a non-feature layer still ends up with its style cleared.
        uv.ClearSymbolsInLayerStyle(layer.Name, 0, False)
        uv.ClearPensInLayerStyle(layer.Name, 0, False)
        uv.ClearBrushesInLayerStyle(layer.Name, 0, False)

        pFeatureLayer = TryCast(layer, ESRI.ArcGIS.Carto.IFeatureLayer)
        If pFeatureLayer Is Nothing Then Exit Sub

        pGeoFeatureLayer = TryCast(layer, ESRI.ArcGIS.Carto.IGeoFeatureLayer)
        If pGeoFeatureLayer Is Nothing Then Exit Sub

        pLayerEffects = TryCast(layer, ESRI.ArcGIS.Carto.ILayerEffects)
        ' The layer transparency is a 0–100 percentage, where higher means more see-through, and
        ' is rescaled to 0–255 opacity. For example, 30 gives (100-30)*255/100 = 178.5, which CInt
        ' rounds to even, giving 178.
        If Not pLayerEffects Is Nothing Then
            'http://forums.esri.com/Thread.asp?c=158&f=2435&t=252308
            'Must invert
            transparency = CInt((100 - pLayerEffects.Transparency) * 255 / 100)
        End If

        Dim featureRenderer As ESRI.ArcGIS.Carto.IFeatureRenderer = pGeoFeatureLayer.Renderer
        ' Only this renderer type is translated; a class-break or unique-value renderer matches no
        ' branch and adds nothing.
        If TypeOf (featureRenderer) Is ESRI.ArcGIS.Carto.ISimpleRenderer Then
            'All features drawn with the same symbol
            Dim simpleRenderer As ESRI.ArcGIS.Carto.ISimpleRenderer = featureRenderer
            ' Marker, line and fill symbols each get the same pattern: known single-layer types go
            ' straight to a helper, and a multi-layer symbol is walked layer by layer from index 0
            ' upward, so the frame receives entries in the same bottom-to-top order. Nested types
            ' not listed in a branch are skipped silently.
            If TypeOf simpleRenderer.Symbol Is ESRI.ArcGIS.Display.IMarkerSymbol Then
                If TypeOf simpleRenderer.Symbol Is ESRI.ArcGIS.Display.ISimpleMarkerSymbol Then
                    AddSimpleSymbolInLayerStyle(uv, CType(simpleRenderer.Symbol, ESRI.ArcGIS.Display.ISimpleMarkerSymbol), layer.Name, transparency)
                ElseIf TypeOf simpleRenderer.Symbol Is ESRI.ArcGIS.Display.ICharacterMarkerSymbol Then
                    AddCharacterSymbolInLayerStyle(uv, CType(simpleRenderer.Symbol, ESRI.ArcGIS.Display.ICharacterMarkerSymbol), layer.Name, transparency)
                ElseIf TypeOf simpleRenderer.Symbol Is ESRI.ArcGIS.Display.IPictureMarkerSymbol Then
                    AddBitmapSymbolInLayerStyle(uv, CType(simpleRenderer.Symbol, ESRI.ArcGIS.Display.IPictureMarkerSymbol), layer.Name, transparency)
                ElseIf TypeOf simpleRenderer.Symbol Is ESRI.ArcGIS.Display.IMultiLayerMarkerSymbol Then
                    ' Each sub-layer gets the same layer name and transparency, so they stack as
                    ' several entries of one style.
                    For j As Integer = 0 To CType(simpleRenderer.Symbol, ESRI.ArcGIS.Display.IMultiLayerMarkerSymbol).LayerCount - 1
                        Dim markerSymbol As ESRI.ArcGIS.Display.IMarkerSymbol = CType(simpleRenderer.Symbol, ESRI.ArcGIS.Display.IMultiLayerMarkerSymbol).Layer(j)
                        If TypeOf markerSymbol Is ESRI.ArcGIS.Display.ISimpleMarkerSymbol Then
                            AddSimpleSymbolInLayerStyle(uv, CType(markerSymbol, ESRI.ArcGIS.Display.ISimpleMarkerSymbol), layer.Name, transparency)
                        ElseIf TypeOf markerSymbol Is ESRI.ArcGIS.Display.ICharacterMarkerSymbol Then
                            AddCharacterSymbolInLayerStyle(uv, CType(markerSymbol, ESRI.ArcGIS.Display.ICharacterMarkerSymbol), layer.Name, transparency)
                        ElseIf TypeOf markerSymbol Is ESRI.ArcGIS.Display.IPictureMarkerSymbol Then
                            AddBitmapSymbolInLayerStyle(uv, CType(markerSymbol, ESRI.ArcGIS.Display.IPictureMarkerSymbol), layer.Name, transparency)
                        End If
                    Next
                End If
            ElseIf TypeOf simpleRenderer.Symbol Is ESRI.ArcGIS.Display.ILineSymbol Then
                ' The second branch tests the CartographicLineSymbol class rather than an
                ' interface, unlike the multi-layer loop below.
                If TypeOf simpleRenderer.Symbol Is ESRI.ArcGIS.Display.ISimpleLineSymbol Then
                    AddSimpleLineSymbolInLayerStyle(uv, CType(simpleRenderer.Symbol, ESRI.ArcGIS.Display.ISimpleLineSymbol), layer.Name, transparency)
                ElseIf TypeOf simpleRenderer.Symbol Is ESRI.ArcGIS.Display.CartographicLineSymbol Then
                    AddCartographicLineSymbolInLayerStyle(uv, CType(simpleRenderer.Symbol, ESRI.ArcGIS.Display.CartographicLineSymbol), layer.Name, transparency)
                ElseIf TypeOf simpleRenderer.Symbol Is ESRI.ArcGIS.Display.IMultiLayerLineSymbol Then
                    For j As Integer = 0 To CType(simpleRenderer.Symbol, ESRI.ArcGIS.Display.IMultiLayerLineSymbol).LayerCount - 1
                        Dim lineSymbol As ESRI.ArcGIS.Display.ILineSymbol = CType(simpleRenderer.Symbol, ESRI.ArcGIS.Display.IMultiLayerLineSymbol).Layer(j)
                        If TypeOf lineSymbol Is ESRI.ArcGIS.Display.ISimpleLineSymbol Then
                            AddSimpleLineSymbolInLayerStyle(uv, CType(lineSymbol, ESRI.ArcGIS.Display.ISimpleLineSymbol), layer.Name, transparency)
                        ElseIf TypeOf lineSymbol Is ESRI.ArcGIS.Display.ICartographicLineSymbol Then
                            AddCartographicLineSymbolInLayerStyle(uv, CType(lineSymbol, ESRI.ArcGIS.Display.CartographicLineSymbol), layer.Name, transparency)
                        End If
                    Next
                End If
            ElseIf TypeOf simpleRenderer.Symbol Is ESRI.ArcGIS.Display.IFillSymbol Then
                ' For fill symbols the helpers also emit pens for the symbol's outline, so a fill
                ' usually adds both pens and a brush to the style.
                If TypeOf simpleRenderer.Symbol Is ESRI.ArcGIS.Display.ISimpleFillSymbol Then
                    AddSimpleFillSymbolInLayerStyle(uv, CType(simpleRenderer.Symbol, ESRI.ArcGIS.Display.ISimpleFillSymbol), layer.Name, transparency)
                ElseIf TypeOf simpleRenderer.Symbol Is ESRI.ArcGIS.Display.ILineFillSymbol Then
                    AddLineFillSymbolInLayerStyle(uv, CType(simpleRenderer.Symbol, ESRI.ArcGIS.Display.ILineFillSymbol), layer.Name, transparency)
                ElseIf TypeOf simpleRenderer.Symbol Is ESRI.ArcGIS.Display.IPictureFillSymbol Then
                    AddPictureFillSymbolInLayerStyle(uv, CType(simpleRenderer.Symbol, ESRI.ArcGIS.Display.IPictureFillSymbol), layer.Name, transparency)
                ElseIf TypeOf simpleRenderer.Symbol Is ESRI.ArcGIS.Display.IMultiLayerFillSymbol Then
                    For j As Integer = 0 To CType(simpleRenderer.Symbol, ESRI.ArcGIS.Display.IMultiLayerFillSymbol).LayerCount - 1
                        Dim fillSymbol As ESRI.ArcGIS.Display.IFillSymbol = CType(simpleRenderer.Symbol, ESRI.ArcGIS.Display.IMultiLayerFillSymbol).Layer(j)
                        If TypeOf fillSymbol Is ESRI.ArcGIS.Display.ISimpleFillSymbol Then
                            AddSimpleFillSymbolInLayerStyle(uv, CType(fillSymbol, ESRI.ArcGIS.Display.ISimpleFillSymbol), layer.Name, transparency)
                        ElseIf TypeOf fillSymbol Is ESRI.ArcGIS.Display.ILineFillSymbol Then
                            AddLineFillSymbolInLayerStyle(uv, CType(fillSymbol, ESRI.ArcGIS.Display.ILineFillSymbol), layer.Name, transparency)
                        ElseIf TypeOf fillSymbol Is ESRI.ArcGIS.Display.IPictureFillSymbol Then
                            AddPictureFillSymbolInLayerStyle(uv, CType(fillSymbol, ESRI.ArcGIS.Display.IPictureFillSymbol), layer.Name, transparency)
                        End If
                    Next
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Maps the ArcGIS marker styles onto named shapes on the frame. The size is used for both
    ''' width and height, and offsets and size are rounded to whole units by CInt. Styles outside
    ''' circle, cross, diamond, square and X add nothing.
    ''' </summary>
    Private Sub AddSimpleSymbolInLayerStyle(ByRef uv As Controls.Ext.MultiMapFrame, ByRef symbol As ESRI.ArcGIS.Display.ISimpleMarkerSymbol, layername As String, transparency As Integer)

        Dim fillR As Integer
        Dim fillG As Integer
        Dim fillB As Integer
        ' Both colors are decoded up front even when one of them ends up unused.
        Dim lColor As Integer = symbol.Color.RGB
        ColorCodeToRGB(lColor, fillR, fillG, fillB)

        Dim lineR As Integer
        Dim lineG As Integer
        Dim lineB As Integer
        lColor = symbol.OutlineColor.RGB
        ColorCodeToRGB(lColor, lineR, lineG, lineB)

        Dim symbolSize As Integer = CInt(symbol.Size)
        Dim xoffset As Integer = CInt(symbol.XOffset)
        Dim yoffset As Integer = CInt(symbol.YOffset)
        'In degrees
        Dim rotation As Integer = -CInt(symbol.Angle)

        Select Case symbol.Style
            Case esriSimpleMarkerStyle.esriSMSCircle
                ' With an outline, the filled shape is added before the hollow shape, so the
                ' outline entry comes after the fill. Either part is dropped if its color is the
                ' null color, so a marker with both colors null adds no entry.
                If symbol.Outline Then
                    If Not symbol.Color.NullColor Then
                        uv.AddSimpleSymbolInLayerStyle(layername, 0, False, "FilledCircle", fillR, fillG, fillB, transparency, symbolSize, symbolSize, xoffset, yoffset, rotation, 1)
                    End If
                    If Not symbol.OutlineColor.NullColor Then
                        uv.AddSimpleSymbolInLayerStyle(layername, 0, False, "Circle", lineR, lineG, lineB, transparency, symbolSize, symbolSize, xoffset, yoffset, rotation, 1)
                    End If
                Else
                    If Not symbol.Color.NullColor Then
                        uv.AddSimpleSymbolInLayerStyle(layername, 0, False, "FilledCircle", fillR, fillG, fillB, transparency, symbolSize, symbolSize, xoffset, yoffset, rotation, 1)
                    End If
                End If
            ' Cross and X are drawn in the fill color only; the Outline flag and outline color are
            ' ignored for these styles.
            Case esriSimpleMarkerStyle.esriSMSCross
                If Not symbol.Color.NullColor Then
                    uv.AddSimpleSymbolInLayerStyle(layername, 0, False, "Cross", fillR, fillG, fillB, transparency, symbolSize, symbolSize, xoffset, yoffset, rotation, 1)
                End If
            ' A diamond is reproduced as a square turned by an extra 45 degrees. For example, an
            ' ArcGIS angle of 10 gives -10 + 45 = 35.
            Case esriSimpleMarkerStyle.esriSMSDiamond
                If symbol.Outline Then
                    If Not symbol.Color.NullColor Then
                        uv.AddSimpleSymbolInLayerStyle(layername, 0, False, "FilledSquare", fillR, fillG, fillB, transparency, symbolSize, symbolSize, xoffset, yoffset, rotation + 45, 1)
                    End If
                    If Not symbol.OutlineColor.NullColor Then
                        uv.AddSimpleSymbolInLayerStyle(layername, 0, False, "Square", lineR, lineG, lineB, transparency, symbolSize, symbolSize, xoffset, yoffset, rotation + 45, 1)
                    End If
                Else
                    If Not symbol.Color.NullColor Then
                        uv.AddSimpleSymbolInLayerStyle(layername, 0, False, "FilledSquare", fillR, fillG, fillB, transparency, symbolSize, symbolSize, xoffset, yoffset, rotation + 45, 1)
                    End If
                End If
            Case esriSimpleMarkerStyle.esriSMSSquare
                If symbol.Outline Then
                    If Not symbol.Color.NullColor Then
                        uv.AddSimpleSymbolInLayerStyle(layername, 0, False, "FilledSquare", fillR, fillG, fillB, transparency, symbolSize, symbolSize, xoffset, yoffset, rotation, 1)
                    End If
                    If Not symbol.OutlineColor.NullColor Then
                        uv.AddSimpleSymbolInLayerStyle(layername, 0, False, "Square", lineR, lineG, lineB, transparency, symbolSize, symbolSize, xoffset, yoffset, rotation, 1)
                    End If
                Else
                    If Not symbol.Color.NullColor Then
                        uv.AddSimpleSymbolInLayerStyle(layername, 0, False, "FilledSquare", fillR, fillG, fillB, transparency, symbolSize, symbolSize, xoffset, yoffset, rotation, 1)
                    End If
                End If
            Case esriSimpleMarkerStyle.esriSMSX
                If Not symbol.Color.NullColor Then
                    uv.AddSimpleSymbolInLayerStyle(layername, 0, False, "X", fillR, fillG, fillB, transparency, symbolSize, symbolSize, xoffset, yoffset, rotation, 1)
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Adds a font glyph marker. The character index is turned into a one-character string with
    ''' ChrW, and the System.Drawing font from AxConverter supplies the family name and the style
    ''' name as text.
    ''' </summary>
    Private Sub AddCharacterSymbolInLayerStyle(ByRef uv As Controls.Ext.MultiMapFrame, ByRef symbol As ESRI.ArcGIS.Display.ICharacterMarkerSymbol, layername As String, transparency As Integer)

        Dim s As String = ChrW(symbol.CharacterIndex)
        ' A glyph with the null color is skipped entirely, so no font conversion is done for it.
        If symbol.Color.NullColor Then Exit Sub

        Dim fillR As Integer
        Dim fillG As Integer
        Dim fillB As Integer
        Dim lColor As Integer = symbol.Color.RGB
        ColorCodeToRGB(lColor, fillR, fillG, fillB)

        Dim symbolFont = AxConverter.GetFontFormIFont(symbol.Font)

        Dim symbolSize As Integer = CInt(symbol.Size)
        Dim xoffset As Integer = CInt(symbol.XOffset)
        Dim yoffset As Integer = CInt(symbol.YOffset)
        'In degrees
        Dim rotation As Integer = -CInt(symbol.Angle)

        uv.AddCharacterSymbolInLayerStyle(layername, 0, False, s, fillR, fillG, fillB, transparency, symbolFont.FontFamily.Name, symbolFont.Style.ToString, symbolSize, xoffset, yoffset, rotation, 1)

    End Sub

    ''' <summary>
    ''' Bitmap markers only work when the frame has a cache folder: the picture is saved as a file
    ''' there and the frame is given its path. If the folder or the next cache file name is empty,
    ''' no symbol is added.
    ''' </summary>
    Private Sub AddBitmapSymbolInLayerStyle(ByRef uv As Controls.Ext.MultiMapFrame, ByRef symbol As ESRI.ArcGIS.Display.IPictureMarkerSymbol, layername As String, transparency As Integer)

        If uv.CacheFolder <> String.Empty Then
            Dim img As Image = AxConverter.GetPictureFromIPicture(symbol.Picture)
            Dim s As String = uv.GetNextCacheFile
            If s <> String.Empty Then
                img.Save(s)
                ' Unlike the other helpers, this call takes transparency back on a 0–100 scale.
                ' For example, 178*100/255 = 69.8, which rounds to 70.
                uv.AddBitmapSymbolInLayerStyle(layername, 0, False, s, CInt(symbol.XOffset), CInt(symbol.YOffset), -CInt(symbol.Angle), CInt(transparency * 100 / 255), 1)
            End If
            ' The image is disposed whether or not it was saved, because once saved only its file
            ' path is handed on.
            img.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Turns a simple line into a pen with flat caps, a miter join and no offset. The width is
    ''' rounded by CInt, so 1.5 becomes 2 and 2.5 also becomes 2 under round-half-to-even.
    ''' </summary>
    Private Sub AddSimpleLineSymbolInLayerStyle(ByRef uv As Controls.Ext.MultiMapFrame, ByRef symbol As ESRI.ArcGIS.Display.ISimpleLineSymbol, layername As String, transparency As Integer)

        If symbol.Color.NullColor Then Exit Sub

        Dim r As Integer, g As Integer, b As Integer

        ' get individual red, green and blue values for use as hex color values
        Call ColorCodeToRGB(symbol.Color.RGB, r, g, b)


        ' Solid is the fallback for every ArcGIS line style not listed below.
        Dim lineDashStyle As DashStyle = DashStyle.Solid

        ' set line style properties
        Select Case symbol.Style
            Case ESRI.ArcGIS.Display.esriSimpleLineStyle.esriSLSDash
                lineDashStyle = DashStyle.Dash
            Case ESRI.ArcGIS.Display.esriSimpleLineStyle.esriSLSDashDot
                lineDashStyle = DashStyle.DashDot
            Case ESRI.ArcGIS.Display.esriSimpleLineStyle.esriSLSDashDotDot
                lineDashStyle = DashStyle.DashDotDot
            Case ESRI.ArcGIS.Display.esriSimpleLineStyle.esriSLSDot
                lineDashStyle = DashStyle.Dot
        End Select

        ' The dash style is passed as its integer enum value, while the caps and join are passed
        ' as literal names.
        uv.AddPenInLayerStyle(layername, 0, False, r, g, b, transparency, "Flat", 0, CInt(lineDashStyle), "Flat", "Flat", "Miter", CInt(symbol.Width))

    End Sub

    ''' <summary>
    ''' Like the simple line, but the ArcGIS cap, join and offset are carried over. The dash style
    ''' is always solid because no ArcGIS property is read for it.
    ''' </summary>
    Private Sub AddCartographicLineSymbolInLayerStyle(ByRef uv As Controls.Ext.MultiMapFrame, ByRef symbol As ESRI.ArcGIS.Display.CartographicLineSymbol, layername As String, transparency As Integer)

        If symbol.Color.NullColor Then Exit Sub

        Dim r As Integer, g As Integer, b As Integer

        ' get individual red, green and blue values for use as hex color values
        Call ColorCodeToRGB(symbol.Color.RGB, r, g, b)


        ' Butt and square caps both become Flat; only Round differs.
        Dim lineCap As DashCap = DashCap.Flat
        Select Case symbol.Cap
            Case ESRI.ArcGIS.Display.esriLineCapStyle.esriLCSButt
                lineCap = DashCap.Flat
            Case ESRI.ArcGIS.Display.esriLineCapStyle.esriLCSRound
                lineCap = DashCap.Round
            Case ESRI.ArcGIS.Display.esriLineCapStyle.esriLCSSquare
                lineCap = DashCap.Flat
        End Select

        Dim lineDashStyle As DashStyle = DashStyle.Solid

        Dim lineJoinStyle As LineJoin = LineJoin.Miter
        Select Case symbol.Join
            Case ESRI.ArcGIS.Display.esriLineJoinStyle.esriLJSBevel
                lineJoinStyle = LineJoin.Bevel
            Case ESRI.ArcGIS.Display.esriLineJoinStyle.esriLJSMiter
                lineJoinStyle = LineJoin.Miter
            Case ESRI.ArcGIS.Display.esriLineJoinStyle.esriLJSRound
                lineJoinStyle = LineJoin.Round
        End Select

        ' The one mapped cap name is used for the pen's start cap, dash cap and end cap alike, and
        ' the offset is rounded to whole units.
        uv.AddPenInLayerStyle(layername, 0, False, r, g, b, transparency, lineCap.ToString, CInt(symbol.Offset), CInt(lineDashStyle), lineCap.ToString, lineCap.ToString, lineJoinStyle.ToString, CInt(symbol.Width))

    End Sub

    ''' <summary>
    ''' Emits the outline pens first and then a solid brush, so a polygon style holds its pens ahead
    ''' of its brush.
    ''' </summary>
    Private Sub AddSimpleFillSymbolInLayerStyle(ByRef uv As Controls.Ext.MultiMapFrame, ByRef symbol As ESRI.ArcGIS.Display.ISimpleFillSymbol, layername As String, transparency As Integer)

        Dim fillR As Integer
        Dim fillG As Integer
        Dim fillB As Integer
        Dim lColor As Integer = symbol.Color.RGB
        ColorCodeToRGB(lColor, fillR, fillG, fillB)

        Dim symbolOutline As ESRI.ArcGIS.Display.ILineSymbol = symbol.Outline
        ' An outline of any type other than these three adds no pen, and the fill is still added.
        If TypeOf symbolOutline Is ESRI.ArcGIS.Display.ISimpleLineSymbol Then
            AddSimpleLineSymbolInLayerStyle(uv, CType(symbolOutline, ESRI.ArcGIS.Display.ISimpleLineSymbol), layername, transparency)
        ElseIf TypeOf symbolOutline Is ESRI.ArcGIS.Display.CartographicLineSymbol Then
            AddCartographicLineSymbolInLayerStyle(uv, CType(symbolOutline, ESRI.ArcGIS.Display.CartographicLineSymbol), layername, transparency)
        ElseIf TypeOf symbolOutline Is ESRI.ArcGIS.Display.IMultiLayerLineSymbol Then
            ' Each layer of a multi-layer outline becomes its own pen, in layer order.
            For j As Integer = 0 To CType(symbolOutline, ESRI.ArcGIS.Display.IMultiLayerLineSymbol).LayerCount - 1
                Dim lineSymbol As ESRI.ArcGIS.Display.ILineSymbol = CType(symbolOutline, ESRI.ArcGIS.Display.IMultiLayerLineSymbol).Layer(j)
                If TypeOf lineSymbol Is ESRI.ArcGIS.Display.ISimpleLineSymbol Then
                    AddSimpleLineSymbolInLayerStyle(uv, CType(lineSymbol, ESRI.ArcGIS.Display.ISimpleLineSymbol), layername, transparency)
                ElseIf TypeOf lineSymbol Is ESRI.ArcGIS.Display.ICartographicLineSymbol Then
                    AddCartographicLineSymbolInLayerStyle(uv, CType(lineSymbol, ESRI.ArcGIS.Display.CartographicLineSymbol), layername, transparency)
                End If
            Next
        End If

        ' A null fill color gives an outline-only style.
        If Not symbol.Color.NullColor Then
            uv.AddSolidBrushInLayerStyle(layername, 0, False, fillR, fillG, fillB, transparency)
        End If

    End Sub

    ''' <summary>
    ''' Approximates a line fill with a GDI+ hatch brush. The line angle picks the hatch direction,
    ''' and a separation below 10 picks the Light variant over the regular one. The hatch color
    ''' comes from the fill's line symbol, and the outline is emitted as pens before the brush.
    ''' </summary>
    Private Sub AddLineFillSymbolInLayerStyle(ByRef uv As Controls.Ext.MultiMapFrame, ByRef symbol As ESRI.ArcGIS.Display.ILineFillSymbol, layername As String, transparency As Integer)


        ''in handboken saknas det att tilldela ett värde till "Angle"
        ''Om man inte specificerar vinkeln i avbildningen blir vinkeln 0
        ''Om vinkeln är mellan 0 och 90 grader avbildas mönstret så här..............////////////////


        'Description	
        'Use to change or get the angle from 0 for the line fill symbol. 
        'Remarks
        'Use to change or get the angle the symbol is rotated from 0. Line fill angles are 0 to 360 degrees in the positive (counter-clockwise) direction. An angle of 0 equals horizontal lines, 45 equals lines from the lower left to upper right, 90 equals vertical lines, and 135 equals lines from the upper left to lower right.

        '' get individual red, green and blue values for use as hex color values
        Dim fillR, fillG, fillB As Integer
        ' Vertical is kept when no branch matches, which happens for angles above 360 or below
        ' -360 once the single +360 shift is applied.
        Dim hs As HatchStyle = Drawing2D.HatchStyle.Vertical

        Dim angle = symbol.Angle
        ' One shift brings -360..0 into 0..360. For example, -45 becomes 315, which falls in the
        ' 270–360 band.
        If angle < 0 Then angle += 360

        ' The four bands treat opposite angles alike. For example, 30 with separation 12 gives
        ' BackwardDiagonal, and 30 with separation 5 gives LightUpwardDiagonal.
        If angle = 0 OrElse angle = 180 OrElse angle = 360 Then
            If symbol.Separation < 10 Then
                hs = Drawing2D.HatchStyle.LightHorizontal
            Else
                hs = Drawing2D.HatchStyle.Horizontal
            End If
        ElseIf (angle > 0 AndAlso angle < 90) OrElse (angle > 180 AndAlso angle < 270) Then
            If symbol.Separation < 10 Then
                hs = Drawing2D.HatchStyle.LightUpwardDiagonal
            Else
                hs = Drawing2D.HatchStyle.BackwardDiagonal
            End If
        ElseIf angle = 90 OrElse angle = 270 Then
            If symbol.Separation < 10 Then
                hs = Drawing2D.HatchStyle.LightVertical
            Else
                hs = Drawing2D.HatchStyle.Vertical
            End If
        ElseIf (angle > 90 AndAlso angle < 180) OrElse (angle > 270 AndAlso angle < 360) Then
            If symbol.Separation < 10 Then
                hs = Drawing2D.HatchStyle.LightDownwardDiagonal
            Else
                hs = Drawing2D.HatchStyle.ForwardDiagonal
            End If
        End If

        ' The hatch lines take their color from the line symbol, not from the fill symbol's own
        ' Color property.
        ColorCodeToRGB(symbol.LineSymbol.Color.RGB, fillR, fillG, fillB)

        Dim symbolOutline As ESRI.ArcGIS.Display.ILineSymbol = symbol.Outline
        If TypeOf symbolOutline Is ESRI.ArcGIS.Display.ISimpleLineSymbol Then
            AddSimpleLineSymbolInLayerStyle(uv, CType(symbolOutline, ESRI.ArcGIS.Display.ISimpleLineSymbol), layername, transparency)
        ElseIf TypeOf symbolOutline Is ESRI.ArcGIS.Display.CartographicLineSymbol Then
            AddCartographicLineSymbolInLayerStyle(uv, CType(symbolOutline, ESRI.ArcGIS.Display.CartographicLineSymbol), layername, transparency)
        ElseIf TypeOf symbolOutline Is ESRI.ArcGIS.Display.IMultiLayerLineSymbol Then
            For j As Integer = 0 To CType(symbolOutline, ESRI.ArcGIS.Display.IMultiLayerLineSymbol).LayerCount - 1
                Dim lineSymbol As ESRI.ArcGIS.Display.ILineSymbol = CType(symbolOutline, ESRI.ArcGIS.Display.IMultiLayerLineSymbol).Layer(j)
                If TypeOf lineSymbol Is ESRI.ArcGIS.Display.ISimpleLineSymbol Then
                    AddSimpleLineSymbolInLayerStyle(uv, CType(lineSymbol, ESRI.ArcGIS.Display.ISimpleLineSymbol), layername, transparency)
                ElseIf TypeOf lineSymbol Is ESRI.ArcGIS.Display.ICartographicLineSymbol Then
                    AddCartographicLineSymbolInLayerStyle(uv, CType(lineSymbol, ESRI.ArcGIS.Display.CartographicLineSymbol), layername, transparency)
                End If
            Next
        End If

        ' The first color triple is passed as -1 values and the decoded line color as the second.
        ' Both triples get the same transparency value.
        If Not symbol.LineSymbol.Color.NullColor Then
            uv.AddHatchBrushInLayerStyle(layername, 0, False, hs.ToString, -1, -1, -1, transparency, fillR, fillG, fillB, transparency)
        End If

    End Sub

    ''' <summary>
    ''' Saves the fill picture into the cache folder, adds the outline pens, then adds a texture
    ''' brush pointing at the saved file. Nothing at all, outline included, is added when the cache
    ''' folder is empty.
    ''' </summary>
    Private Sub AddPictureFillSymbolInLayerStyle(ByRef uv As Controls.Ext.MultiMapFrame, ByRef symbol As ESRI.ArcGIS.Display.IPictureFillSymbol, layername As String, transparency As Integer)

        If uv.CacheFolder <> String.Empty Then
            Dim img As Image = AxConverter.GetPictureFromIPicture(symbol.Picture)
            Dim s As String = uv.GetNextCacheFile
            ' When no cache file name is available the image is not saved, but the outline pens
            ' below are still added.
            If s <> String.Empty Then img.Save(s)
            img.Dispose()
            Dim symbolOutline As ESRI.ArcGIS.Display.ILineSymbol = symbol.Outline
            If TypeOf symbolOutline Is ESRI.ArcGIS.Display.ISimpleLineSymbol Then
                AddSimpleLineSymbolInLayerStyle(uv, CType(symbolOutline, ESRI.ArcGIS.Display.ISimpleLineSymbol), layername, transparency)
            ElseIf TypeOf symbolOutline Is ESRI.ArcGIS.Display.CartographicLineSymbol Then
                AddCartographicLineSymbolInLayerStyle(uv, CType(symbolOutline, ESRI.ArcGIS.Display.CartographicLineSymbol), layername, transparency)
            ElseIf TypeOf symbolOutline Is ESRI.ArcGIS.Display.IMultiLayerLineSymbol Then
                For j As Integer = 0 To CType(symbolOutline, ESRI.ArcGIS.Display.IMultiLayerLineSymbol).LayerCount - 1
                    Dim lineSymbol As ESRI.ArcGIS.Display.ILineSymbol = CType(symbolOutline, ESRI.ArcGIS.Display.IMultiLayerLineSymbol).Layer(j)
                    If TypeOf lineSymbol Is ESRI.ArcGIS.Display.ISimpleLineSymbol Then
                        AddSimpleLineSymbolInLayerStyle(uv, CType(lineSymbol, ESRI.ArcGIS.Display.ISimpleLineSymbol), layername, transparency)
                    ElseIf TypeOf lineSymbol Is ESRI.ArcGIS.Display.ICartographicLineSymbol Then
                        AddCartographicLineSymbolInLayerStyle(uv, CType(lineSymbol, ESRI.ArcGIS.Display.CartographicLineSymbol), layername, transparency)
                    End If
                Next
            End If
            ' The texture brush receives no transparency value, so layer transparency reaches only
            ' the outline pens here.
            If s <> String.Empty Then uv.AddTextureBrushInLayerStyle(layername, 0, False, s)
        End If

    End Sub


    ''' <summary>
    ''' Unpacks an ArcGIS RGB integer, stored as red + green*256 + blue*65536, by repeated Mod 256
    ''' and integer division. For example, 33023 gives red 255, then 33023\256 = 128 gives green
    ''' 128, and 128\256 = 0 gives blue 0.
    ''' </summary>
    Private Sub ColorCodeToRGB(ByVal lColorCode As Integer, ByRef iRed As Integer, ByRef iGreen As Integer, ByRef iBlue As Integer)

        Dim lTemp As Integer

        ' the color code is stored as red + green * 256 + blue * 65536
        lTemp = lColorCode
        ' red value
        iRed = lTemp Mod 256
        ' Integer division (\) drops the byte just read, so the next Mod 256 sees the following
        ' color channel.
        lTemp = (lTemp \ 256)

        ' green value
        iGreen = lTemp Mod 256
        ' After the second division only the blue byte and any higher bits remain; Mod 256 keeps
        ' just the blue part.
        lTemp = (lTemp \ 256)

        ' blue value
        iBlue = lTemp Mod 256

    End Sub

End Module
