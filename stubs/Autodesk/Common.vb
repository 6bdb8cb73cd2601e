' Stand-in for AutoCAD's ActiveX interop common library (Autodesk.AutoCAD.Interop.Common): colours,
' layers, blocks, model space with its entities, and the user's point picks. Picks and on-screen
' selections are answered from queues that the host (a test or an example) fills.

Namespace Autodesk.AutoCAD.Interop.Common

    ''' <summary>
    ''' Each collection keeps its members in a list and hands enumeration a copied array. Layers and
    ''' blocks are looked up by name without case, and Add returns the existing one if the name is
    ''' found. Model space and block definitions pass their own list to AcadEntity.Attach, which
    ''' records the drawing and that owner list and gives the entity a new object id; Delete and the
    ''' Layer setter use these. Selection sets test the x, y vertices and closedness that entities
    ''' report. InsertBlock copies each attribute definition's tag, text and height into the new
    ''' reference.
    ''' </summary>
    Public Enum AcColor
        acRed = 1
        acBlue = 5
    End Enum

    Public Enum AcColorMethod
        acColorMethodByLayer = 192
        acColorMethodByBlock = 193
        acColorMethodByRGB = 194
        acColorMethodByACI = 195
    End Enum

    ''' <summary>
    ''' Lineweights in hundredths of a millimetre.
    ''' </summary>
    Public Enum ACAD_LWEIGHT
        acLnWtByLayer = -1
        acLnWtByBlock = -2
        acLnWtByLwDefault = -3
        acLnWt000 = 0
        acLnWt005 = 5
        acLnWt009 = 9
        acLnWt013 = 13
        acLnWt015 = 15
        acLnWt018 = 18
        acLnWt020 = 20
        acLnWt025 = 25
        acLnWt030 = 30
        acLnWt035 = 35
        acLnWt040 = 40
        acLnWt050 = 50
        acLnWt053 = 53
        acLnWt060 = 60
        acLnWt070 = 70
        acLnWt080 = 80
        acLnWt090 = 90
        acLnWt100 = 100
        acLnWt106 = 106
        acLnWt120 = 120
        acLnWt140 = 140
        acLnWt158 = 158
        acLnWt200 = 200
        acLnWt211 = 211
    End Enum

    ''' <summary>
    ''' The same lineweights under the name of the older type library.
    ''' </summary>
    Public Enum AcLineWeight
        acLnWtByLayer = -1
        acLnWtByBlock = -2
        acLnWtByLwDefault = -3
        acLnWt000 = 0
        acLnWt005 = 5
        acLnWt009 = 9
        acLnWt013 = 13
        acLnWt015 = 15
        acLnWt018 = 18
        acLnWt020 = 20
        acLnWt025 = 25
        acLnWt030 = 30
        acLnWt035 = 35
        acLnWt040 = 40
        acLnWt050 = 50
        acLnWt053 = 53
        acLnWt060 = 60
        acLnWt070 = 70
        acLnWt080 = 80
        acLnWt090 = 90
        acLnWt100 = 100
        acLnWt106 = 106
        acLnWt120 = 120
        acLnWt140 = 140
        acLnWt158 = 158
        acLnWt200 = 200
        acLnWt211 = 211
    End Enum

    Public Enum AcSelect
        acSelectionSetCrossingPolygon = 7
    End Enum

    Public Enum AcAttributeMode
        acAttributeModeNormal = 0
    End Enum

    ''' <summary>
    ''' A colour: ByLayer, an AutoCAD colour index (ByACI) or a true colour (ByRGB). Red, Green and
    ''' Blue are the true colour's components.
    ''' </summary>
    Public Class AcadAcCmColor
        Public Property ColorMethod As AcColorMethod = AcColorMethod.acColorMethodByLayer
        Public Property Red As Integer
        Public Property Green As Integer
        Public Property Blue As Integer
        Private _colorIndex As Integer = 256

        ''' <summary>
        ''' 1 to 255 selects an index colour; 256 is ByLayer.
        ''' </summary>
        Public Property ColorIndex As Integer
            Get
                Return _colorIndex
            End Get
            Set(ByVal value As Integer)
                ' Only 256 switches to ByLayer here, so index 0 gives ByACI, whereas AutoCAD
                ' treats 0 as ByBlock. Values outside 0 to 256 are stored without the error
                ' AutoCAD raises.
                _colorIndex = value
                ColorMethod = If(value = 256, AcColorMethod.acColorMethodByLayer, AcColorMethod.acColorMethodByACI)
            End Set
        End Property

        Public Sub SetRGB(ByVal Red As Integer, ByVal Green As Integer, ByVal Blue As Integer)
            Me.Red = Red
            Me.Green = Green
            Me.Blue = Blue
            ColorMethod = AcColorMethod.acColorMethodByRGB
        End Sub
    End Class

