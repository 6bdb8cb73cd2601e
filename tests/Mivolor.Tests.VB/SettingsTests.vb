''' <summary>
''' The settings dialog's datasources, saved to Mono's registry (kept in a temporary folder by the
''' test command) and read back.
''' </summary>
<Collection("Registry")>
Public Class SettingsTests

    <Fact>
    Public Sub SettingsFormSavesTwoDatasourcesInTheirNewOrderWithThePasswordEncrypted()
        ' Emptying the saved list first is what makes exactly two entries appear in the registry
        ' afterwards.
        UserSettings.Datasources = New Specialized.StringCollection()
        Dim library As String = LicenseTests.NewFolder()
        Dim form As New SettingsForm()
        ' Everything in this block acts on the open dialog; the assertions below check what it
        ' left behind once closed.
        Using New ModalAnswerer(
            Sub(f)
                Dim kinds As TabControl = Find(Of TabControl)(f, "TabControl1")
                kinds.SelectedIndex = 0
                Find(Of TextBox)(f, "txtFentafenMIVOLORUser").Text = "ann"
                Find(Of TextBox)(f, "txtFentafenMIVOLORPwd").Text = "s3cret"
                Click(f, "btnAddDatasource")
                ' The account tab is index 0 and the library-path tab is index 2, so each Add
                ' button click creates a different kind of datasource.
                kinds.SelectedIndex = 2
                Find(Of TextBox)(f, "txtFentafenLibPath").Text = library
                Click(f, "btnAddDatasource")
                Find(Of ListBox)(f, "lbxDatasources").SelectedIndex = 1
                ' The library was added second, so moving index 1 up puts it first and the account
                ' second in the saved order.
                Click(f, "btnPriorityUp")
                Find(Of RadioButton)(f, "rdoProxyPrivate").Checked = True
                Find(Of TextBox)(f, "txtProxyPassword").Text = "pr0xy"
                Click(f, "btnSave")
            End Sub)
            Assert.Equal(DialogResult.OK, form.ShowDialog())
        End Using
        Assert.True(form.DatasourcesChanged)

        Dim stored As String()
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\FentafenMIVOLOR\Plugins")
            ' The saved list is one comma-separated string, so splitting it gives one element per
            ' datasource in priority order.
            stored = key.GetValue("Datasources").ToString().Split(","c)
            Assert.NotEqual("pr0xy", key.GetValue("ProxyPassword"))
        End Using
        Assert.Equal(2, stored.Length)
        Assert.Equal("blomlib:" & library, stored(0))
        Assert.StartsWith("blomurbex3dserver:ann:", stored(1))
        Assert.DoesNotContain("s3cret", stored(1))
        ' Parsing the stored entry with True must give back the original password even though the
        ' raw string does not contain it.
        Dim account As New Datasource(stored(1), True)
        Assert.Equal("ann", account.User)
        Assert.Equal("s3cret", account.Password)
        Assert.Equal("pr0xy", UserSettings.ProxyPassword)
    End Sub

    <Fact>
    Public Sub SettingsFormRefusesAnAccountWithAnEmptyUserName()
        Dim form As New SettingsForm()
        ' Starting both counts at -1 makes the final check fail if the callback never ran.
        Dim before As Integer = -1
        Dim after As Integer = -1
        Using New ModalAnswerer(
            Sub(f)
                Dim list As ListBox = Find(Of ListBox)(f, "lbxDatasources")
                before = list.Items.Count
                Find(Of TabControl)(f, "TabControl1").SelectedIndex = 0
                ' A user name of only spaces counts as empty, so the list length must not change.
                Find(Of TextBox)(f, "txtFentafenMIVOLORUser").Text = "   "
                Find(Of TextBox)(f, "txtFentafenMIVOLORPwd").Text = "s3cret"
                Click(f, "btnAddDatasource")
                after = list.Items.Count
                Click(f, "btnCancel")
            End Sub)
            Assert.Equal(DialogResult.Cancel, form.ShowDialog())
        End Using
        Assert.Equal(before, after)
    End Sub

End Class
