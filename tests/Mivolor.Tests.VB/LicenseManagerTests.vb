''' <summary>
''' Licence files through the licence manager; the imaging SDK's stand-in refuses every licence.
''' </summary>
<Collection("Registry")>
Public Class LicenseManagerTests

    <Fact>
    Public Sub LicenseManagerAddsAFileListsItsLicenseAsRefusedAndDeletesIt()
        ' The file is made in a fresh temporary folder under a unique name, so its copy in the
        ' preferences folder cannot clash with another run.
        Dim source As String = Path.Combine(LicenseTests.NewFolder(), "site" & Guid.NewGuid().ToString("N") & ".bll")
        File.WriteAllText(source, "site license" & vbLf)
        Dim copied As String = Path.Combine(Preferences.GetDefaultPreferencesPath(), Path.GetFileName(source))
        Dim rows As New List(Of String)
        Dim manager As New LicenseManager()
        ' The one action serves three dialogs: the manager itself, the file dialog that
        ' btnAddDatasource opens, and the confirmation that btnDelete opens. Each runs in its own
        ' modal loop, where the timer reaches it.
        Using New ModalAnswerer(
            Sub(f)
                If TypeOf f Is LicenseManager Then
                    Click(f, "btnAddDatasource")
                    Dim list As ListView = Find(Of ListView)(f, "lvwLicenses")
                    For Each item As ListViewItem In list.Items
                        rows.Add(String.Join("|", item.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text)))
                    Next
                    ' The row is found by its first column, which holds the path of the copy, not
                    ' of the chosen file.
                    list.Items.Cast(Of ListViewItem)().First(Function(i) i.Text = copied).Selected = True
                    Click(f, "btnDelete")
                ElseIf f.Text = "Remove License" Then
                    f.DialogResult = DialogResult.Yes
                Else
                    ' The file dialog: its file name box is the editable combo box.
                    All(f).OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = source
                    All(f).OfType(Of Button)().First(Function(b) b.Text = "Open").PerformClick()
                End If
            End Sub)
            manager.ShowDialog()
        End Using
        ' Each row joins its columns with '|'; the added copy shows as an invalid new licence.
        Assert.Contains(copied & "|Invalid license|NEW License", rows)
        Assert.True(manager.LicenseListChanged)
        ' Deleting removes the copied file from the preferences folder.
        Assert.False(File.Exists(copied))
    End Sub

    Private Shared Iterator Function All(ByVal parent As Control) As IEnumerable(Of Control)
        For Each c As Control In parent.Controls
            Yield c
            For Each inner As Control In All(c)
                Yield inner
            Next
        Next
    End Function
End Class
