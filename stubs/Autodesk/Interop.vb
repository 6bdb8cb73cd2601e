' Stand-in for AutoCAD's ActiveX interop (Autodesk.AutoCAD.Interop): the application behind the
' ProgIds "AutoCAD.Application.18.2" (AutoCAD 2012) and "AutoCAD.Application.19.1" (AutoCAD 2014),
' its documents with their system variables and events, and selection sets. Every application
' object shares one session, as every COM client of one running AutoCAD does.

Namespace Autodesk.AutoCAD.Interop

    ''' <summary>
    ''' The one running session: its documents and the managed document manager over them.
    ''' </summary>
    Friend Module AcadSession
        Friend ReadOnly Documents As New AcadDocuments()
        Friend ReadOnly Manager As New ApplicationServices.DocumentCollection()
        Friend NextObjectId As Long = 1

        Friend Function NewObjectId() As Long
            NextObjectId += 1
            Return NextObjectId
        End Function

        ''' <summary>
        ''' Copies a point given as an array of two or three numbers into a new Double(2).
        ''' </summary>
        Friend Function ToPoint(ByVal value As Object) As Double()
            Dim source As Array = CType(value, Array)
            Dim p(2) As Double
            For i As Integer = 0 To Math.Min(2, source.Length - 1)
                p(i) = CDbl(source.GetValue(i))
            Next
            Return p
        End Function
    End Module

    ''' <summary>
    ''' AutoCAD 2012's application object. Creating one attaches to the running session.
    ''' </summary>
    <ComVisible(True), ProgId("AutoCAD.Application.18.2")>
    Public Class AcadApplication

        Public ReadOnly Property Documents As AcadDocuments
            Get
                Return AcadSession.Documents
            End Get
        End Property

        ''' <summary>
        ''' Raises DISP_E_EXCEPTION when no drawing is open, as AutoCAD does.
        ''' </summary>
        Public ReadOnly Property ActiveDocument As AcadDocument
            Get
                If AcadSession.Documents.Active Is Nothing Then Throw New COMException("No document is active.", &H80020009)
                Return AcadSession.Documents.Active
            End Get
        End Property

        ''' <summary>
        ''' Centres the active drawing's view on the point; Magnify is the new view height.
        ''' </summary>
        Public Sub ZoomCenter(ByVal Center As Object, ByVal Magnify As Double)
            Dim doc As AcadDocument = ActiveDocument
            doc.SetVariable("VIEWCTR", ToPoint(Center))
            doc.SetVariable("VIEWSIZE", Magnify)
        End Sub

    End Class

    ''' <summary>
    ''' AutoCAD 2014's application object: the same session under the newer ProgId.
    ''' </summary>
    <ComVisible(True), ProgId("AutoCAD.Application.19.1")>
    Public Class AcadApplication2014
        Inherits AcadApplication
    End Class

    ''' <summary>
    ''' The open drawings. Adding one opens and activates it.
    ''' </summary>
    Public Class AcadDocuments
        Implements IEnumerable

        Private ReadOnly _items As New List(Of AcadDocument)
        Friend Active As AcadDocument

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As AcadDocument
            Get
                Return _items(index)
            End Get
        End Property

        Public Function Add(Optional ByVal Name As String = Nothing) As AcadDocument
            Dim doc As New AcadDocument(If(Name, "Drawing" & (_items.Count + 1) & ".dwg"))
            _items.Add(doc)
            doc.Activate()
            Return doc
        End Function

        Friend Sub Remove(ByVal doc As AcadDocument)
            _items.Remove(doc)
            If Active Is doc Then Active = Nothing
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.ToArray().GetEnumerator()
        End Function

    End Class

    ''' <summary>
    ''' One drawing: its system variables, model space, layers, blocks, selection sets and user input.
    ''' </summary>
    Public Class AcadDocument

        Public Event BeginDocClose(ByRef Cancel As Boolean)
        Public Event EndCommand(ByVal CommandName As String)

        Private ReadOnly _variables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Friend ReadOnly Managed As ApplicationServices.Document

        Friend Sub New(ByVal name As String)
            Me.Name = name
            ModelSpace = New Common.AcadModelSpace(Me)
            Layers = New Common.AcadLayers(Me)
            Blocks = New Common.AcadBlocks(Me)
            SelectionSets = New AcadSelectionSets(Me)
            Utility = New Common.AcadUtility()
            Managed = New ApplicationServices.Document(Me)
            _variables("VIEWCTR") = New Double() {0, 0, 0}
            _variables("VIEWSIZE") = 100.0
            _variables("PDMODE") = 0
            _variables("PDSIZE") = 0.0
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property ModelSpace As Common.AcadModelSpace
        Public ReadOnly Property Layers As Common.AcadLayers
        Public ReadOnly Property Blocks As Common.AcadBlocks
        Public ReadOnly Property SelectionSets As AcadSelectionSets
        Public ReadOnly Property Utility As Common.AcadUtility

        Public ReadOnly Property Application As AcadApplication
            Get
                Return New AcadApplication()
            End Get
        End Property

        ''' <summary>
        ''' Arrays come back as copies. An unknown name raises an error.
        ''' </summary>
        Public Function GetVariable(ByVal Name As String) As Object
            If Not _variables.ContainsKey(Name) Then Throw New COMException("Unknown system variable " & Name & ".", &H80020009)
            Dim value As Object = _variables(Name)
            If TypeOf value Is Array Then Return CType(value, Array).Clone()
            Return value
        End Function

        Public Sub SetVariable(ByVal Name As String, ByVal Value As Object)
            If TypeOf Value Is Array Then Value = ToPoint(Value)
            _variables(Name) = Value
        End Sub

        ''' <summary>
        ''' Makes this the active drawing and raises the manager's DocumentActivated.
        ''' </summary>
        Public Sub Activate()
            AcadSession.Documents.Active = Me
            AcadSession.Manager.OnActivated(Me)
        End Sub

        ''' <summary>
        ''' Raises BeginDocClose; unless it is cancelled, closes the drawing, raises DocumentDestroyed
        ''' and activates the first remaining drawing.
        ''' </summary>
        Public Sub Close()
            Dim cancel As Boolean = False
            RaiseEvent BeginDocClose(cancel)
            If cancel Then Exit Sub
            AcadSession.Documents.Remove(Me)
            AcadSession.Manager.OnDestroyed(Me)
            If AcadSession.Documents.Active Is Nothing AndAlso AcadSession.Documents.Count > 0 Then AcadSession.Documents(0).Activate()
        End Sub

        ''' <summary>
        ''' What AutoCAD does when the user's command ends: raises EndCommand with its upper-case name.
        ''' </summary>
        Public Sub HostEndCommand(ByVal commandName As String)
            RaiseEvent EndCommand(commandName.ToUpperInvariant())
        End Sub

    End Class

    Public Class AcadSelectionSets
        Private ReadOnly _doc As AcadDocument
        Private ReadOnly _sets As New List(Of AcadSelectionSet)

        Friend Sub New(ByVal doc As AcadDocument)
            _doc = doc
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _sets.Count
            End Get
        End Property

        ''' <summary>
        ''' A name already in use raises an error, as in AutoCAD.
        ''' </summary>
        Public Function Add(ByVal Name As String) As AcadSelectionSet
            If _sets.Any(Function(s) String.Equals(s.Name, Name, StringComparison.OrdinalIgnoreCase)) Then
                Throw New COMException("Duplicate record name " & Name & ".", &H80020009)
            End If
            Dim ss As New AcadSelectionSet(_doc, Name)
            _sets.Add(ss)
            Return ss
        End Function

        Friend Sub Remove(ByVal ss As AcadSelectionSet)
            _sets.Remove(ss)
        End Sub
    End Class

    ''' <summary>
    ''' A named selection of model space entities.
    ''' </summary>
    Public Class AcadSelectionSet
        Implements IEnumerable

        Private ReadOnly _doc As AcadDocument
        Private ReadOnly _items As New List(Of Common.AcadEntity)

        Friend Sub New(ByVal doc As AcadDocument, ByVal name As String)
            _doc = doc
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Function Item(ByVal Index As Integer) As Common.AcadEntity
            Return _items(Index)
        End Function

        ''' <summary>
        ''' Takes the next set of entities the user picks on screen (Utility.ScreenSelections); none
        ''' left means the user ended the selection with nothing picked.
        ''' </summary>
        Public Sub SelectOnScreen()
            If _doc.Utility.ScreenSelections.Count = 0 Then Exit Sub
            For Each entity As Common.AcadEntity In _doc.Utility.ScreenSelections.Dequeue()
                If Not _items.Contains(entity) Then _items.Add(entity)
            Next
        End Sub

        ''' <summary>
        ''' Crossing polygon: adds every model space entity with a vertex inside the polygon or an
        ''' edge crossing its boundary. PointsList holds x, y, z for each corner.
        ''' </summary>
        Public Sub SelectByPolygon(ByVal Mode As Common.AcSelect, ByVal PointsList As Object)
            Dim flat As Array = CType(PointsList, Array)
            Dim polygon As New List(Of Double())
            For i As Integer = 0 To flat.Length - 3 Step 3
                polygon.Add(New Double() {CDbl(flat.GetValue(i)), CDbl(flat.GetValue(i + 1))})
            Next
            For Each entity As Common.AcadEntity In _doc.ModelSpace
                If Crosses(entity.Vertices(), entity.IsClosed, polygon) AndAlso Not _items.Contains(entity) Then _items.Add(entity)
            Next
        End Sub

        Public Sub Delete()
            _items.Clear()
            _doc.SelectionSets.Remove(Me)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.ToArray().GetEnumerator()
        End Function

        Private Shared Function Crosses(ByVal vertices As List(Of Double()), ByVal closed As Boolean, ByVal polygon As List(Of Double())) As Boolean
            For Each v As Double() In vertices
                If Inside(v, polygon) Then Return True
            Next
            Dim last As Integer = If(closed, vertices.Count, vertices.Count - 1)
            For i As Integer = 0 To last - 1
                Dim a As Double() = vertices(i)
                Dim b As Double() = vertices((i + 1) Mod vertices.Count)
                For j As Integer = 0 To polygon.Count - 1
                    If SegmentsCross(a, b, polygon(j), polygon((j + 1) Mod polygon.Count)) Then Return True
                Next
            Next
            Return False
        End Function

        Private Shared Function Inside(ByVal p As Double(), ByVal polygon As List(Of Double())) As Boolean
            Dim result As Boolean = False
            Dim j As Integer = polygon.Count - 1
            For i As Integer = 0 To polygon.Count - 1
                If (polygon(i)(1) > p(1)) <> (polygon(j)(1) > p(1)) AndAlso
                    p(0) < (polygon(j)(0) - polygon(i)(0)) * (p(1) - polygon(i)(1)) / (polygon(j)(1) - polygon(i)(1)) + polygon(i)(0) Then
                    result = Not result
                End If
                j = i
            Next
            Return result
        End Function

        Private Shared Function SegmentsCross(ByVal a As Double(), ByVal b As Double(), ByVal c As Double(), ByVal d As Double()) As Boolean
            Dim d1 As Double = Side(c, d, a), d2 As Double = Side(c, d, b)
            Dim d3 As Double = Side(a, b, c), d4 As Double = Side(a, b, d)
            Return ((d1 > 0 AndAlso d2 < 0) OrElse (d1 < 0 AndAlso d2 > 0)) AndAlso ((d3 > 0 AndAlso d4 < 0) OrElse (d3 < 0 AndAlso d4 > 0))
        End Function

        Private Shared Function Side(ByVal p As Double(), ByVal q As Double(), ByVal r As Double()) As Double
            Return (q(0) - p(0)) * (r(1) - p(1)) - (q(1) - p(1)) * (r(0) - p(0))
        End Function

    End Class

End Namespace
