' Stand-in for AutoCAD Map 3D's object data API (Autodesk.Gis.Map, ManagedMapApi): the active
' project's object data tables with their field definitions, and the records attached to objects.

Namespace Autodesk.Gis.Map

    Public NotInheritable Class HostMapApplicationServices
        Public Shared ReadOnly Property Application As New MapApplication()
    End Class

    Public Class MapApplication
        Public ReadOnly Property ActiveProject As New ProjectModel()
    End Class

    Public Class ProjectModel
        Public ReadOnly Property ODTables As New ObjectData.Tables()
    End Class

End Namespace

Namespace Autodesk.Gis.Map.ObjectData

    ''' <summary>
    ''' The project's object data tables by name.
    ''' </summary>
    Public Class Tables
        Private ReadOnly _tables As New List(Of Table)

        Public Function GetTableNames() As StringCollection
            Dim names As New StringCollection()
            For Each t As Table In _tables
                names.Add(t.Name)
            Next
            Return names
        End Function

        ''' <summary>
        ''' Nothing when no table has that name.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal name As String) As Table
            Get
                Return _tables.FirstOrDefault(Function(t) t.Name = name)
            End Get
        End Property

        ''' <summary>
        ''' Defines a table with one field of each name.
        ''' </summary>
        Public Function Add(ByVal name As String, ByVal ParamArray fieldNames As String()) As Table
            Dim t As New Table(name, fieldNames)
            _tables.Add(t)
            Return t
        End Function

        Public Sub RemoveTable(ByVal name As String)
            _tables.RemoveAll(Function(t) t.Name = name)
        End Sub
    End Class

    Public Class FieldDefinition
        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
    End Class

    Public Class FieldDefinitions
        Private ReadOnly _items As New List(Of FieldDefinition)

        Friend Sub New(ByVal names As String())
            For Each name As String In names
                _items.Add(New FieldDefinition(name))
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As FieldDefinition
            Get
                Return _items(index)
            End Get
        End Property

        ''' <summary>
        ''' -1 when no field has that name.
        ''' </summary>
        Public Function GetColumnIndex(ByVal name As String) As Integer
            Return _items.FindIndex(Function(f) f.Name = name)
        End Function
    End Class

    ''' <summary>
    ''' A table; each added record is attached to one object.
    ''' </summary>
    Public Class Table
        Private ReadOnly _records As New List(Of KeyValuePair(Of ObjectId, Record))

        Friend Sub New(ByVal name As String, ByVal fieldNames As String())
            Me.Name = name
            FieldDefinitions = New FieldDefinitions(fieldNames)
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property FieldDefinitions As FieldDefinitions

        ''' <summary>
        ''' Gives the record one empty value per field.
        ''' </summary>
        Public Sub InitRecord(ByVal record As Record)
            record.Values.Clear()
            For i As Integer = 0 To FieldDefinitions.Count - 1
                record.Values.Add(New Utilities.MapValue())
            Next
        End Sub

        ''' <summary>
        ''' A record not initialised for this table is refused.
        ''' </summary>
        Public Sub AddRecord(ByVal record As Record, ByVal id As ObjectId)
            If record.Values.Count <> FieldDefinitions.Count Then Throw New Autodesk.AutoCAD.Runtime.Exception("eInvalidInput")
            _records.Add(New KeyValuePair(Of ObjectId, Record)(id, record))
        End Sub

        Public Function GetRecords(ByVal id As ObjectId) As Record()
            Return _records.Where(Function(r) r.Key.Equals(id)).Select(Function(r) r.Value).ToArray()
        End Function
    End Class

    Public Class Record
        Friend ReadOnly Values As New List(Of Utilities.MapValue)

        Public Shared Function Create() As Record
            Return New Record()
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Values.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Utilities.MapValue
            Get
                Return Values(index)
            End Get
        End Property
    End Class

End Namespace

Namespace Autodesk.Gis.Map.Utilities

    Public Class MapValue
        Public Property DoubleValue As Double

        Public Function Assign(ByVal value As Double) As MapValue
            DoubleValue = value
            Return Me
        End Function
    End Class

End Namespace
