''' <summary>
''' The part of Bound that only the AutoCAD plug-ins use; the rest is 008's Bound.vb.
''' </summary>
Partial Class Bound

    ''' <summary>
    ''' Draws the bound into the drawing's model space as a closed polyline UL, UR, LR, LL on the
    ''' given layer.
    ''' </summary>
    Public Function AsPolyline(ByVal doc As Autodesk.AutoCAD.Interop.AcadDocument, ByVal layername As String) As Autodesk.AutoCAD.Interop.Common.AcadLWPolyline
        Dim vertices() As Double = {ULx, ULy, URx, URy, LRx, LRy, LLx, LLy}
        Dim polyline As Autodesk.AutoCAD.Interop.Common.AcadLWPolyline = doc.ModelSpace.AddLightWeightPolyline(vertices)
        polyline.Closed = True
        polyline.Layer = layername
        Return polyline
    End Function

End Class
