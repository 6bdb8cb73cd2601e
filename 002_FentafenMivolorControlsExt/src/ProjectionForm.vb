''' <summary>
''' Dialog that picks a projection from the PROJ init list in the file "epsg" beside this assembly
''' (a "# name" line, then "&lt;code&gt; parameters &lt;&gt;"). The user's most used projections are
''' kept in UserSettings.EPSGMostUsed as codes joined by "|", added and removed through the two
''' lists' context menus. EPSG, EPSGName and EPSGParams hold the choice after OK, and the projection
''' passed in until then.
''' </summary>
Friend Class ProjectionForm

    Private _projections As New List(Of ProjectionEntry)

    Public Property EPSG As Integer
    Public Property EPSGName As String
    Public Property EPSGParams As String

    Public Sub New(ByVal epsg As Integer, ByVal name As String, ByVal params As String)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        Me.EPSG = epsg
        Me.EPSGName = name
        Me.EPSGParams = params

        Dim executablePath As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
        _projections = ReadProjections(IO.Path.Combine(executablePath, "epsg"))

        For Each entry As ProjectionEntry In _projections
            lstAll.Items.Add(entry)
        Next
        For Each code As String In UserSettings.EPSGMostUsed.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim entry As ProjectionEntry = FindProjection(CInt(code))
            If entry IsNot Nothing Then lstMostUsed.Items.Add(entry)
        Next

        ' The projection passed in starts selected, so OK alone keeps it.
        lstAll.SelectedItem = FindProjection(epsg)
    End Sub

    ''' <summary>
    ''' Reads the projections in file order; a definition takes its name from the comment line just
    ''' before it.
    ''' </summary>
    Private Shared Function ReadProjections(ByVal path As String) As List(Of ProjectionEntry)
        Dim result As New List(Of ProjectionEntry)
        Dim name As String = String.Empty
        For Each line As String In IO.File.ReadAllLines(path)
            Dim text As String = line.Trim()
            If text.StartsWith("#") Then
                name = text.Substring(1).Trim()
            ElseIf text.StartsWith("<") Then
                Dim close As Integer = text.IndexOf(">"c)
                Dim code As Integer
                If close > 1 AndAlso Integer.TryParse(text.Substring(1, close - 1), code) Then
                    Dim params As String = text.Substring(close + 1).Trim()
                    If params.EndsWith("<>") Then params = params.Substring(0, params.Length - 2).Trim()
                    result.Add(New ProjectionEntry With {.Code = code, .Name = name, .Params = params})
                End If
                name = String.Empty
            End If
        Next
        Return result
    End Function

    Private Function FindProjection(ByVal code As Integer) As ProjectionEntry
        Return _projections.Find(Function(p) p.Code = code)
    End Function

    Private Sub SaveMostUsed()
        Dim codes As New List(Of String)
        For Each entry As ProjectionEntry In lstMostUsed.Items
            codes.Add(entry.Code.ToString)
        Next
        UserSettings.EPSGMostUsed = String.Join("|", codes.ToArray())
    End Sub

    Private Sub lstAll_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lstAll.SelectedIndexChanged, lstMostUsed.SelectedIndexChanged
        ' One selection at a time: choosing in one list clears the other.
        If DirectCast(sender, ListBox).SelectedItem IsNot Nothing Then
            If sender Is lstAll Then lstMostUsed.ClearSelected() Else lstAll.ClearSelected()
        End If
        btnOK.Enabled = lstAll.SelectedItem IsNot Nothing OrElse lstMostUsed.SelectedItem IsNot Nothing
    End Sub

    Private Sub addToMostUsedToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles addToMostUsedToolStripMenuItem.Click
        If lstAll.SelectedItem IsNot Nothing AndAlso Not lstMostUsed.Items.Contains(lstAll.SelectedItem) Then
            lstMostUsed.Items.Add(lstAll.SelectedItem)
            SaveMostUsed()
        End If
    End Sub

    Private Sub removeFromMostUsedToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles removeFromMostUsedToolStripMenuItem.Click
        If lstMostUsed.SelectedItem IsNot Nothing Then
            lstMostUsed.Items.Remove(lstMostUsed.SelectedItem)
            SaveMostUsed()
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click, lstAll.DoubleClick, lstMostUsed.DoubleClick
        Dim entry As ProjectionEntry = DirectCast(If(lstAll.SelectedItem, lstMostUsed.SelectedItem), ProjectionEntry)
        If entry Is Nothing Then Return
        EPSG = entry.Code
        EPSGName = entry.Name
        EPSGParams = entry.Params
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' One line of the list, shown as "name (EPSG:code)".
    ''' </summary>
    Private Class ProjectionEntry
        Public Code As Integer
        Public Name As String
        Public Params As String

        Public Overrides Function ToString() As String
            Return String.Format("{0} (EPSG:{1})", Name, Code)
        End Function
    End Class

End Class
