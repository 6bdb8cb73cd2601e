''' <summary>
''' Keeps an axis-aligned bounding box that grows as four-corner shapes are merged into it, and
''' tests points and AutoCAD entities against it. MergeBound sets the box from the first set of
''' corners, then widens it on each later call. IsInside and IsGeometryPartiallyInside only read the
''' box, and both return False until the first merge has happened.
''' </summary>
Public Class Extent
    Public Minx, Miny, Maxx, Maxy As Double
    ''' <summary>
    ''' False until the first MergeBound call; until then Minx, Miny, Maxx and Maxy hold no real
    ''' box.
    ''' </summary>
    Public initialized As Boolean

    Friend Sub New()
        initialized = False
    End Sub

    Public Sub MergeBound(ByVal dULx As Double, ByVal dULy As Double, ByVal dURx As Double, ByVal dURy As Double, _
                       ByVal dLRx As Double, ByVal dLRy As Double, ByVal dLLx As Double, ByVal dLLy As Double)
        ' The old bounds are added alongside the four new corners, so the result covers both. For
        ' example, a box spanning x 0..10 merged with corners spanning x 5..20 gives x 0..20.
        If initialized Then
            Dim vX(5) As Double
            Dim vY(5) As Double
            vX(0) = dULx
            vX(1) = dURx
            vX(2) = dLLx
            vX(3) = dLRx
            vX(4) = Minx
            vX(5) = Maxx

            vY(0) = dULy
            vY(1) = dURy
            vY(2) = dLLy
            vY(3) = dLRy
            vY(4) = Miny
            vY(5) = Maxy

            Minx = Minimum(vX)
            Miny = Minimum(vY)
            Maxx = Maximum(vX)
            Maxy = Maximum(vY)
        Else
            Dim vX(3) As Double
            Dim vY(3) As Double
            vX(0) = dULx
            vX(1) = dURx
            vX(2) = dLLx
            vX(3) = dLRx

            vY(0) = dULy
            vY(1) = dURy
            vY(2) = dLLy
            vY(3) = dLRy
            'Set Extent
            Minx = Minimum(vX)
            Miny = Minimum(vY)
            Maxx = Maximum(vX)
            Maxy = Maximum(vY)


            initialized = True
        End If

    End Sub

    Public Function IsInside(ByVal X As Double, ByVal Y As Double) As Boolean
        If initialized = False Then
            Return False
        End If
        Return IsInsideExtent(X, Y, Minx, Miny, Maxx, Maxy)
    End Function

    Public Function IsGeometryPartiallyInside(ByRef elem As Autodesk.AutoCAD.Interop.Common.AcadEntity) As Boolean

        ' Any error, such as a failed cast or property read, jumps to L0 and yields False.
        On Error GoTo L0
        If elem.ObjectName = "AcDbPolyline" Then

            Dim plyZoom As Autodesk.AutoCAD.Interop.Common.AcadLWPolyline
            plyZoom = elem
            Dim allValues() As Double = plyZoom.Coordinates
            Dim X, Y As Double
            ' Coordinates is a flat array of x,y pairs, so stepping by 2 reads one vertex per
            ' pass.
            For pointCount As Integer = allValues.GetLowerBound(0) To allValues.GetUpperBound(0) Step 2
                X = allValues(pointCount)
                Y = allValues(pointCount + 1)
                If Me.IsInside(X, Y) Then Return True
            Next

        ElseIf elem.ObjectName = "AcDbLine" Then
            Dim lineZoom As Autodesk.AutoCAD.Interop.Common.AcadLine
            lineZoom = elem
            ' Only the endpoints are tested, so a line that crosses the box with both ends outside
            ' returns False.
            If Me.IsInside(lineZoom.StartPoint(0), lineZoom.StartPoint(1)) _
                Or Me.IsInside(lineZoom.EndPoint(0), lineZoom.EndPoint(1)) _
            Then Return True
        ElseIf elem.ObjectName = "AcDbPoint" Then
            Dim pointZoom As Autodesk.AutoCAD.Interop.Common.AcadPoint
            pointZoom = elem
            If Me.IsInside(pointZoom.Coordinates(0), pointZoom.Coordinates(1)) Then Return True
        End If
        ' Entity types other than these three end here and return the default False.
        Exit Function
L0:
        Return False
    End Function

End Class
