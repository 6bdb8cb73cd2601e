' Stand-in for ArcObjects' geometry library (ESRI.ArcGIS.Geometry): points, envelopes, polylines,
' multipoints, polygons of rings, geometry bags, WKS points and spatial references. Spatial
' references are names only here, so Project changes the reference and not the coordinates.

Namespace ESRI.ArcGIS.Geometry

    Public Enum esriGeometryType
        esriGeometryPoint = 1
        esriGeometryMultipoint = 2
        esriGeometryPolyline = 3
        esriGeometryPolygon = 4
        esriGeometryEnvelope = 5
        esriGeometryRing = 11
    End Enum

    Public Enum esriGeometryDimension
        esriGeometry0Dimension = 1
        esriGeometry1Dimension = 2
        esriGeometry2Dimension = 4
    End Enum

    Public Interface ISpatialReference
        ReadOnly Property Name As String
    End Interface

    ''' <summary>
    ''' A coordinate system known by its name; "Unknown" is the unknown coordinate system.
    ''' </summary>
    Public Class SpatialReference
        Implements ISpatialReference

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String Implements ISpatialReference.Name
    End Class

    Public Interface IGeometry
        Property SpatialReference As ISpatialReference
        Sub Project(ByVal newReferenceSystem As ISpatialReference)
        ReadOnly Property Dimension As esriGeometryDimension
        ReadOnly Property GeometryType As esriGeometryType
    End Interface

    Public Interface IPoint
        Inherits IGeometry
        Property X As Double
        Property Y As Double
        Sub PutCoords(ByVal X As Double, ByVal Y As Double)
    End Interface

    Public Interface IEnvelope
        Inherits IGeometry
        Property XMin As Double
        Property XMax As Double
        Property YMin As Double
        Property YMax As Double
        Sub PutCoords(ByVal XMin As Double, ByVal YMin As Double, ByVal XMax As Double, ByVal YMax As Double)
        Sub CenterAt(ByVal p As IPoint)
    End Interface

    Public Interface IPointCollection
        ReadOnly Property PointCount As Integer
        ReadOnly Property Point(ByVal i As Integer) As IPoint
    End Interface

    Public Interface IPointCollection4
        Inherits IPointCollection
    End Interface

    Public Interface IPolyline
        Inherits IGeometry
    End Interface

    Public Interface IMultipoint
        Inherits IGeometry
    End Interface

    Public Interface IRing
        Inherits IGeometry
    End Interface

    Public Interface IPolygon
        Inherits IGeometry
    End Interface

    Public Interface IPolygon4
        Inherits IPolygon
        ReadOnly Property ExteriorRingBag As IGeometryBag
        ReadOnly Property InteriorRingBag(ByVal exteriorRing As IRing) As IGeometryBag
    End Interface

    Public Interface IGeometryBag
    End Interface

    Public Interface IEnumGeometry
        Sub Reset()
        Function [Next]() As IGeometry
    End Interface

    Public Structure WKSPoint
        Public X As Double
        Public Y As Double
    End Structure

    Public Interface IGeometryBridge2
        Sub SetWKSPoints(ByVal pointCollection As IPointCollection4, ByRef points() As WKSPoint)
    End Interface

    ''' <summary>
    ''' A new geometry is in the unknown coordinate system.
    ''' </summary>
    Public MustInherit Class GeometryBase
        Implements IGeometry

        Public Property SpatialReference As ISpatialReference = New SpatialReference("Unknown") Implements IGeometry.SpatialReference

        ''' <summary>
        ''' Only the reference is replaced and X and Y stay as they are, unlike ArcObjects, where
        ''' Project transforms the coordinates into the new system.
        ''' </summary>
        Public Sub Project(ByVal newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            SpatialReference = newReferenceSystem
        End Sub

        Public MustOverride ReadOnly Property Dimension As esriGeometryDimension Implements IGeometry.Dimension
        Public MustOverride ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType

        Friend MustOverride Function Points() As IEnumerable(Of IPoint)

        ''' <summary>
        ''' XMin, YMin, XMax, YMax of the geometry's points.
        ''' </summary>
        Friend Function Bounds() As Double()
            Dim all As IPoint() = Points().ToArray()
            Return New Double() {all.Min(Function(p) p.X), all.Min(Function(p) p.Y), all.Max(Function(p) p.X), all.Max(Function(p) p.Y)}
        End Function
    End Class

    Public Class Point
        Inherits GeometryBase
        Implements IPoint

        Public Property X As Double Implements IPoint.X
        Public Property Y As Double Implements IPoint.Y

        Public Sub PutCoords(ByVal X As Double, ByVal Y As Double) Implements IPoint.PutCoords
            Me.X = X
            Me.Y = Y
        End Sub

        Public Overrides ReadOnly Property Dimension As esriGeometryDimension
            Get
                Return esriGeometryDimension.esriGeometry0Dimension
            End Get
        End Property

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPoint
            End Get
        End Property

        Friend Overrides Function Points() As IEnumerable(Of IPoint)
            Return {Me}
        End Function
    End Class

    Public Class Envelope
        Inherits GeometryBase
        Implements IEnvelope

        Public Property XMin As Double Implements IEnvelope.XMin
        Public Property XMax As Double Implements IEnvelope.XMax
        Public Property YMin As Double Implements IEnvelope.YMin
        Public Property YMax As Double Implements IEnvelope.YMax

        Public Sub PutCoords(ByVal XMin As Double, ByVal YMin As Double, ByVal XMax As Double, ByVal YMax As Double) Implements IEnvelope.PutCoords
            Me.XMin = XMin
            Me.YMin = YMin
            Me.XMax = XMax
            Me.YMax = YMax
        End Sub

        ''' <summary>
        ''' Moves the envelope so that its centre is the point, keeping its size.
        ''' </summary>
        Public Sub CenterAt(ByVal p As IPoint) Implements IEnvelope.CenterAt
            Dim halfWidth As Double = (XMax - XMin) / 2, halfHeight As Double = (YMax - YMin) / 2
            PutCoords(p.X - halfWidth, p.Y - halfHeight, p.X + halfWidth, p.Y + halfHeight)
        End Sub

        Public Overrides ReadOnly Property Dimension As esriGeometryDimension
            Get
                Return esriGeometryDimension.esriGeometry2Dimension
            End Get
        End Property

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryEnvelope
            End Get
        End Property

        Friend Overrides Function Points() As IEnumerable(Of IPoint)
            Return {New Point With {.X = XMin, .Y = YMin}, New Point With {.X = XMax, .Y = YMax}}
        End Function
    End Class

    ''' <summary>
    ''' A geometry made of a list of points.
    ''' </summary>
    Public MustInherit Class PointSet
        Inherits GeometryBase
        Implements IPointCollection4

        Private ReadOnly _points As New List(Of IPoint)

        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return _points.Count
            End Get
        End Property

        Public ReadOnly Property Point(ByVal i As Integer) As IPoint Implements IPointCollection.Point
            Get
                ' Returns the stored point itself, so changing its X or Y changes this geometry;
                ' ArcObjects hands back a copy.
                Return _points(i)
            End Get
        End Property

        Public Sub AddPoint(ByVal inPoint As IPoint)
            _points.Add(inPoint)
        End Sub

        Friend Sub SetPoints(ByVal points As IEnumerable(Of IPoint))
            _points.Clear()
            _points.AddRange(points)
        End Sub

        Friend Overrides Function Points() As IEnumerable(Of IPoint)
            Return _points
        End Function
    End Class

    Public Class Polyline
        Inherits PointSet
        Implements IPolyline

        Public Overrides ReadOnly Property Dimension As esriGeometryDimension
            Get
                Return esriGeometryDimension.esriGeometry1Dimension
            End Get
        End Property

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolyline
            End Get
        End Property
    End Class

    Public Class Multipoint
        Inherits PointSet
        Implements IMultipoint

        Public Overrides ReadOnly Property Dimension As esriGeometryDimension
            Get
                Return esriGeometryDimension.esriGeometry0Dimension
            End Get
        End Property

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryMultipoint
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A closed ring; running clockwise it is an exterior ring, counter-clockwise a hole.
    ''' </summary>
    Public Class Ring
        Inherits PointSet
        Implements IRing

        Public Overrides ReadOnly Property Dimension As esriGeometryDimension
            Get
                Return esriGeometryDimension.esriGeometry2Dimension
            End Get
        End Property

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryRing
            End Get
        End Property

        Friend ReadOnly Property IsExterior As Boolean
            Get
                Dim sum As Double = 0
                For i As Integer = 0 To PointCount - 1
                    Dim a As IPoint = Point(i), b As IPoint = Point((i + 1) Mod PointCount)
                    sum += a.X * b.Y - b.X * a.Y
                Next
                Return sum < 0
            End Get
        End Property

        Friend Function Contains(ByVal p As IPoint) As Boolean
            Dim result As Boolean = False
            Dim j As Integer = PointCount - 1
            For i As Integer = 0 To PointCount - 1
                Dim a As IPoint = Point(i), b As IPoint = Point(j)
                If (a.Y > p.Y) <> (b.Y > p.Y) AndAlso p.X < (b.X - a.X) * (p.Y - a.Y) / (b.Y - a.Y) + a.X Then result = Not result
                j = i
            Next
            Return result
        End Function
    End Class

    ''' <summary>
    ''' A polygon of rings. As a point collection it lists the points of all its rings.
    ''' </summary>
    Public Class Polygon
        Inherits GeometryBase
        Implements IPolygon4, IPointCollection4

        Private ReadOnly _rings As New List(Of Ring)

        Public Sub AddGeometry(ByVal inGeometry As IGeometry)
            _rings.Add(CType(inGeometry, Ring))
        End Sub

        Friend Sub SetPoints(ByVal points As IEnumerable(Of IPoint))
            Dim ring As New Ring()
            ring.SetPoints(points)
            _rings.Clear()
            _rings.Add(ring)
        End Sub

        Public ReadOnly Property ExteriorRingBag As IGeometryBag Implements IPolygon4.ExteriorRingBag
            Get
                Return New GeometryBag(_rings.Where(Function(r) r.IsExterior))
            End Get
        End Property

        ''' <summary>
        ''' The holes that lie inside the exterior ring.
        ''' </summary>
        Public ReadOnly Property InteriorRingBag(ByVal exteriorRing As IRing) As IGeometryBag Implements IPolygon4.InteriorRingBag
            Get
                Dim outer As Ring = CType(exteriorRing, Ring)
                Return New GeometryBag(_rings.Where(Function(r) Not r.IsExterior AndAlso r.PointCount > 0 AndAlso outer.Contains(r.Point(0))))
            End Get
        End Property

        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return Points().Count()
            End Get
        End Property

        Public ReadOnly Property Point(ByVal i As Integer) As IPoint Implements IPointCollection.Point
            Get
                Return Points().ElementAt(i)
            End Get
        End Property

        Public Overrides ReadOnly Property Dimension As esriGeometryDimension
            Get
                Return esriGeometryDimension.esriGeometry2Dimension
            End Get
        End Property

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolygon
            End Get
        End Property

        Friend Overrides Function Points() As IEnumerable(Of IPoint)
            Return _rings.SelectMany(Function(r) r.Points())
        End Function
    End Class

    Public Class GeometryBag
        Implements IGeometryBag, IEnumGeometry

        Private ReadOnly _items As List(Of IGeometry)
        Private _next As Integer

        Friend Sub New(ByVal items As IEnumerable(Of IGeometry))
            _items = items.ToList()
        End Sub

        Public Sub Reset() Implements IEnumGeometry.Reset
            _next = 0
        End Sub

        ''' <summary>
        ''' Nothing after the last geometry.
        ''' </summary>
        Public Function [Next]() As IGeometry Implements IEnumGeometry.Next
            If _next >= _items.Count Then Return Nothing
            _next += 1
            Return _items(_next - 1)
        End Function
    End Class

    Public Class GeometryEnvironment
        Implements IGeometryBridge2

        ''' <summary>
        ''' Replaces the collection's points; a polygon gets them as its one ring.
        ''' </summary>
        Public Sub SetWKSPoints(ByVal pointCollection As IPointCollection4, ByRef points() As WKSPoint) Implements IGeometryBridge2.SetWKSPoints
            Dim list As IPoint() = points.Select(Function(w) CType(New Point With {.X = w.X, .Y = w.Y}, IPoint)).ToArray()
            If TypeOf pointCollection Is Polygon Then
                CType(pointCollection, Polygon).SetPoints(list)
            Else
                CType(pointCollection, PointSet).SetPoints(list)
            End If
        End Sub
    End Class

End Namespace
