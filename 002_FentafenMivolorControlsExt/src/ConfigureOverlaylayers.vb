' Hosts a dialog where the user picks overlay layers, a year range and a map orientation, then
' reads the choices back. The caller fills the dialog through SetValues, shows it, and on an OK
' result reads GetSelectedLayerNames, GetDateFilter and GetOrientation. Layer names move between
' lstAvailable and lstSelected. The chosen orientation is not kept in a field; it is read from
' which direction button is painted OrangeRed, a highlight that only bt_Click changes.
Imports System.Text
Imports Fentafen.Mivolor.Controls

Public Class ConfigureOverlaylayers
#Region "Private members"
    ''' <summary>
    ''' Captured from bt_e after InitializeComponent, so it holds the designer's button colour;
    ''' bt_Click uses it to clear the highlight.
    ''' </summary>
    Private defaultColor As Color
    ''' <summary>
    ''' Full source list in its original order; btnRemove_Click uses it to put a removed layer back
    ''' near its old position.
    ''' </summary>
    Private listOfLayerSources As List(Of String)
#End Region
#Region "Public members"
    Public StarDateTime As DateTime
    Public PreviousStartDateTime As DateTime
    Public PreviousEndDateTime As DateTime
#End Region
#Region "Constructor and destructor"
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Must follow InitializeComponent, because bt_e does not exist before it.
        defaultColor = bt_e.BackColor
        ' Add any initialization after the InitializeComponent() call.

    End Sub
#End Region

