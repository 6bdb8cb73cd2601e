' Stand-in for ArcObjects' geodatabase library (ESRI.ArcGIS.Geodatabase): workspaces, feature
' classes with fields, features whose values are stored, cursors, spatial filters by envelope and
' selection sets. A workspace keeps a log of its edits (the editor's calls and each Store).

Namespace ESRI.ArcGIS.Geodatabase

    Public Enum esriFieldType
        esriFieldTypeSmallInteger = 0
        esriFieldTypeInteger = 1
        esriFieldTypeSingle = 2
        esriFieldTypeDouble = 3
        esriFieldTypeString = 4
        esriFieldTypeDate = 5
    End Enum

    Public Enum esriSpatialRelEnum
        esriSpatialRelIntersects = 1
    End Enum

    Public Interface IQueryFilter
    End Interface

    Public Interface ISpatialFilter
        Inherits IQueryFilter
        Property Geometry As IGeometry
        Property SpatialRel As esriSpatialRelEnum
    End Interface

    Public Class SpatialFilter
        Implements ISpatialFilter

        Public Property Geometry As IGeometry Implements ISpatialFilter.Geometry
        Public Property SpatialRel As esriSpatialRelEnum Implements ISpatialFilter.SpatialRel
    End Class

    Public Interface IWorkspace
    End Interface

    Public Class Workspace
        Implements IWorkspace

        Public ReadOnly Property EditLog As New List(Of String)
    End Class

    Public Interface IDataset
        ReadOnly Property Workspace As IWorkspace
    End Interface

    Public Interface IField
        ReadOnly Property Name As String
        ReadOnly Property Type As esriFieldType
    End Interface

    Public Class Field
        Implements IField

        Public Sub New(ByVal name As String, ByVal type As esriFieldType)
            Me.Name = name
            Me.Type = type
        End Sub

        Public ReadOnly Property Name As String Implements IField.Name
        Public ReadOnly Property Type As esriFieldType Implements IField.Type
    End Class

    Public Interface IFields
        ReadOnly Property FieldCount As Integer
        ReadOnly Property Field(ByVal index As Integer) As IField
        Function FindField(ByVal name As String) As Integer
    End Interface

    Public Class Fields
        Implements IFields

        Private ReadOnly _items As New List(Of IField)

        Public Sub AddField(ByVal field As IField)
            _items.Add(field)
        End Sub

        Public ReadOnly Property FieldCount As Integer Implements IFields.FieldCount
            Get
                Return _items.Count
            End Get
        End Property

        Public ReadOnly Property Field(ByVal index As Integer) As IField Implements IFields.Field
            Get
                Return _items(index)
            End Get
        End Property

        ''' <summary>
        ''' The index of the field of that name, ignoring case; -1 if there is none.
        ''' </summary>
        Public Function FindField(ByVal name As String) As Integer Implements IFields.FindField
            Return _items.FindIndex(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Interface IFeature
        ReadOnly Property OID As Integer
        Property Shape As IGeometry
        Property Value(ByVal index As Integer) As Object
        Sub Store()
    End Interface

    ''' <summary>
    ''' A row of a feature class. A value is converted to its field's type when it is set.
    ''' </summary>
    Public Class Feature
        Implements IFeature

        Private ReadOnly _class As FeatureClass
        Private ReadOnly _values As Object()

        Friend Sub New(ByVal featureClass As FeatureClass, ByVal oid As Integer)
            _class = featureClass
            Me.OID = oid
            ReDim _values(featureClass.Fields.FieldCount - 1)
        End Sub

        Public ReadOnly Property OID As Integer Implements IFeature.OID
        Public Property Shape As IGeometry Implements IFeature.Shape

        Public Property Value(ByVal index As Integer) As Object Implements IFeature.Value
            Get
                ' A field never set reads as Nothing here, whereas ArcObjects returns DBNull.Value
                ' for a null field value.
                Return _values(index)
            End Get
            Set(ByVal value As Object)
                ' DBNull.Value, which ArcObjects accepts to set a field to null, makes these VB
                ' conversions raise an InvalidCastException here for numeric and date fields.
                Select Case _class.Fields.Field(index).Type
                    Case esriFieldType.esriFieldTypeSmallInteger : _values(index) = CShort(value)
                    Case esriFieldType.esriFieldTypeInteger : _values(index) = CInt(value)
                    Case esriFieldType.esriFieldTypeSingle : _values(index) = CSng(value)
                    Case esriFieldType.esriFieldTypeDouble : _values(index) = CDbl(value)
                    Case esriFieldType.esriFieldTypeString : _values(index) = CStr(value)
                    Case esriFieldType.esriFieldTypeDate : _values(index) = CDate(value)
                End Select
            End Set
        End Property

        Public Sub Store() Implements IFeature.Store
            ' Store only writes to the edit log here, and Search hands back these same objects, so
            ' set values show without Store; in ArcObjects, Store is what writes a feature's
            ' changes to its table.
            _class.WorkspaceEdits.EditLog.Add("Store " & OID)
        End Sub
    End Class

    Public Interface IFeatureCursor
        Function NextFeature() As IFeature
    End Interface

    Friend Class FeatureCursor
        Implements IFeatureCursor

        Private ReadOnly _features As Queue(Of IFeature)

        Friend Sub New(ByVal features As IEnumerable(Of IFeature))
            _features = New Queue(Of IFeature)(features)
        End Sub

        ''' <summary>
        ''' Nothing after the last feature.
        ''' </summary>
        Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            Return If(_features.Count = 0, Nothing, _features.Dequeue())
        End Function
    End Class

    Public Interface IFeatureClass
        ReadOnly Property Fields As IFields
        Function Search(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor
    End Interface

    Public Class FeatureClass
        Implements IFeatureClass, IDataset

        Private ReadOnly _features As New List(Of Feature)

        Public Sub New(ByVal fields As Fields, ByVal workspace As Workspace)
            Me.Fields = fields
            WorkspaceEdits = workspace
        End Sub

        Public ReadOnly Property Fields As IFields Implements IFeatureClass.Fields
        Friend ReadOnly WorkspaceEdits As Workspace

        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return WorkspaceEdits
            End Get
        End Property

        Public Function CreateFeature() As IFeature
            Dim feature As New Feature(Me, _features.Count + 1)
            _features.Add(feature)
            Return feature
        End Function

        Public Function GetFeature(ByVal oid As Integer) As IFeature
            ' An unknown OID makes First throw an InvalidOperationException here, not the
            ' COMException that ArcObjects raises.
            Return _features.First(Function(f) f.OID = oid)
        End Function

        ''' <summary>
        ''' With a spatial filter, the features whose shape's envelope meets the filter geometry's
        ''' envelope; otherwise every feature.
        ''' </summary>
        Public Function Search(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Search
            ' Recycling is ignored here, so each feature is an object of its own, while an
            ' ArcObjects recycling cursor reuses one object for every row.
            Return New FeatureCursor(Matching(_features, filter))
        End Function

        Friend Shared Function Matching(ByVal features As IEnumerable(Of Feature), ByVal filter As IQueryFilter) As IEnumerable(Of IFeature)
            Dim spatial As ISpatialFilter = TryCast(filter, ISpatialFilter)
            If spatial Is Nothing OrElse spatial.Geometry Is Nothing Then Return features.Cast(Of IFeature)().ToList()
            ' SpatialRel is ignored here. ArcObjects tests the shapes themselves by that relation,
            ' so features whose envelopes meet but whose shapes do not are returned only by this
            ' stub.
            Dim b As Double() = CType(spatial.Geometry, GeometryBase).Bounds()
            Return features.Where(Function(f)
                                      Dim s As Double() = CType(f.Shape, GeometryBase).Bounds()
                                      Return s(0) <= b(2) AndAlso s(2) >= b(0) AndAlso s(1) <= b(3) AndAlso s(3) >= b(1)
                                  End Function).Cast(Of IFeature)().ToList()
        End Function
    End Class

    Public Interface ISelectionSet
        ReadOnly Property Count As Integer
        Sub Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean, ByRef Cursor As IFeatureCursor)
    End Interface

    ''' <summary>
    ''' The selected features of one feature class, by object id.
    ''' </summary>
    Public Class SelectionSet
        Implements ISelectionSet

        Private ReadOnly _class As FeatureClass
        Private ReadOnly _oids As New List(Of Integer)

        Public Sub New(ByVal featureClass As FeatureClass)
            _class = featureClass
        End Sub

        Public Sub Add(ByVal OID As Integer)
            If Not _oids.Contains(OID) Then _oids.Add(OID)
        End Sub

        Public ReadOnly Property Count As Integer Implements ISelectionSet.Count
            Get
                Return _oids.Count
            End Get
        End Property

        Public Sub Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean, ByRef Cursor As IFeatureCursor) Implements ISelectionSet.Search
            Dim selected As IEnumerable(Of Feature) = _oids.Select(Function(oid) CType(_class.GetFeature(oid), Feature))
            Cursor = New FeatureCursor(FeatureClass.Matching(selected, QueryFilter))
        End Sub
    End Class

End Namespace
