''' <summary>
''' Dialog that lists strings in a combo box; callers assign Items, show the form, then read
''' SelectedIndex.
''' </summary>
Friend Class SelectorForm

    Private _items As List(Of String) = New List(Of String)

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    Public Property Items() As List(Of String)
        Get
            Return _items
        End Get
        Set(ByVal value As List(Of String))
            ' The list is kept by reference but copied into the combo box, so later edits to it
            ' appear only after Items is set again.
            _items = value
            ComboBox1.Items.Clear()
            For Each item As String In _items
                ComboBox1.Items.Add(item)
            Next
            If (ComboBox1.Items.Count > 0) Then
                ComboBox1.SelectedIndex = 0
            End If
        End Set
    End Property

    Public ReadOnly Property SelectedIndex() As Integer
        Get
            Return ComboBox1.SelectedIndex
        End Get
    End Property
End Class
