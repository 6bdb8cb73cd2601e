''' <summary>
''' Shows a dialog where the user picks an ordered list of base layers and an optional range of
''' years, then hands both back as strings. The caller runs SetValues before showing the form.
''' SetValues fills the available list, moves the already selected layers out of it, fills the year
''' boxes and then applies the incoming date filter. After OK, the caller reads GetDateFilter and
''' GetSelectedLayerNames. Checking the use-default box disables every layer control and makes
''' GetSelectedLayerNames return an empty string. Layers can also be typed in by hand, and names are
''' compared across both lists ignoring case.
''' </summary>
Public Class ConfigureBaselayers

    Public StarDateTime As DateTime
    Public PreviousStartDateTime As DateTime
    Public PreviousEndDateTime As DateTime
    ''' <summary>
    ''' Keeps the original order of the sources after the available list has changed, so
    ''' btnRemove_Click can put a removed layer back in its earlier relative place.
    ''' </summary>
    Private listOfLayerSources As List(Of String)
    ''' <summary>
    ''' The first year in both year combo boxes and the default start year; the boxes run from it up
    ''' to the current year inclusive.
    ''' </summary>
    Private FROM_YEAR As Integer = 1998

    Public Sub New()

        MyBase.New()
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Each populate step appends without clearing, so this is meant to run once. The order
    ''' matters: selected layers are added after the sources so they can be taken out of the
    ''' available list, and the year boxes are filled before the date filter picks items in them.
    ''' </summary>
    Public Sub SetValues(datefilter As String, ByVal p_ListOfLayerSources As List(Of String), ByVal p_ListOfSelectedLayers As List(Of String))

        ' Nothing is replaced by an empty list so that btnRemove_Click can loop over it.
        listOfLayerSources = If(p_ListOfLayerSources, New List(Of String))

        populateLayerSources(p_ListOfLayerSources)
        populateLayerSelected(p_ListOfSelectedLayers)
        populateSelectYears()
        ParseDateFilterForUI(datefilter)
        ' With nothing left to choose from and nothing selected, the default layers are forced on
        ' and the user cannot turn them off.
        If lstAvailable.Items.Count = 0 AndAlso lstSelected.Items.Count = 0 Then
            chkUseDefault.Checked = True
            chkUseDefault.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' A range such as 2005 to 2010 gives "2005-2010", and all dates gives an empty string with
    ''' Result True. A reversed range such as 2010 to 2005 also gives an empty string but with
    ''' Result False, so callers must check Result to tell it apart from all dates.
    ''' </summary>
    Public Function GetDateFilter(ByRef Result As Boolean) As String

        If chkAllDates.Checked = True Then
            Result = True
            Return String.Empty
        Else
            Dim fromYear As Integer = Integer.Parse(cmbFromYear.SelectedItem.ToString)
            Dim toYear As Integer = Integer.Parse(cmbToYear.SelectedItem.ToString)

            If fromYear <= toYear Then
                Result = True
                Return String.Concat(fromYear.ToString, "-", toYear.ToString)
            Else
                Result = False
                Return String.Empty
            End If
        End If
    End Function

    ''' <summary>
    ''' Joins the selected layers in their displayed order, then cuts the trailing comma: A, B, C
    ''' gives "A,B,C". An empty string means either default layers or nothing selected.
    ''' </summary>
    Public Function GetSelectedLayerNames() As String
        If chkUseDefault.Checked = True Then
            Return String.Empty
        Else
            Dim sb As New Text.StringBuilder
            Dim itemObj As Object
            For Each itemObj In Me.lstSelected.Items
                sb.Append(itemObj.ToString & ",")
            Next
            If sb.ToString <> String.Empty Then
                Dim result As String = sb.ToString
                Return result.Remove(result.Length - 1, 1)
            Else
                Return String.Empty
            End If
        End If
    End Function

    ''' <summary>
    ''' Also called directly after Checked is set in code, so the enabled state of the year boxes
    ''' follows that value.
    ''' </summary>
    Private Sub chkAllDates_Click(sender As Object, e As EventArgs) Handles chkAllDates.Click
        If chkAllDates.Checked Then
            cmbFromYear.Enabled = False
            cmbToYear.Enabled = False
        Else
            cmbFromYear.Enabled = True
            cmbToYear.Enabled = True
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Close()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' Years are added as strings so SelectValueToComboboxItem can match them by text. By default
    ''' the full span is selected.
    ''' </summary>
    Private Sub populateSelectYears()
        For i As Integer = FROM_YEAR To DateTime.Now.Year
            cmbFromYear.Items.Add(i.ToString)
            cmbToYear.Items.Add(i.ToString)
        Next

        SelectValueToComboboxItem(Me.cmbFromYear, FROM_YEAR)
        Me.SelectValueToComboboxItem(Me.cmbToYear, DateTime.Now.Year)
    End Sub

    ''' <summary>
    ''' Picks the item whose text equals the value. If nothing matches, index stays 0 and the first
    ''' year is chosen, e.g. 1990 selects the first year listed. Any exception also falls back to
    ''' the first item.
    ''' </summary>
    Private Sub SelectValueToComboboxItem(p_ComboBox As ComboBox, p_Value As Integer)
        Try
            Dim index As Integer = 0
            Dim counter As Integer = 0
            For Each item In p_ComboBox.Items
                Dim itemString As String = CType(item, String)
                If itemString.Equals(p_Value.ToString) Then
                    index = counter
                    Exit For
                End If
                counter += 1
            Next
            p_ComboBox.SelectedIndex = index
        Catch ex As Exception
            p_ComboBox.SelectedIndex = 0
        End Try

    End Sub

    Private Sub populateLayerSources(ByVal p_LayerSources As List(Of String))
        If p_LayerSources IsNot Nothing Then
            For Each layerSource As String In p_LayerSources
                Me.lstAvailable.Items.Add(layerSource)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Removes every available item matching the name ignoring case. It walks backwards so RemoveAt
    ''' does not shift items not yet checked.
    ''' </summary>
    Private Sub RemoveFoundedOption(ByVal p_Search As String)
        For i As Integer = Me.lstAvailable.Items.Count - 1 To 0 Step -1
            If Me.lstAvailable.Items(i).ToString.ToLower.Equals(p_Search.ToLower()) Then
                Me.lstAvailable.Items.RemoveAt(i)
            End If

        Next
    End Sub

    ''' <summary>
    ''' A layer that is both a source and selected ends up only in the selected list. When nothing
    ''' is selected, default layers are switched on and the layer controls disabled.
    ''' </summary>
    Private Sub populateLayerSelected(ByVal p_LayerSources As List(Of String))
        Dim isEmpty As Boolean = True
        If p_LayerSources IsNot Nothing Then
            For Each layerSource As String In p_LayerSources
                Me.lstSelected.Items.Add(layerSource)
                isEmpty = False
                RemoveFoundedOption(layerSource)
            Next
        End If

        If isEmpty Then
            chkUseDefault.Checked = True
            ChangeEnableDefaultLayers(False)
            btnOK.Enabled = True
        End If
    End Sub

    Private Function GetLayerSourceName() As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' Takes Nothing or empty as all dates, and "2003-2008" as 2003 to 2008. A single year such as
    ''' "2008" runs from FROM_YEAR through that year.
    ''' </summary>
    Private Sub ParseDateFilterForUI(p_DateFilter As String)
        If p_DateFilter Is Nothing Or p_DateFilter = String.Empty Then
            chkAllDates.Checked = True
            chkAllDates_Click(chkAllDates, New System.EventArgs)
        Else
            If p_DateFilter.IndexOf("-") <> -1 Then
                chkAllDates.Checked = False
                chkAllDates_Click(chkAllDates, New System.EventArgs)
                SelectValueToComboboxItem(Me.cmbFromYear, Integer.Parse(p_DateFilter.Split(CType("-", Char()))(0)))
                SelectValueToComboboxItem(Me.cmbToYear, Integer.Parse(p_DateFilter.Split(CType("-", Char()))(1)))
            Else
                chkAllDates.Checked = False
                chkAllDates_Click(chkAllDates, New System.EventArgs)
                SelectValueToComboboxItem(Me.cmbFromYear, FROM_YEAR)
                SelectValueToComboboxItem(Me.cmbToYear, Integer.Parse(p_DateFilter))
            End If
        End If
    End Sub

    ''' <summary>
    ''' A typed name already in the selected list is not added again; the text is cleared and Add
    ''' disabled instead.
    ''' </summary>
    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        If IsLayerAlreadyInSelectedList(txtBaseLayerByUser.Text.Trim) Then
            btnAdd.Enabled = False
            txtBaseLayerByUser.Text = String.Empty
        Else
            AddLayerToSelectedList()
        End If
    End Sub

    ''' <summary>
    ''' A layer that came from the original sources goes back into the available list. A layer the
    ''' user typed is put back in the text box, fully selected, so it can be edited or added again.
    ''' </summary>
    Private Sub btnRemove_Click(sender As Object, e As EventArgs) Handles btnRemove.Click
        If lstSelected.SelectedIndex <> -1 Then
            Dim index As Integer = 0
            Dim found As Boolean = False
            For Each stringValue In listOfLayerSources
                If lstSelected.SelectedItem.ToString.Equals(stringValue, StringComparison.CurrentCultureIgnoreCase) Then
                    lstAvailable.Items.Insert(index, stringValue)
                    found = True
                    Exit For
                End If
                ' The insert position counts only earlier sources still in the available list.
                ' E.g. sources A, B, C with only A available puts a removed B at index 1, after A.
                If lstAvailable.Items.Contains(stringValue) Then index += 1
            Next

            If Not found Then
                txtBaseLayerByUser.Text = lstSelected.SelectedItem.ToString
                txtBaseLayerByUser.SelectionStart = 0
                txtBaseLayerByUser.SelectionLength = txtBaseLayerByUser.Text.Length
                txtBaseLayerByUser.Focus()
                btnAdd.Enabled = True
            End If

            ' Removes by text, so the first item with that text is the one taken out.
            lstSelected.Items.Remove(lstSelected.SelectedItem.ToString)
            ' Emptying the selection falls back to the default layers.
            If lstSelected.Items.Count = 0 Then
                chkUseDefault.Checked = True
                ChangeEnableDefaultLayers(False)
                btnOK.Enabled = True
            End If

        End If
    End Sub

    ''' <summary>
    ''' Unchecking enables the layer controls but leaves Add and Remove off until a highlight or
    ''' typed text turns them on. OK stays off while nothing is selected, so custom mode cannot be
    ''' confirmed empty.
    ''' </summary>
    Private Sub chkUseDefault_Checked(sender As Object, e As EventArgs) Handles chkUseDefault.CheckedChanged
        If chkUseDefault.Checked Then
            ChangeEnableDefaultLayers(False)
            btnOK.Enabled = True
        Else
            ChangeEnableDefaultLayers(True)
            If lstSelected.Items.Count = 0 Then
                btnOK.Enabled = False
            End If
            btnAdd.Enabled = False
            btnRemove.Enabled = False
        End If
    End Sub

    Private Sub ChangeEnableDefaultLayers(ByVal p_EnableValue As Boolean)
        btnAdd.Enabled = p_EnableValue
        btnRemove.Enabled = p_EnableValue
        lstAvailable.Enabled = p_EnableValue
        lstSelected.Enabled = p_EnableValue
        btnDown.Enabled = p_EnableValue
        btnUp.Enabled = p_EnableValue
        txtBaseLayerByUser.Enabled = p_EnableValue
    End Sub

    ''' <summary>
    ''' Moves the selected item one place up and keeps it selected. Remove by text takes out the
    ''' first match, which is this item when names in the list are unique.
    ''' </summary>
    Private Sub btnUp_Click(sender As System.Object, e As System.EventArgs) Handles btnUp.Click
        If lstSelected.SelectedIndex <> -1 Then
            Dim labelName As String = Me.lstSelected.SelectedItem.ToString()
            Dim index As Integer = Me.lstSelected.SelectedIndex

            If index > 0 Then

                Me.lstSelected.Items.Remove(labelName)
                Me.lstSelected.Items.Insert(index - 1, labelName)
                Me.lstSelected.SelectedIndex = index - 1
            End If

        End If
    End Sub

    ''' <summary>
    ''' Mirrors btnUp_Click, moving the item one place down unless it is already last.
    ''' </summary>
    Private Sub btnDown_Click(sender As System.Object, e As System.EventArgs) Handles btnDown.Click
        If lstSelected.SelectedIndex <> -1 Then
            Dim labelName As String = Me.lstSelected.SelectedItem.ToString()
            Dim index As Integer = Me.lstSelected.SelectedIndex

            If index < (Me.lstSelected.Items.Count - 1) Then

                Me.lstSelected.Items.Remove(labelName)
                Me.lstSelected.Items.Insert(index + 1, labelName)
                Me.lstSelected.SelectedIndex = index + 1
            End If

        End If
    End Sub

    ''' <summary>
    ''' Add is enabled when an available item is highlighted or the text box holds text.
    ''' </summary>
    Private Sub lstAvailable_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstAvailable.SelectedIndexChanged
        If lstAvailable.SelectedItems.Count = 0 AndAlso String.IsNullOrEmpty(txtBaseLayerByUser.Text) Then
            btnAdd.Enabled = False
        Else
            btnAdd.Enabled = True
        End If
    End Sub

    Private Sub lstSelected_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstSelected.SelectedIndexChanged
        If lstSelected.SelectedItems.Count = 0 Then
            btnRemove.Enabled = False
        Else
            btnRemove.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Add is enabled only for non-empty text not already selected, ignoring case. Enter adds it
    ''' just as the Add button would.
    ''' </summary>
    Private Sub txtBaseLayerByUser_KeyUp(sender As Object, e As KeyEventArgs) Handles txtBaseLayerByUser.KeyUp
        If String.IsNullOrEmpty(txtBaseLayerByUser.Text) Then
            btnAdd.Enabled = False
        Else
            If Me.IsLayerAlreadyInSelectedList(txtBaseLayerByUser.Text.Trim) Then
                btnAdd.Enabled = False
            Else
                btnAdd.Enabled = True
            End If
        End If

        If e.KeyCode = Keys.Enter AndAlso Not String.IsNullOrEmpty(txtBaseLayerByUser.Text) Then
            If Not Me.IsLayerAlreadyInSelectedList(txtBaseLayerByUser.Text.Trim) Then
                Me.AddLayerToSelectedList()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears the available highlight so that AddLayerToSelectedList uses the typed text instead of
    ''' a highlighted item.
    ''' </summary>
    Private Sub txtBaseLayerByUser_Enter(sender As Object, e As EventArgs) Handles txtBaseLayerByUser.Enter
        If lstAvailable.SelectedIndex <> -1 Then
            lstAvailable.SelectedIndex = -1
        End If
    End Sub

    ''' <summary>
    ''' A highlighted available item wins over typed text, and matching text is cleared. Otherwise
    ''' the trimmed text is added as typed, and any available item matching it ignoring case is
    ''' removed so a layer never sits in both lists.
    ''' </summary>
    Private Sub AddLayerToSelectedList()

        If lstAvailable.SelectedIndex <> -1 Then
            lstSelected.Items.Add(lstAvailable.SelectedItem.ToString)
            If lstAvailable.SelectedItem.ToString.Equals(txtBaseLayerByUser.Text.Trim, StringComparison.CurrentCultureIgnoreCase) Then
                txtBaseLayerByUser.Text = String.Empty
            End If
            lstAvailable.Items.RemoveAt(lstAvailable.SelectedIndex)
        ElseIf Not String.IsNullOrEmpty(txtBaseLayerByUser.Text) Then
            Dim layerNameToAdd As String
            Dim result As String = Nothing
            layerNameToAdd = txtBaseLayerByUser.Text.Trim

            For Each itemObj In lstAvailable.Items
                Dim item As String = CType(itemObj, String)
                If item.Equals(layerNameToAdd, StringComparison.CurrentCultureIgnoreCase) Then
                    result = item
                    Exit For
                End If
            Next

            If result IsNot Nothing Then
                lstAvailable.Items.Remove(result)
            End If

            lstSelected.Items.Add(layerNameToAdd)
            txtBaseLayerByUser.Text = String.Empty
            btnAdd.Enabled = False
        End If


        ' Adding at least one layer makes the dialog confirmable again.
        If lstSelected.Items.Count > 0 Then
            btnOK.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Checks membership in the selected list ignoring case. A null or empty name gives False.
    ''' </summary>
    Private Function IsLayerAlreadyInSelectedList(layerName As String) As Boolean

        Dim result As Boolean = False
        If Not String.IsNullOrEmpty(layerName) Then

            For Each itemObj In lstSelected.Items
                Dim item As String = CType(itemObj, String)
                If item.Equals(layerName, StringComparison.CurrentCultureIgnoreCase) Then
                    result = True
                    Exit For
                End If
            Next
        End If


        Return result
    End Function

End Class
