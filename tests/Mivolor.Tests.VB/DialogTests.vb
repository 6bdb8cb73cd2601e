''' <summary>
''' The part's small dialogs, shown modally and answered as a user would.
''' </summary>
<Collection("Registry")>
Public Class DialogTests

    <Fact>
    Public Sub CoordinateFormGivesTheCoordinateAndTheProjectionChosenInTheList()
        Dim form As New CoordinateForm(New Coordinates())
        Dim ok As Boolean
        ' The one action answers both dialogs. The timer first finds the CoordinateForm. Clicking
        ' btnSelectProj opens the ProjectionForm modally, and the timer keeps ticking in that
        ' form's loop, so the same action runs for it before btnOK is clicked on the first form.
        Using New ModalAnswerer(
            Sub(f)
                If TypeOf f Is ProjectionForm Then
                    Dim all As ListBox = Find(Of ListBox)(f, "lstAll")
                    all.SelectedIndex = all.FindStringExact("WGS 84 (EPSG:4326)")
                    Click(f, "btnOK")
                Else
                    ' The numbers are written with the current culture's ToString, as a user of
                    ' that culture would type them.
                    Find(Of TextBox)(f, "txtLon").Text = (10.5).ToString()
                    Find(Of TextBox)(f, "txtLat").Text = (-3.25).ToString()
                    Click(f, "btnSelectProj")
                    Click(f, "btnOK")
                End If
            End Sub)
            ok = form.ShowForm()
        End Using
        Assert.True(ok)
        Dim c As Coordinates = DirectCast(form.GetData(), Coordinates)
        Assert.Equal(10.5, c.X)
        Assert.Equal(-3.25, c.Y)
        ' The EPSG code, name and proj parameters all come from the list entry picked in the
        ' projection dialog.
        Assert.Equal(4326, c.EPSG)
        Assert.Equal("WGS 84", c.EPSGName)
        Assert.Equal("+proj=longlat +datum=WGS84 +no_defs", c.EPSGParams)
    End Sub

    <Fact>
    Public Sub CoordinateFormRefusesAValueThatIsNotANumber()
        Dim form As New CoordinateForm(New Coordinates())
        Dim errorText As String = Nothing
        Dim okEnabled As Boolean = True
        Dim ok As Boolean
        Using New ModalAnswerer(
            Sub(f)
                Find(Of TextBox)(f, "txtLon").Text = "7"
                Find(Of TextBox)(f, "txtLat").Text = "north"
                ' The error and the button state are read right after typing, before any click,
                ' because the form closes afterwards.
                errorText = Member(Of ErrorProvider)(f, "errorProvider1").GetError(Find(Of TextBox)(f, "txtLat"))
                okEnabled = Find(Of Button)(f, "btnOK").Enabled
                ' The assertions below expect OK to be disabled; the form ends through btnCancel,
                ' so ShowForm returns False.
                Click(f, "btnOK")
                Click(f, "btnCancel")
            End Sub)
            ok = form.ShowForm()
        End Using
        Assert.False(ok)
        Assert.False(okEnabled)
        Assert.Equal(Translator.CoordinateForm1, errorText)
        ' The longitude that parsed is kept on the form even though the dialog was cancelled.
        Assert.Equal(7.0, form.Coordinates.X)
    End Sub

    <Fact>
    Public Sub ProjectionFormRemembersTheMostUsedProjections()
        ' The most-used list is stored as EPSG codes joined by '|', and adding 4326 appends it
        ' after 27700.
        UserSettings.EPSGMostUsed = "27700"
        ' No dialog is shown here: the menu item and the lists are driven on forms that were only
        ' constructed.
        Dim form As New ProjectionForm(3785, "Mercator Spheric", "")
        Dim all As ListBox = Find(Of ListBox)(form, "lstAll")
        all.SelectedIndex = all.FindStringExact("WGS 84 (EPSG:4326)")
        Member(Of ToolStripMenuItem)(form, "addToMostUsedToolStripMenuItem").PerformClick()
        Assert.Equal("27700|4326", UserSettings.EPSGMostUsed)

        Dim again As New ProjectionForm(3785, "Mercator Spheric", "")
        Dim mostUsed As ListBox = Find(Of ListBox)(again, "lstMostUsed")
        ' A new form reads the stored codes back and lists them in stored order, each under its
        ' name and code.
        Assert.Equal({"OSGB36 / British National Grid (EPSG:27700)", "WGS 84 (EPSG:4326)"}, mostUsed.Items.Cast(Of Object)().Select(Function(i) i.ToString()))
        mostUsed.SelectedIndex = 1
        ' Picking from the most-used list leaves nothing chosen in the full list and still enables
        ' OK.
        Assert.Null(Find(Of ListBox)(again, "lstAll").SelectedItem)
        Assert.True(Find(Of Button)(again, "btnOK").Enabled)
    End Sub

    <Theory>
    <InlineData("proxy.example:8080")>
    <InlineData("http://proxy.example:8080")>
    Public Sub ProxySettingsFormReturnsThePrivateProxyWithItsScheme(ByVal typed As String)
        Dim form As New ProxySettingsForm(True, "", "", "")
        Using New ModalAnswerer(
            Sub(f)
                Find(Of RadioButton)(f, "rdoProxyPrivate").Checked = True
                Find(Of TextBox)(f, "txtAddress").Text = typed
                Find(Of TextBox)(f, "txtUser").Text = "ann"
                Find(Of TextBox)(f, "txtPassword").Text = "pw"
                Click(f, "btnOK")
            End Sub)
            Assert.Equal(DialogResult.OK, form.ShowDialog())
        End Using
        Assert.False(form.ProxyNone)
        Assert.Equal("http://proxy.example:8080", form.ProxyAddress)
        Assert.Equal("ann", form.ProxyUser)
        Assert.Equal("pw", form.ProxyPassword)
    End Sub

    <Fact>
    Public Sub SelectorFormReturnsTheChosenItem()
        ' SelectedIndex is the position in Items, so index 2 is "19".
        Dim form As New SelectorForm With {.Items = New List(Of String) From {"17", "18", "19"}}
        Using New ModalAnswerer(
            Sub(f)
                Find(Of ComboBox)(f, "ComboBox1").SelectedIndex = 2
                Click(f, "btnOK")
            End Sub)
            Assert.Equal(DialogResult.OK, form.ShowDialog())
        End Using
        Assert.Equal(2, form.SelectedIndex)
    End Sub

    <Fact>
    Public Sub ConfigureBaselayersReturnsTheLayersInTheirOrderAndTheYears()
        Dim form As New ConfigureBaselayers()
        ' Oblique starts selected. Adding Relief appends it below Oblique, and btnUp moves it to
        ' the top, giving Relief,Oblique.
        form.SetValues("2005-2012", New List(Of String) From {"Ortho", "Oblique", "Relief"}, New List(Of String) From {"Oblique"})
        Using New ModalAnswerer(
            Sub(f)
                Dim available As ListBox = Find(Of ListBox)(f, "lstAvailable")
                available.SelectedItem = "Relief"
                Click(f, "btnAdd")
                Find(Of ListBox)(f, "lstSelected").SelectedItem = "Relief"
                Click(f, "btnUp")
                ' Only the start year changes, so the filter keeps 2012 as its end: 2005-2012
                ' becomes 2007-2012.
                Find(Of ComboBox)(f, "cmbFromYear").SelectedItem = "2007"
                Click(f, "btnOK")
            End Sub)
            Assert.Equal(DialogResult.OK, form.ShowDialog())
        End Using
        Dim valid As Boolean
        Assert.Equal("Relief,Oblique", form.GetSelectedLayerNames())
        Assert.Equal("2007-2012", form.GetDateFilter(valid))
        Assert.True(valid)
    End Sub

    <Fact>
    Public Sub ConfigureBaselayersKeepsAWholeSelectionPutsRemovedLayersBackInOrderAndConfirmsTheDefaults()
        Dim defaults As New ConfigureBaselayers()
        ' An empty selection still leaves OK enabled, so the defaults can be confirmed as they
        ' are.
        defaults.SetValues("", New List(Of String) From {"Ortho"}, New List(Of String))
        Assert.True(Find(Of Button)(defaults, "btnOK").Enabled)

        Dim form As New ConfigureBaselayers()
        ' The selected list keeps the order it was given, not the order of the available layers.
        form.SetValues("", New List(Of String) From {"Ortho", "Oblique", "Relief"}, New List(Of String) From {"Relief", "Ortho", "Oblique"})
        Assert.Equal("Relief,Ortho,Oblique", form.GetSelectedLayerNames())
        Dim available As String() = Nothing
        Using New ModalAnswerer(
            Sub(f)
                Dim selected As ListBox = Find(Of ListBox)(f, "lstSelected")
                selected.SelectedItem = "Relief"
                Click(f, "btnRemove")
                selected.SelectedItem = "Ortho"
                Click(f, "btnRemove")
                ' Removed layers return in the order of the full layer list (Ortho, Oblique,
                ' Relief), not in the order of removal, so Ortho comes before Relief.
                available = Find(Of ListBox)(f, "lstAvailable").Items.Cast(Of String)().ToArray()
                Click(f, "btnOK")
            End Sub)
            Assert.Equal(DialogResult.OK, form.ShowDialog())
        End Using
        Assert.Equal({"Ortho", "Relief"}, available)
        Assert.Equal("Oblique", form.GetSelectedLayerNames())
    End Sub

    <Fact>
    Public Sub ConfigureBaselayersRefusesAStartYearAfterTheEndYear()
        Dim form As New ConfigureBaselayers()
        ' A start year after the end year is refused: the filter comes back empty and valid is set
        ' to False.
        form.SetValues("2012-2005", New List(Of String) From {"Ortho"}, New List(Of String))
        Dim valid As Boolean = True
        Assert.Equal(String.Empty, form.GetDateFilter(valid))
        Assert.False(valid)
    End Sub

End Class
