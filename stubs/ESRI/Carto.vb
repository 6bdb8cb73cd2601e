' Stand-in for ArcObjects' mapping library (ESRI.ArcGIS.Carto): the map, which is also its active
' view and graphics container (layers, spatial reference, extent, refresh events, elements, the
' screen-to-map transform over a device of DeviceWidth x DeviceHeight pixels), feature and group
' layers, the simple renderer, and polygon and marker elements.

Namespace ESRI.ArcGIS.Carto

    ''' <summary>
    ''' Only two draw phases are defined here. ArcObjects' esriViewDrawPhase also has the
    ''' background, geography selection, graphic selection and foreground phases, each a separate
    ''' power of two.
    ''' </summary>
    Public Enum esriViewDrawPhase
        esriViewGeography = 2
        esriViewGraphics = 8
    End Enum

#Region "Layers"

    Public Interface ILayer
        Property Name As String
        Property Visible As Boolean
        ReadOnly Property Valid As Boolean
    End Interface

    Public Interface IFeatureLayer
        Inherits ILayer
        Property FeatureClass As IFeatureClass
    End Interface

    Public Interface IFeatureRenderer
    End Interface

    Public Interface ISimpleRenderer
        Inherits IFeatureRenderer
        Property Symbol As ISymbol
    End Interface

    Public Class SimpleRenderer
        Implements ISimpleRenderer

        Public Property Symbol As ISymbol Implements ISimpleRenderer.Symbol
    End Class

    Public Interface IGeoFeatureLayer
        Inherits IFeatureLayer
        Property Renderer As IFeatureRenderer
    End Interface

    Public Interface IFeatureSelection
        ReadOnly Property SelectionSet As ISelectionSet
    End Interface

    ''' <summary>
    ''' Transparency is a percentage; 0 is opaque.
    ''' </summary>
    Public Interface ILayerEffects
        Property Transparency As Short
    End Interface

    Public Interface ICompositeLayer
        ReadOnly Property Count As Integer
        ReadOnly Property Layer(ByVal index As Integer) As ILayer
    End Interface

    Public Interface IGroupLayer
        Inherits ILayer
    End Interface

    ''' <summary>
    ''' A layer over a feature class; valid once it has one. Its selection is over the same class.
    ''' </summary>
    Public Class FeatureLayer
        Implements IGeoFeatureLayer, IFeatureSelection, ILayerEffects

        Private _class As IFeatureClass
        Private _selection As ISelectionSet

        Public Property Name As String Implements ILayer.Name
        Public Property Visible As Boolean = True Implements ILayer.Visible
        Public Property Renderer As IFeatureRenderer Implements IGeoFeatureLayer.Renderer
        Public Property Transparency As Short Implements ILayerEffects.Transparency

        Public ReadOnly Property Valid As Boolean Implements ILayer.Valid
            Get
                Return _class IsNot Nothing
            End Get
        End Property

        Public Property FeatureClass As IFeatureClass Implements IFeatureLayer.FeatureClass
            Get
                Return _class
            End Get
            Set(ByVal value As IFeatureClass)
                _class = value
                _selection = New Geodatabase.SelectionSet(CType(value, Geodatabase.FeatureClass))
            End Set
        End Property

        Public ReadOnly Property SelectionSet As ISelectionSet Implements IFeatureSelection.SelectionSet
            Get
                Return _selection
            End Get
        End Property
    End Class

    Public Class GroupLayer
        Implements IGroupLayer, ICompositeLayer

        Private ReadOnly _layers As New List(Of ILayer)

        Public Property Name As String Implements ILayer.Name
        Public Property Visible As Boolean = True Implements ILayer.Visible

        Public ReadOnly Property Valid As Boolean Implements ILayer.Valid
            Get
                Return True
            End Get
        End Property

        Public Sub Add(ByVal Layer As ILayer)
            _layers.Add(Layer)
        End Sub

        Public ReadOnly Property Count As Integer Implements ICompositeLayer.Count
            Get
                Return _layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal index As Integer) As ILayer Implements ICompositeLayer.Layer
            Get
                Return _layers(index)
            End Get
        End Property
    End Class

#End Region

#Region "Elements"

    Public Interface IElement
        Property Geometry As IGeometry
    End Interface

    Public Interface IElementProperties
        Property Name As String
    End Interface

    Public Interface IFillShapeElement
        Property Symbol As IFillSymbol
    End Interface

    Public Interface IMarkerElement
        Property Symbol As IMarkerSymbol
    End Interface

    Public Class PolygonElement
        Implements IElement, IElementProperties, IFillShapeElement

        Public Property Geometry As IGeometry Implements IElement.Geometry
        Public Property Name As String = "" Implements IElementProperties.Name
        Public Property Symbol As IFillSymbol Implements IFillShapeElement.Symbol
    End Class

    Public Class MarkerElement
        Implements IElement, IElementProperties, IMarkerElement

        Public Property Geometry As IGeometry Implements IElement.Geometry
        Public Property Name As String = "" Implements IElementProperties.Name
        Public Property Symbol As IMarkerSymbol Implements IMarkerElement.Symbol
    End Class

#End Region

#Region "Map"

    Public Interface IMap
        ReadOnly Property LayerCount As Integer
        ReadOnly Property Layer(ByVal index As Integer) As ILayer
        Property SpatialReference As ISpatialReference
    End Interface

    Public Interface IGraphicsContainer
        Sub Reset()
        Function [Next]() As IElement
        Sub AddElement(ByVal Element As IElement, ByVal zorder As Integer)
        Sub DeleteElement(ByVal Element As IElement)
    End Interface

    Public Interface IActiveView
        ReadOnly Property GraphicsContainer As IGraphicsContainer
        Property Extent As IEnvelope
        ReadOnly Property ScreenDisplay As IScreenDisplay
        Sub Refresh()
        Sub PartialRefresh(ByVal phase As esriViewDrawPhase, ByVal Data As Object, ByVal envelope As IEnvelope)
    End Interface

    Public Interface IActiveViewEvents_Event
        Event ViewRefreshed(ByVal View As IActiveView, ByVal phase As esriViewDrawPhase, ByVal Data As Object, ByVal envelope As IEnvelope)
    End Interface

    ''' <summary>
    ''' A map: its layers, and as active view its extent (handed out and taken as copies), its
    ''' graphics and its refreshes, each of which raises ViewRefreshed.
    ''' </summary>
    Public Class Map
        Implements IMap, IActiveView, IActiveViewEvents_Event, IGraphicsContainer

        Public Event ViewRefreshed(ByVal View As IActiveView, ByVal phase As esriViewDrawPhase, ByVal Data As Object, ByVal envelope As IEnvelope) Implements IActiveViewEvents_Event.ViewRefreshed

        Private ReadOnly _layers As New List(Of ILayer)
        Private ReadOnly _elements As New List(Of IElement)
        Private _next As Integer
        Private ReadOnly _extent As New Envelope()

        Public Sub New()
            _extent.PutCoords(0, 0, 800, 600)
        End Sub

        Public Property SpatialReference As ISpatialReference = New SpatialReference("Unknown") Implements IMap.SpatialReference
        Public Property DeviceWidth As Integer = 800
        Public Property DeviceHeight As Integer = 600

        Public Sub AddLayer(ByVal Layer As ILayer)
            _layers.Add(Layer)
        End Sub

        Public ReadOnly Property LayerCount As Integer Implements IMap.LayerCount
            Get
                Return _layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal index As Integer) As ILayer Implements IMap.Layer
            Get
                Return _layers(index)
            End Get
        End Property

        Public Property Extent As IEnvelope Implements IActiveView.Extent
            Get
                Dim copy As New Envelope With {.SpatialReference = SpatialReference}
                copy.PutCoords(_extent.XMin, _extent.YMin, _extent.XMax, _extent.YMax)
                Return copy
            End Get
            Set(ByVal value As IEnvelope)
                _extent.PutCoords(value.XMin, value.YMin, value.XMax, value.YMax)
            End Set
        End Property

        Public ReadOnly Property GraphicsContainer As IGraphicsContainer Implements IActiveView.GraphicsContainer
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property ScreenDisplay As IScreenDisplay Implements IActiveView.ScreenDisplay
            Get
                Return New MapDisplay(Me)
            End Get
        End Property

        Public Sub Refresh() Implements IActiveView.Refresh
            RaiseEvent ViewRefreshed(Me, esriViewDrawPhase.esriViewGeography, Nothing, Nothing)
        End Sub

        Public Sub PartialRefresh(ByVal phase As esriViewDrawPhase, ByVal Data As Object, ByVal envelope As IEnvelope) Implements IActiveView.PartialRefresh
            RaiseEvent ViewRefreshed(Me, phase, Data, envelope)
        End Sub

        Public Sub Reset() Implements IGraphicsContainer.Reset
            _next = 0
        End Sub

        ''' <summary>
        ''' Nothing after the last element. An element deleted meanwhile does not make it skip one.
        ''' </summary>
        Public Function [Next]() As IElement Implements IGraphicsContainer.Next
            If _next >= _elements.Count Then Return Nothing
            _next += 1
            Return _elements(_next - 1)
        End Function

        Public Sub AddElement(ByVal Element As IElement, ByVal zorder As Integer) Implements IGraphicsContainer.AddElement
            _elements.Add(Element)
        End Sub

        Public Sub DeleteElement(ByVal Element As IElement) Implements IGraphicsContainer.DeleteElement
            Dim index As Integer = _elements.IndexOf(Element)
            If index < 0 Then Exit Sub
            _elements.RemoveAt(index)
            If index < _next Then _next -= 1
        End Sub
    End Class

    ''' <summary>
    ''' The map's screen display: pixel (0, 0) is the top left of the extent.
    ''' </summary>
    Friend Class MapDisplay
        Implements IScreenDisplay, IDisplayTransformation

        Private ReadOnly _map As Map

        Friend Sub New(ByVal map As Map)
            _map = map
        End Sub

        Public ReadOnly Property DisplayTransformation As IDisplayTransformation Implements IScreenDisplay.DisplayTransformation
            Get
                Return Me
            End Get
        End Property

        Public Function ToMapPoint(ByVal x As Integer, ByVal y As Integer) As IPoint Implements IDisplayTransformation.ToMapPoint
            Dim e As IEnvelope = _map.Extent
            Dim p As New Point With {.SpatialReference = _map.SpatialReference}
            ' The two axes are scaled separately here. With the default 800 x 600 device and
            ' extent (0, 0)-(1600, 600), pixel (400, 300) gives map point (800, 300), so the
            ' extent is stretched to fill the device. ArcObjects' display transformation instead
            ' keeps one scale for both axes and fits the extent to the window's aspect ratio.
            p.PutCoords(e.XMin + x * (e.XMax - e.XMin) / _map.DeviceWidth, e.YMax - y * (e.YMax - e.YMin) / _map.DeviceHeight)
            Return p
        End Function
    End Class

#End Region

End Namespace