#Region "Public functions"
    ''' <summary>
    ''' The steps run in a fixed order: available layers are listed before the selected ones are
    ''' moved out of that list, and the year combos are filled before the date filter selects items
    ''' in them. Any exception is logged and leaves the dialog partly filled.
    ''' </summary>
    Public Sub SetValues(ByVal orientation As Global.Mivolor.Controls.OrientationType, ByVal datefilter As String, ByVal p_ListOfLayerSources As List(Of String), ByVal p_ListOfSelectedLayers As List(Of String))
        Try
            ' Nothing becomes an empty list, so btnRemove_Click can iterate it.
            listOfLayerSources = If(p_ListOfLayerSources, New List(Of String))
            InitializeOrientationButtons()
            populateSelectYears()
            populateLayerSources(p_ListOfLayerSources)
            populateLayerSelected(p_ListOfSelectedLayers)
            ParseDateFilterForUI(datefilter)
            ParseOrientationTypeForUI(orientation)
        Catch ex As Exception
            Logger.WriteException(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Joins the selected names in list order, for example A and B give "A,B". An empty list gives
    ''' String.Empty.
    ''' </summary>
    Public Function GetSelectedLayerNames() As String
        Dim valueBuilder As StringBuilder = New StringBuilder()
        Dim item As Object
        For Each item In lstSelected.Items
            valueBuilder.Append(item.ToString() + ",")
        Next
        If (Not valueBuilder.ToString() = String.Empty) Then
            Dim str1 As String = valueBuilder.ToString()
            ' Drops the trailing comma left by the loop.
            Return str1.Remove(str1.Length - 1, 1)
        Else
            Return String.Empty
        End If
    End Function
    ''' <summary>
    ''' Result reports whether the range is valid. With all dates checked it returns String.Empty
    ''' and True. Otherwise 2001 and 2005 give "2001-2005", while 2005 and 2001 give String.Empty
    ''' and False.
    ''' </summary>
    Public Function GetDateFilter(ByRef Result As Boolean) As String
        If chkAllDates.Checked Then
            Result = True
            Return String.Empty
        Else
            Dim timeFrom As Integer = Int32.Parse(cmbFromYear.SelectedItem.ToString())
            Dim timeTo As Integer = Int32.Parse(cmbToYear.SelectedItem.ToString())

            If timeFrom <= timeTo Then
                Result = True
                Return timeFrom.ToString() + "-" + timeTo.ToString()
            Else
                Result = False
                Return String.Empty
            End If
        End If
    End Function
    ''' <summary>
    ''' Follow mode wins. Otherwise the first highlighted button in this order decides. bt_o maps to
    ''' North, bt_n to northeast and bt_s to southeast. No highlight, or any exception, falls back
    ''' to followuserorientation.
    ''' </summary>
    Public Function GetOrientation() As Global.Mivolor.Controls.OrientationType
        Try
            If (rb_follow.Checked = True) Then
                Return Global.Mivolor.Controls.OrientationType.followuserorientation
            ElseIf (bt_e.BackColor = Color.OrangeRed) Then
                Return Global.Mivolor.Controls.OrientationType.east
            ElseIf (bt_w.BackColor = Color.OrangeRed) Then
                Return Global.Mivolor.Controls.OrientationType.West
            ElseIf (bt_o.BackColor = Color.OrangeRed) Then
                Return Global.Mivolor.Controls.OrientationType.North
            ElseIf (bt_n.BackColor = Color.OrangeRed) Then
                Return Global.Mivolor.Controls.OrientationType.northeast
            ElseIf (bt_s.BackColor = Color.OrangeRed) Then
                Return Global.Mivolor.Controls.OrientationType.southeast
            Else
                Return Global.Mivolor.Controls.OrientationType.followuserorientation
            End If
        Catch ex As Exception
            Return Global.Mivolor.Controls.OrientationType.followuserorientation
        End Try
    End Function
#End Region

#Region "Private Core functions"
    Private Sub populateSelectYears()
        Dim year As Integer
        ' Both combos list every year from 1998 to the current year, and the default selection is
        ' the full span.
        For year = 1998 To DateTime.Now.Year
            cmbFromYear.Items.Add(year.ToString())
            cmbToYear.Items.Add(year.ToString())
        Next
        SelectValueToComboboxItem(cmbFromYear, 1998)
        SelectValueToComboboxItem(cmbToYear, DateTime.Now.Year)
    End Sub
    ''' <summary>
    ''' Matching ignores case. The scan runs from the end, so only the last match is removed.
    ''' </summary>
    Private Sub RemoveFoundedOption(ByVal p_Search As String)
        Dim counter As Integer
        For counter = lstAvailable.Items.Count - 1 To 0 Step -1
            If lstAvailable.Items(counter).ToString().ToLower().Equals(p_Search.ToLower()) Then
                lstAvailable.Items.RemoveAt(counter)
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Each preselected layer is added to lstSelected and taken out of lstAvailable, even when it
    ''' has no match there.
    ''' </summary>
    Private Sub populateLayerSelected(ByVal p_LayerSources As List(Of String))
        If (p_LayerSources IsNot Nothing) Then
            For Each item As String In p_LayerSources
                lstSelected.Items.Add(item)
                RemoveFoundedOption(item)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Selects the item whose text equals the value. If no item matches, returnedItem stays 0 and
    ''' the first item is selected. For example, 2000 in a list starting at 1998 selects index 2.
    ''' </summary>
    Private Sub SelectValueToComboboxItem(ByVal p_ComboBox As ComboBox, ByVal p_Value As Integer)
        Try
            Dim counter As Integer = 0
            Dim returnedItem As Integer = 0
            For Each item As String In p_ComboBox.Items
                If item.ToString().Equals(p_Value.ToString()) Then
                    returnedItem = counter
                    Exit For
                Else
                    counter += 1
                End If
            Next
            p_ComboBox.SelectedIndex = returnedItem
        Catch ex As Exception
            p_ComboBox.SelectedIndex = 0
        End Try
    End Sub
    Private Sub populateLayerSources(ByVal p_LayerSources As List(Of String))
        If (p_LayerSources IsNot Nothing) Then
            For Each item As String In p_LayerSources
                lstAvailable.Items.Add(item)
            Next
        End If
    End Sub
    ''' <summary>
    ''' An empty filter means all dates. "2001-2005" selects 2001 to 2005. A single year such as
    ''' "2005" selects 1998 to 2005. Text that is not a number makes Int32.Parse throw, and
    ''' SetValues catches and logs it.
    ''' </summary>
    Private Sub ParseDateFilterForUI(ByVal p_DateFilter As String)
        If p_DateFilter Is Nothing OrElse p_DateFilter = String.Empty Then
            chkAllDates.Checked = True
            ' Setting Checked in code does not raise Click, so the handler is called directly to
            ' enable or disable the combos.
            chkAllDates_Click(chkAllDates, New EventArgs())
        Else
            If Not p_DateFilter.IndexOf("-") = -1 Then
                chkAllDates.Checked = False
                chkAllDates_Click(chkAllDates, New EventArgs())
                SelectValueToComboboxItem(cmbFromYear, Int32.Parse(p_DateFilter.Split("-"c)(0)))
                SelectValueToComboboxItem(cmbToYear, Int32.Parse(p_DateFilter.Split("-"c)(1)))
            Else
                chkAllDates.Checked = False
                chkAllDates_Click(chkAllDates, New EventArgs())
                SelectValueToComboboxItem(cmbFromYear, 1998)
                SelectValueToComboboxItem(cmbToYear, Int32.Parse(p_DateFilter))
            End If
        End If
    End Sub
    Private Sub ParseOrientationTypeForUI(ByVal p_OrientationType As Global.Mivolor.Controls.OrientationType)
        If p_OrientationType = Global.Mivolor.Controls.OrientationType.followuserorientation Then
            rb_follow.Checked = True
        Else
            ' Checking rb_nofollow runs its CheckedChanged handler, which enables the buttons. The
            ' Select then highlights the button for the requested direction.
            rb_nofollow.Checked = True
            Select Case p_OrientationType
                Case Global.Mivolor.Controls.OrientationType.east
                    bt_Click(bt_e, New EventArgs())
                Case Global.Mivolor.Controls.OrientationType.West
                    bt_Click(bt_w, New EventArgs())
                Case Global.Mivolor.Controls.OrientationType.northeast
                    bt_Click(bt_n, New EventArgs())
                Case Global.Mivolor.Controls.OrientationType.southeast
                    bt_Click(bt_s, New EventArgs())
                Case Global.Mivolor.Controls.OrientationType.North
                    bt_Click(bt_o, New EventArgs())
                ' Any other value leaves the current highlight unchanged.
                Case Else
            End Select
        End If
    End Sub
    Private Sub InitializeOrientationButtons()
        SetOrientationButtonStatus(False)
    End Sub
    ''' <summary>
    ''' When the buttons are enabled while none is highlighted, bt_o is highlighted so that a
    ''' direction is always chosen.
    ''' </summary>
    Private Sub SetOrientationButtonStatus(ByVal p_Status As Boolean)
        bt_e.Enabled = p_Status
        bt_o.Enabled = p_Status
        bt_w.Enabled = p_Status
        bt_n.Enabled = p_Status
        bt_s.Enabled = p_Status
        ' GetOrientation returns followuserorientation when no button is OrangeRed, and that is
        ' the case this check catches.
        If (p_Status AndAlso (GetOrientation() = Global.Mivolor.Controls.OrientationType.followuserorientation)) Then
            bt_Click(bt_o, New EventArgs())
        End If
    End Sub
#End Region

#Region "UI events"
    Private Sub chkAllDates_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkAllDates.Click
        If chkAllDates.Checked Then
            cmbFromYear.Enabled = False
            cmbToYear.Enabled = False
        Else
            cmbFromYear.Enabled = True
            cmbToYear.Enabled = True
        End If
    End Sub
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Setting DialogResult before Close lets the caller that showed the dialog tell OK from
        ' Cancel.
        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    Private Sub rb_follow_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rb_follow.CheckedChanged
        SetOrientationButtonStatus(False)
    End Sub
    Private Sub rb_nofollow_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rb_nofollow.CheckedChanged
        SetOrientationButtonStatus(True)
    End Sub
    ''' <summary>
    ''' Clears all five buttons, then paints the sender. This keeps a single highlight, which
    ''' GetOrientation relies on.
    ''' </summary>
    Private Sub bt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bt_n.Click, bt_w.Click, bt_s.Click, bt_o.Click, bt_e.Click
        bt_e.BackColor = defaultColor
        bt_n.BackColor = defaultColor
        bt_o.BackColor = defaultColor
        bt_s.BackColor = defaultColor
        bt_w.BackColor = defaultColor
        DirectCast(sender, Button).BackColor = Color.OrangeRed
    End Sub
    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        AddLayerToSelectedList()
    End Sub
    ''' <summary>
    ''' A removed layer goes back to lstAvailable at its index in listOfLayerSources, capped at the
    ''' current count. For example, with sources A,B,C and only A available, removing C gives
    ''' counter 2, which is capped to 1, so C lands after A.
    ''' </summary>
    Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemove.Click
        If (lstSelected.SelectedIndex <> -1) Then
            Dim founded As Boolean = False
            Dim counter As Integer = 0
            For Each layername As String In listOfLayerSources
                If lstSelected.SelectedItem.ToString().Equals(layername, StringComparison.CurrentCultureIgnoreCase) Then
                    lstAvailable.Items.Insert(Math.Min(counter, lstAvailable.Items.Count), layername)
                    founded = True
                    Exit For
                End If
                counter += 1
            Next
            ' A name not found in the sources is not restored to lstAvailable; instead btnAdd is
            ' enabled.
            If Not founded Then
                btnAdd.Enabled = True
            End If
            lstSelected.Items.Remove(lstSelected.SelectedItem.ToString())
        End If
    End Sub
    Private Sub btnUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUp.Click
        If (lstSelected.SelectedIndex <> -1) Then
            Dim selectedItem As String = lstSelected.SelectedItem.ToString()
            Dim indexItem As Integer = lstSelected.SelectedIndex
            ' Moves the item one place up and keeps it selected. For example, index 2 is
            ' reinserted at 1. The first item does not move.
            If indexItem > 0 Then
                lstSelected.Items.Remove(selectedItem)
                lstSelected.Items.Insert(indexItem - 1, selectedItem)
                lstSelected.SelectedIndex = (indexItem - 1)
            End If
        End If
    End Sub
    Private Sub btnDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDown.Click
        If (lstSelected.SelectedIndex <> -1) Then
            Dim selectedItem As String = lstSelected.SelectedItem.ToString()
            Dim indexItem As Integer = lstSelected.SelectedIndex
            ' Mirrors btnUp_Click. The last item does not move.
            If indexItem < lstSelected.Items.Count - 1 Then
                lstSelected.Items.Remove(selectedItem)
                lstSelected.Items.Insert(indexItem + 1, selectedItem)
                lstSelected.SelectedIndex = (indexItem + 1)
            End If
        End If
    End Sub
    Private Sub AddLayerToSelectedList()

        ' Appends the chosen layer to the end of lstSelected and removes it from lstAvailable, so
        ' a layer is never shown in both lists.
        If (lstAvailable.SelectedIndex <> -1) Then
            lstSelected.Items.Add(lstAvailable.SelectedItem.ToString)
            lstAvailable.Items.RemoveAt(lstAvailable.SelectedIndex)
        End If

    End Sub
#End Region

End Class