#Region "Layers"

    ''' <summary>
    ''' The drawing's layers, starting with layer "0". Names compare without case.
    ''' </summary>
    Public Class AcadLayers
        Implements IEnumerable

        Private ReadOnly _doc As AcadDocument
        Private ReadOnly _items As New List(Of AcadLayer)

        Friend Sub New(ByVal doc As AcadDocument)
            _doc = doc
            Add("0")
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Function Item(ByVal Index As Integer) As AcadLayer
            Return _items(Index)
        End Function

        ''' <summary>
        ''' Returns the layer of that name, creating it (on, white, default lineweight) if missing.
        ''' </summary>
        Public Function Add(ByVal Name As String) As AcadLayer
            Dim layer As AcadLayer = Find(Name)
            If layer Is Nothing Then
                layer = New AcadLayer(_doc, Name)
                _items.Add(layer)
            End If
            Return layer
        End Function

        Friend Function Find(ByVal name As String) As AcadLayer
            Return _items.FirstOrDefault(Function(l) String.Equals(l.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Friend Sub Remove(ByVal layer As AcadLayer)
            _items.Remove(layer)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.ToArray().GetEnumerator()
        End Function
    End Class

    Public Class AcadLayer
        Private ReadOnly _doc As AcadDocument

        Friend Sub New(ByVal doc As AcadDocument, ByVal name As String)
            _doc = doc
            Me.Name = name
            TrueColor.ColorIndex = 7
        End Sub

        Public ReadOnly Property Name As String
        Public Property LayerOn As Boolean = True
        Public Property TrueColor As New AcadAcCmColor()
        Public Property Lineweight As ACAD_LWEIGHT = ACAD_LWEIGHT.acLnWtByLwDefault

        ''' <summary>
        ''' The index colour; setting it sets TrueColor too.
        ''' </summary>
        Public Property color As AcColor
            Get
                Return CType(TrueColor.ColorIndex, AcColor)
            End Get
            Set(ByVal value As AcColor)
                TrueColor.ColorIndex = value
            End Set
        End Property

        ''' <summary>
        ''' Layer "0" and a layer that entities still use cannot be deleted.
        ''' </summary>
        Public Sub Delete()
            ' AutoCAD also refuses to delete the current layer and a layer used by entities inside
            ' block definitions. This stub checks only layer "0" and model space entities.
            If Name = "0" Then Throw New COMException("Layer 0 cannot be deleted.", &H80020009)
            For Each entity As AcadEntity In _doc.ModelSpace
                If String.Equals(entity.Layer, Name, StringComparison.OrdinalIgnoreCase) Then
                    Throw New COMException("Object is referenced.", &H80020009)
                End If
            Next
            _doc.Layers.Remove(Me)
        End Sub
    End Class

#End Region

#Region "Model space and blocks"

    ''' <summary>
    ''' Entities in drawing order. Enumeration walks a copy, so entities may be deleted meanwhile.
    ''' </summary>
    Public Class AcadModelSpace
        Implements IEnumerable

        Private ReadOnly _doc As AcadDocument
        Private ReadOnly _items As New List(Of AcadEntity)

        Friend Sub New(ByVal doc As AcadDocument)
            _doc = doc
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Private Function Append(Of T As AcadEntity)(ByVal entity As T) As T
            entity.Attach(_doc, _items)
            Return entity
        End Function

        Public Function AddPoint(ByVal Point As Object) As AcadPoint
            Return Append(New AcadPoint With {.Coordinates = ToPoint(Point)})
        End Function

        Public Function AddLine(ByVal StartPoint As Object, ByVal EndPoint As Object) As AcadLine
            Return Append(New AcadLine With {.StartPoint = ToPoint(StartPoint), .EndPoint = ToPoint(EndPoint)})
        End Function

        ''' <summary>
        ''' VerticesList holds x, y for each vertex.
        ''' </summary>
        Public Function AddLightWeightPolyline(ByVal VerticesList As Object) As AcadLWPolyline
            Dim source As Array = CType(VerticesList, Array)
            Dim coordinates(source.Length - 1) As Double
            For i As Integer = 0 To source.Length - 1
                coordinates(i) = CDbl(source.GetValue(i))
            Next
            Return Append(New AcadLWPolyline With {.Coordinates = coordinates})
        End Function

        Public Function AddText(ByVal TextString As String, ByVal InsertionPoint As Object, ByVal Height As Double) As AcadText
            Return Append(New AcadText With {.TextString = TextString, .InsertionPoint = ToPoint(InsertionPoint), .Height = Height})
        End Function

        Public Function AddDimAligned(ByVal ExtLine1Point As Object, ByVal ExtLine2Point As Object, ByVal TextPosition As Object) As AcadDimAligned
            Return Append(New AcadDimAligned(ToPoint(ExtLine1Point), ToPoint(ExtLine2Point), ToPoint(TextPosition)))
        End Function

        Public Function AddDimAngular(ByVal AngleVertex As Object, ByVal FirstEndPoint As Object, ByVal SecondEndPoint As Object, ByVal TextPoint As Object) As AcadDimAngular
            Return Append(New AcadDimAngular(ToPoint(AngleVertex), ToPoint(FirstEndPoint), ToPoint(SecondEndPoint), ToPoint(TextPoint)))
        End Function

        ''' <summary>
        ''' One region for each closed polyline in ObjectList; returned as an array.
        ''' </summary>
        Public Function AddRegion(ByVal ObjectList As Object) As Object
            Dim regions As New List(Of AcadRegion)
            ' AutoCAD builds regions from any closed loops of lines, arcs, circles, splines or
            ' polylines. Here every item must be a lightweight polyline, so any other entity fails
            ' the cast. Each polyline gives its own region.
            For Each curve As AcadLWPolyline In CType(ObjectList, IEnumerable)
                If Not curve.Closed Then Throw New COMException("The curve is not closed.", &H80020009)
                regions.Add(Append(New AcadRegion With {.Outline = CType(curve.Coordinates.Clone(), Double())}))
            Next
            Return regions.ToArray()
        End Function

        Public Function AddExtrudedSolid(ByVal Profile As AcadRegion, ByVal Height As Double, ByVal TaperAngle As Double) As Acad3DSolid
            ' TaperAngle is ignored, and no solid geometry is built, only a Volume of area times
            ' height. In AutoCAD a non-zero taper narrows the extrusion and so gives a smaller
            ' volume.
            Return Append(New Acad3DSolid With {.Volume = Profile.Area * Height})
        End Function

        ''' <summary>
        ''' Inserts a reference to a defined block, with an attribute reference holding each attribute
        ''' definition's default; an unknown block name raises an error.
        ''' </summary>
        Public Function InsertBlock(ByVal InsertionPoint As Object, ByVal Name As String, ByVal Xscale As Double, ByVal Yscale As Double, ByVal ZScale As Double, ByVal Rotation As Double) As AcadBlockReference
            Dim block As AcadBlock = _doc.Blocks.Find(Name)
            If block Is Nothing Then Throw New COMException("Block " & Name & " not found.", &H80020009)
            Dim attributes As AcadAttributeReference() = block.OfType(Of AcadAttribute)().Select(Function(a) New AcadAttributeReference With {.TagString = a.TagString, .TextString = a.TextString, .Height = a.Height}).ToArray()
            ' Xscale, Yscale, ZScale and Rotation are ignored, and the reference keeps only its
            ' name, point and attributes. AutoCAD applies them to the inserted block.
            Return Append(New AcadBlockReference With {.Name = block.Name, .InsertionPoint = ToPoint(InsertionPoint), .Attributes = attributes})
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.ToArray().GetEnumerator()
        End Function
    End Class

    Public Class AcadBlocks
        Private ReadOnly _doc As AcadDocument
        Private ReadOnly _items As New List(Of AcadBlock)

        Friend Sub New(ByVal doc As AcadDocument)
            _doc = doc
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Function Item(ByVal Index As Integer) As AcadBlock
            Return _items(Index)
        End Function

        ''' <summary>
        ''' Returns the block of that name, defining it at the origin if missing.
        ''' </summary>
        Public Function Add(ByVal InsertionPoint As Object, ByVal Name As String) As AcadBlock
            Dim block As AcadBlock = Find(Name)
            If block Is Nothing Then
                block = New AcadBlock(_doc, Name, ToPoint(InsertionPoint))
                _items.Add(block)
            End If
            Return block
        End Function

        Friend Function Find(ByVal name As String) As AcadBlock
            Return _items.FirstOrDefault(Function(b) String.Equals(b.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    ''' <summary>
    ''' A block definition; enumerating it gives its entities, such as attribute definitions.
    ''' </summary>
    Public Class AcadBlock
        Implements IEnumerable

        Private ReadOnly _doc As AcadDocument
        Private ReadOnly _items As New List(Of AcadEntity)

        Friend Sub New(ByVal doc As AcadDocument, ByVal name As String, ByVal origin As Double())
            _doc = doc
            Me.Name = name
            Me.Origin = origin
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Origin As Double()

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Function Item(ByVal Index As Integer) As AcadEntity
            Return _items(Index)
        End Function

        Public Function AddAttribute(ByVal Height As Double, ByVal Mode As AcAttributeMode, ByVal Prompt As String, ByVal InsertionPoint As Object, ByVal Tag As String, ByVal Value As String) As AcadAttribute
            Dim attribute As New AcadAttribute With {.Height = Height, .Mode = Mode, .PromptString = Prompt, .InsertionPoint = ToPoint(InsertionPoint), .TagString = Tag, .TextString = Value}
            attribute.Attach(_doc, _items)
            Return attribute
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.ToArray().GetEnumerator()
        End Function
    End Class

#End Region

#Region "Entities"

    ''' <summary>
    ''' A drawing object. New entities lie on layer "0" with ByLayer colour and lineweight.
    ''' </summary>
    Public MustInherit Class AcadEntity
        Private _doc As AcadDocument
        Private _owner As List(Of AcadEntity)
        Private _layer As String = "0"

        Friend Sub Attach(ByVal doc As AcadDocument, ByVal owner As List(Of AcadEntity))
            _doc = doc
            _owner = owner
            owner.Add(Me)
            ObjectID = NewObjectId()
        End Sub

        Public MustOverride ReadOnly Property ObjectName As String
        Public Property ObjectID As Long
        Public Property TrueColor As New AcadAcCmColor()
        Public Property Lineweight As ACAD_LWEIGHT = ACAD_LWEIGHT.acLnWtByLayer

        ''' <summary>
        ''' Only a layer of the drawing can be set.
        ''' </summary>
        Public Property Layer As String
            Get
                Return _layer
            End Get
            Set(ByVal value As String)
                Dim found As AcadLayer = _doc.Layers.Find(value)
                If found Is Nothing Then Throw New COMException("Layer " & value & " not found.", &H80020009)
                _layer = found.Name
            End Set
        End Property

        Public Sub Delete()
            _owner.Remove(Me)
        End Sub

        ''' <summary>
        ''' Redraws the entity; the stand-in draws nothing.
        ''' </summary>
        Public Sub Update()
        End Sub

        ''' <summary>
        ''' The vertices that a polygon selection tests, each x, y.
        ''' </summary>
        Friend Overridable Function Vertices() As List(Of Double())
            Return New List(Of Double())
        End Function

        Friend Overridable ReadOnly Property IsClosed As Boolean
            Get
                Return False
            End Get
        End Property
    End Class

    Public Class AcadPoint
        Inherits AcadEntity

        Public Property Coordinates As Double()

        Public Overrides ReadOnly Property ObjectName As String
            Get
                Return "AcDbPoint"
            End Get
        End Property

        Friend Overrides Function Vertices() As List(Of Double())
            Return New List(Of Double()) From {Coordinates}
        End Function
    End Class

    Public Class AcadLine
        Inherits AcadEntity

        Public Property StartPoint As Double()
        Public Property EndPoint As Double()

        Public Overrides ReadOnly Property ObjectName As String
            Get
                Return "AcDbLine"
            End Get
        End Property

        Friend Overrides Function Vertices() As List(Of Double())
            Return New List(Of Double()) From {StartPoint, EndPoint}
        End Function
    End Class

    ''' <summary>
    ''' Coordinates is the flat list x0, y0, x1, y1, ...
    ''' </summary>
    Public Class AcadLWPolyline
        Inherits AcadEntity

        Public Property Coordinates As Double()
        Public Property Closed As Boolean

        Public Overrides ReadOnly Property ObjectName As String
            Get
                Return "AcDbPolyline"
            End Get
        End Property

        Friend Overrides Function Vertices() As List(Of Double())
            Dim result As New List(Of Double())
            For i As Integer = 0 To Coordinates.Length - 2 Step 2
                result.Add(New Double() {Coordinates(i), Coordinates(i + 1)})
            Next
            Return result
        End Function

        Friend Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return Closed
            End Get
        End Property
    End Class

    Public Class AcadText
        Inherits AcadEntity

        Public Property TextString As String
        Public Property InsertionPoint As Double()
        Public Property Height As Double

        Public Overrides ReadOnly Property ObjectName As String
            Get
                Return "AcDbText"
            End Get
        End Property
    End Class

    Public MustInherit Class AcadDimension
        Inherits AcadEntity

        Public Property TextOverride As String = ""
        Public Property TextHeight As Double
        Public Property ArrowheadSize As Double
        Public Property TextPosition As Double()
    End Class

    Public Class AcadDimAligned
        Inherits AcadDimension

        Friend Sub New(ByVal p1 As Double(), ByVal p2 As Double(), ByVal textPos As Double())
            ExtLine1Point = p1
            ExtLine2Point = p2
            TextPosition = textPos
        End Sub

        Public Property ExtLine1Point As Double()
        Public Property ExtLine2Point As Double()

        Public Overrides ReadOnly Property ObjectName As String
            Get
                Return "AcDbAlignedDimension"
            End Get
        End Property
    End Class

    Public Class AcadDimAngular
        Inherits AcadDimension

        Friend Sub New(ByVal vertex As Double(), ByVal p1 As Double(), ByVal p2 As Double(), ByVal textPos As Double())
            AngleVertex = vertex
            ExtLine1EndPoint = p1
            ExtLine2EndPoint = p2
            TextPosition = textPos
        End Sub

        Public Property AngleVertex As Double()
        Public Property ExtLine1EndPoint As Double()
        Public Property ExtLine2EndPoint As Double()

        Public Overrides ReadOnly Property ObjectName As String
            Get
                Return "AcDb3PointAngularDimension"
            End Get
        End Property
    End Class

    Public Class AcadAttribute
        Inherits AcadEntity

        Public Property Height As Double
        Public Property Mode As AcAttributeMode
        Public Property PromptString As String
        Public Property InsertionPoint As Double()
        Public Property TagString As String
        Public Property TextString As String

        Public Overrides ReadOnly Property ObjectName As String
            Get
                Return "AcDbAttributeDefinition"
            End Get
        End Property
    End Class

    Public Class AcadBlockReference
        Inherits AcadEntity

        Public Property Name As String
        Public Property InsertionPoint As Double()
        Friend Attributes As AcadAttributeReference()

        ''' <summary>
        ''' The attribute references, as an array.
        ''' </summary>
        Public Function GetAttributes() As Object
            Return Attributes
        End Function

        Public Overrides ReadOnly Property ObjectName As String
            Get
                Return "AcDbBlockReference"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The value of one attribute in an inserted block.
    ''' </summary>
    Public Class AcadAttributeReference
        Public Property TagString As String
        Public Property TextString As String
        Public Property Height As Double
    End Class

    ''' <summary>
    ''' A planar area bounded by a closed outline (x, y pairs).
    ''' </summary>
    Public Class AcadRegion
        Inherits AcadEntity

        Friend Outline As Double()

        Public Overrides ReadOnly Property ObjectName As String
            Get
                Return "AcDbRegion"
            End Get
        End Property

        Public ReadOnly Property Area As Double
            Get
                Dim sum As Double = 0
                Dim n As Integer = Outline.Length \ 2
                For i As Integer = 0 To n - 1
                    Dim j As Integer = (i + 1) Mod n
                    sum += Outline(2 * i) * Outline(2 * j + 1) - Outline(2 * j) * Outline(2 * i + 1)
                Next
                Return Math.Abs(sum) / 2
            End Get
        End Property
    End Class

    Public Class Acad3DSolid
        Inherits AcadEntity

        Public Property Volume As Double

        Public Overrides ReadOnly Property ObjectName As String
            Get
                Return "AcDb3dSolid"
            End Get
        End Property
    End Class

#End Region

    ''' <summary>
    ''' The user's input in the drawing. Points the user picks are taken from Picks (x, y, z each),
    ''' and objects picked on screen from ScreenSelections.
    ''' </summary>
    Public Class AcadUtility
        Public ReadOnly Property Picks As New Queue(Of Double())
        Public ReadOnly Property ScreenSelections As New Queue(Of AcadEntity())

        ''' <summary>
        ''' With no pick left the user has cancelled: DISP_E_EXCEPTION is raised, as AutoCAD does.
        ''' </summary>
        Public Function GetPoint(Optional ByVal Point As Object = Nothing, Optional ByVal Prompt As Object = Nothing) As Object
            If Picks.Count = 0 Then Throw New COMException("The point pick was cancelled.", &H80020009)
            Return ToPoint(Picks.Dequeue())
        End Function
    End Class

End Namespace
