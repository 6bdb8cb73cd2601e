' Stand-in for ArcObjects' display library (ESRI.ArcGIS.Display): RGB colours, marker, line and fill
' symbols as plain value holders, their style enums, and the screen display's transformation. Fonts
' and pictures of symbols are held as System.Drawing objects.

Namespace ESRI.ArcGIS.Display

    Public Enum esriSimpleMarkerStyle
        esriSMSCircle = 0
        esriSMSSquare = 1
        esriSMSCross = 2
        esriSMSX = 3
        esriSMSDiamond = 4
    End Enum

    ''' <summary>
    ''' ArcObjects' esriSimpleLineStyle also has esriSLSNull and esriSLSInsideFrame, which this stub
    ''' lacks.
    ''' </summary>
    Public Enum esriSimpleLineStyle
        esriSLSSolid = 0
        esriSLSDash = 1
        esriSLSDot = 2
        esriSLSDashDot = 3
        esriSLSDashDotDot = 4
    End Enum

    ''' <summary>
    ''' ArcObjects' esriSimpleFillStyle also has esriSFSNull and the hatch styles (horizontal,
    ''' vertical, cross and the diagonals), which this stub lacks.
    ''' </summary>
    Public Enum esriSimpleFillStyle
        esriSFSSolid = 0
        esriSFSHollow = 1
    End Enum

    Public Enum esriLineCapStyle
        esriLCSButt = 0
        esriLCSRound = 1
        esriLCSSquare = 2
    End Enum

    Public Enum esriLineJoinStyle
        esriLJSMiter = 0
        esriLJSRound = 1
        esriLJSBevel = 2
    End Enum

#Region "Colours"

    Public Interface IColor
        Property RGB As Integer
        Property NullColor As Boolean
    End Interface

    Public Interface IRgbColor
        Inherits IColor
        Property Red As Integer
        Property Green As Integer
        Property Blue As Integer
    End Interface

    ''' <summary>
    ''' RGB packs the colour as Red + Green * 256 + Blue * 65536.
    ''' </summary>
    Public Class RgbColor
        Implements IRgbColor

        Public Property Red As Integer Implements IRgbColor.Red
        Public Property Green As Integer Implements IRgbColor.Green
        Public Property Blue As Integer Implements IRgbColor.Blue
        Public Property NullColor As Boolean Implements IColor.NullColor

        Public Property RGB As Integer Implements IColor.RGB
            Get
                Return Red + Green * 256 + Blue * 65536
            End Get
            Set(ByVal value As Integer)
                Red = value Mod 256
                Green = (value \ 256) Mod 256
                Blue = (value \ 65536) Mod 256
            End Set
        End Property
    End Class

#End Region

#Region "Symbols"

    Public Interface ISymbol
    End Interface

    Public Interface IMarkerSymbol
        Inherits ISymbol
        Property Color As IColor
        Property Size As Double
        Property Angle As Double
        Property XOffset As Double
        Property YOffset As Double
    End Interface

    Public Interface ISimpleMarkerSymbol
        Inherits IMarkerSymbol
        Property Style As esriSimpleMarkerStyle
        Property Outline As Boolean
        Property OutlineColor As IColor
    End Interface

    Public Interface ICharacterMarkerSymbol
        Inherits IMarkerSymbol
        Property CharacterIndex As Integer
        Property Font As System.Drawing.Font
    End Interface

    Public Interface IPictureMarkerSymbol
        Inherits IMarkerSymbol
        Property Picture As System.Drawing.Image
    End Interface

    Public Interface IMultiLayerMarkerSymbol
        Inherits IMarkerSymbol
        ReadOnly Property LayerCount As Integer
        ReadOnly Property Layer(ByVal index As Integer) As IMarkerSymbol
    End Interface

    Public MustInherit Class MarkerSymbol
        Implements IMarkerSymbol

        Public Property Color As IColor = New RgbColor() Implements IMarkerSymbol.Color
        Public Property Size As Double = 8 Implements IMarkerSymbol.Size
        Public Property Angle As Double Implements IMarkerSymbol.Angle
        Public Property XOffset As Double Implements IMarkerSymbol.XOffset
        Public Property YOffset As Double Implements IMarkerSymbol.YOffset
    End Class

    Public Class SimpleMarkerSymbol
        Inherits MarkerSymbol
        Implements ISimpleMarkerSymbol

        Public Property Style As esriSimpleMarkerStyle Implements ISimpleMarkerSymbol.Style
        Public Property Outline As Boolean Implements ISimpleMarkerSymbol.Outline
        Public Property OutlineColor As IColor = New RgbColor() Implements ISimpleMarkerSymbol.OutlineColor
    End Class

    Public Class CharacterMarkerSymbol
        Inherits MarkerSymbol
        Implements ICharacterMarkerSymbol

        Public Property CharacterIndex As Integer Implements ICharacterMarkerSymbol.CharacterIndex
        Public Property Font As System.Drawing.Font Implements ICharacterMarkerSymbol.Font
    End Class

    Public Class PictureMarkerSymbol
        Inherits MarkerSymbol
        Implements IPictureMarkerSymbol

        Public Property Picture As System.Drawing.Image Implements IPictureMarkerSymbol.Picture
    End Class

    Public Class MultiLayerMarkerSymbol
        Inherits MarkerSymbol
        Implements IMultiLayerMarkerSymbol

        Private ReadOnly _layers As New List(Of IMarkerSymbol)

        ''' <summary>
        ''' In this stub AddLayer is a member of the class only. In ArcObjects it belongs to
        ''' IMultiLayerMarkerSymbol, so code that holds just the interface can add layers there but
        ''' not here.
        ''' </summary>
        Public Sub AddLayer(ByVal symbol As IMarkerSymbol)
            _layers.Add(symbol)
        End Sub

        Public ReadOnly Property LayerCount As Integer Implements IMultiLayerMarkerSymbol.LayerCount
            Get
                Return _layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal index As Integer) As IMarkerSymbol Implements IMultiLayerMarkerSymbol.Layer
            Get
                Return _layers(index)
            End Get
        End Property
    End Class

    Public Interface ILineSymbol
        Inherits ISymbol
        Property Color As IColor
        Property Width As Double
    End Interface

    Public Interface ISimpleLineSymbol
        Inherits ILineSymbol
        Property Style As esriSimpleLineStyle
    End Interface

    Public Interface ICartographicLineSymbol
        Inherits ILineSymbol
        Property Cap As esriLineCapStyle
        Property Join As esriLineJoinStyle
    End Interface

    Public Interface IMultiLayerLineSymbol
        Inherits ILineSymbol
        ReadOnly Property LayerCount As Integer
        ReadOnly Property Layer(ByVal index As Integer) As ILineSymbol
    End Interface

    Public MustInherit Class LineSymbol
        Implements ILineSymbol

        Public Property Color As IColor = New RgbColor() Implements ILineSymbol.Color
        Public Property Width As Double = 1 Implements ILineSymbol.Width
    End Class

    Public Class SimpleLineSymbol
        Inherits LineSymbol
        Implements ISimpleLineSymbol

        Public Property Style As esriSimpleLineStyle Implements ISimpleLineSymbol.Style
    End Class

    Public Class CartographicLineSymbol
        Inherits LineSymbol
        Implements ICartographicLineSymbol

        Public Property Cap As esriLineCapStyle Implements ICartographicLineSymbol.Cap
        Public Property Join As esriLineJoinStyle Implements ICartographicLineSymbol.Join
        Public Property Offset As Double
    End Class

    Public Class MultiLayerLineSymbol
        Inherits LineSymbol
        Implements IMultiLayerLineSymbol

        Private ReadOnly _layers As New List(Of ILineSymbol)

        ''' <summary>
        ''' In this stub AddLayer is on the class only. In ArcObjects it is a member of
        ''' IMultiLayerLineSymbol.
        ''' </summary>
        Public Sub AddLayer(ByVal symbol As ILineSymbol)
            _layers.Add(symbol)
        End Sub

        Public ReadOnly Property LayerCount As Integer Implements IMultiLayerLineSymbol.LayerCount
            Get
                Return _layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal index As Integer) As ILineSymbol Implements IMultiLayerLineSymbol.Layer
            Get
                Return _layers(index)
            End Get
        End Property
    End Class

    Public Interface IFillSymbol
        Inherits ISymbol
        Property Color As IColor
        Property Outline As ILineSymbol
    End Interface

    Public Interface ISimpleFillSymbol
        Inherits IFillSymbol
        Property Style As esriSimpleFillStyle
    End Interface

    Public Interface ILineFillSymbol
        Inherits IFillSymbol
        Property Angle As Double
        Property Separation As Double
        Property LineSymbol As ILineSymbol
    End Interface

    Public Interface IPictureFillSymbol
        Inherits IFillSymbol
        Property Picture As System.Drawing.Image
    End Interface

    Public Interface IMultiLayerFillSymbol
        Inherits IFillSymbol
        ReadOnly Property LayerCount As Integer
        ReadOnly Property Layer(ByVal index As Integer) As IFillSymbol
    End Interface

    Public MustInherit Class FillSymbol
        Implements IFillSymbol

        Public Property Color As IColor = New RgbColor() Implements IFillSymbol.Color
        Public Property Outline As ILineSymbol = New SimpleLineSymbol() Implements IFillSymbol.Outline
    End Class

    Public Class SimpleFillSymbol
        Inherits FillSymbol
        Implements ISimpleFillSymbol

        Public Property Style As esriSimpleFillStyle Implements ISimpleFillSymbol.Style
    End Class

    Public Class LineFillSymbol
        Inherits FillSymbol
        Implements ILineFillSymbol

        Public Property Angle As Double Implements ILineFillSymbol.Angle
        Public Property Separation As Double = 5 Implements ILineFillSymbol.Separation
        Public Property LineSymbol As ILineSymbol = New SimpleLineSymbol() Implements ILineFillSymbol.LineSymbol
    End Class

    Public Class PictureFillSymbol
        Inherits FillSymbol
        Implements IPictureFillSymbol

        Public Property Picture As System.Drawing.Image Implements IPictureFillSymbol.Picture
    End Class

    Public Class MultiLayerFillSymbol
        Inherits FillSymbol
        Implements IMultiLayerFillSymbol

        Private ReadOnly _layers As New List(Of IFillSymbol)

        ''' <summary>
        ''' In this stub AddLayer is on the class only. In ArcObjects it is a member of
        ''' IMultiLayerFillSymbol.
        ''' </summary>
        Public Sub AddLayer(ByVal symbol As IFillSymbol)
            _layers.Add(symbol)
        End Sub

        Public ReadOnly Property LayerCount As Integer Implements IMultiLayerFillSymbol.LayerCount
            Get
                Return _layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal index As Integer) As IFillSymbol Implements IMultiLayerFillSymbol.Layer
            Get
                Return _layers(index)
            End Get
        End Property
    End Class

#End Region

    Public Interface IDisplayTransformation
        Function ToMapPoint(ByVal x As Integer, ByVal y As Integer) As IPoint
    End Interface

    Public Interface IScreenDisplay
        ReadOnly Property DisplayTransformation As IDisplayTransformation
    End Interface

End Namespace
