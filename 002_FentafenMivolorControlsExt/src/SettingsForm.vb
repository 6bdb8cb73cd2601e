' Lets the user edit the application's stored settings in one dialog: data sources, units,
' printing, language, proxy, GIS linking, the table and columns for saving measurements, overlays
' and cache folder. Load copies UserSettings into the controls. The add, remove and priority
' buttons edit the data source list box together with a parallel Datasource list, and the
' projection button changes only private pending fields. Nothing reaches UserSettings until Save,
' which compares each stored value with its control, raises the matching public flag on a
' difference, writes the value and closes with OK. The caller must supply table descriptions
' through AddTableInfo before the form loads, and can read the flags afterwards.
Imports Fentafen.Mivolor.DB
Imports Fentafen.Mivolor.Licensing
Imports System.IO

Public Class SettingsForm
    ''' <summary>
    ''' Pending map projection. Load replaces these initial values with the stored ones, and the
    ''' projection picker may overwrite them. Only Save copies them into UserSettings and compares
    ''' them to set GISProjectionChanged.
    ''' </summary>
    Private GISProjectionEPSG As Integer = 3785
    Private GISProjectionName As String = "Mercator Spheric"
    Private GISProjectionParams As String = "+proj=merc +a=6378137 +b=6378137 +lat_ts=0.0 +lon_0=0.0 +x_0=0.0 +y_0=0 +k=1.0 +units=m +nadgrids=@null +no_defs"

    ''' <summary>
    ''' Public flags the caller reads after the dialog closes, to learn which settings Save found
    ''' different from the stored ones. Save only ever sets them to True and nothing in this class
    ''' resets them. LicenseListChanged is the exception: it is copied from the license manager.
    ''' </summary>
    Public DatasourcesChanged As Boolean = False
    Public MeasurementUnitsChanged As Boolean = False
    Public PrintImagePropertiesChanged As Boolean = False
    Public PrintImageVisibleExtentChanged As Boolean = False
    Public PrintMeasurementsChanged As Boolean = False
    Public PrintShootDateChanged As Boolean = False
    Public LanguageChanged As Boolean = False
    Public ProxyChanged As Boolean = False
    Public SynchronizeViewsChanged As Boolean = False
    Public ShowVisibleExtentChanged As Boolean = False
    Public ShowTotalExtentChanged As Boolean = False
    Public GISProjectionChanged As Boolean = False
    Public SaveLocationProjectionChanged As Boolean = False
    Public TableChanged As Boolean = False
    Public ColumnAreaChanged As Boolean = False
    Public ColumnBearingChanged As Boolean = False
    Public ColumnDistanceChanged As Boolean = False
    Public ColumnElevationChanged As Boolean = False
    Public ColumnHeightChanged As Boolean = False
    Public ColumnXChanged As Boolean = False
    Public ColumnYChanged As Boolean = False
    Public OverlayFasterChanged As Boolean = False
    Public CacheFolderChanged As Boolean = False
    Public LicenseListChanged As Boolean = False

    ''' <summary>
    ''' One entry per table, as a comma-separated string whose first item is the table name and
    ''' whose remaining items are its columns, e.g. "Meas,Area,Len". Entry i appears at index i+1 of
    ''' cmbTable, because index 0 is "&lt;None&gt;".
    ''' </summary>
    Private tableinfos As New List(Of String)
    ''' <summary>
    ''' Kept in the same order as the lbxDatasources items. Remove and the priority moves use the
    ''' list box index to reach this list, and Save compares it with UserSettings.Datasources
    ''' position by position.
    ''' </summary>
    Private datasources As New List(Of Datasource)

    ''' <summary>
    ''' Must be called before the form loads, because Load builds cmbTable from the entries present
    ''' at that moment.
    ''' </summary>
    Public Sub AddTableInfo(tinfo As String)
        tableinfos.Add(tinfo)
    End Sub

    Private Sub btnAddDatasource_Click(sender As System.Object, e As System.EventArgs) Handles btnAddDatasource.Click
        ' Builds a Datasource from the inputs of the selected tab. Tab 0 takes user and password,
        ' tab 1 takes server, user and password, and any other tab takes the library folder. Each
        ' input must be non-blank after trimming, but the untrimmed text is passed on. On blank
        ' input nds stays Nothing and nothing is added.
        Dim nds As Datasource = Nothing

        If TabControl1.SelectedIndex = 0 Then
            If txtFentafenMIVOLORUser.Text.Trim.Length > 0 AndAlso txtFentafenMIVOLORPwd.Text.Trim.Length > 0 Then nds = New Datasource(txtFentafenMIVOLORUser.Text, txtFentafenMIVOLORPwd.Text)
        ElseIf TabControl1.SelectedIndex = 1 Then
            If txtFentafenSHOTUser.Text.Trim.Length > 0 AndAlso txtFentafenSHOTPwd.Text.Trim.Length > 0 AndAlso txtFentafenSHOTServer.Text.Trim.Length > 0 Then nds = New Datasource(txtFentafenSHOTServer.Text, txtFentafenSHOTUser.Text, txtFentafenSHOTPwd.Text)
        Else
            If txtFentafenLibPath.Text.Trim.Length > 0 Then nds = New Datasource(txtFentafenLibPath.Text)
        End If

        ' A source is added only if it yields a non-empty simple connection string and no existing
        ' entry Equals it. Duplicates are dropped without a message.
        If Not (nds Is Nothing OrElse String.IsNullOrEmpty(nds.AsSimpleConnString)) Then
            Dim exist As Boolean = False
            For Each ds As Datasource In datasources
                If (ds.Equals(nds)) Then
                    exist = True
                    Exit For
                End If
            Next
            If Not exist Then
                ' From the first tab, only one entry that reports IsFentafenMivolor may be in the
                ' list; a second one is dropped without notice.
                If TabControl1.SelectedIndex = 0 Then
                    Dim existFentafenDB As Boolean = False
                    For Each ds As Datasource In datasources
                        If (ds.IsFentafenMivolor()) Then
                            existFentafenDB = True
                            Exit For
                        End If
                    Next
                    If Not existFentafenDB Then
                        ' The item text and the list entry are appended together, so both lists
                        ' stay aligned.
                        lbxDatasources.Items.Add(nds.AsVisibleConnString)
                        datasources.Add(nds)
                    End If

                Else
                    lbxDatasources.Items.Add(nds.AsVisibleConnString)
                    datasources.Add(nds)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes every setting with one pattern: compare the stored value with the control or pending
    ''' field, set the matching flag when they differ, then store the new value. Data sources count
    ''' as changed when none were stored, when the count differs, or when any position holds a
    ''' different encrypted string, so a pure reordering also counts. Finally it sets DialogResult
    ''' to OK for the caller of ShowDialog.
    ''' </summary>
    Private Sub btnSave_Click(sender As System.Object, e As System.EventArgs) Handles btnSave.Click
        'Save datasources
        If UserSettings.Datasources Is Nothing Then
            ' A missing stored collection counts as a change even when the new list is empty.
            UserSettings.Datasources = New Specialized.StringCollection
            DatasourcesChanged = True
        Else
            ' The list box count stands for the Datasource list count, which holds only while both
            ' lists change together.
            If UserSettings.Datasources.Count <> lbxDatasources.Items.Count Then
                DatasourcesChanged = True
            Else
                For i As Integer = 0 To datasources.Count - 1
                    If UserSettings.Datasources(i) <> datasources(i).AsEncryptedConnString() Then
                        DatasourcesChanged = True
                        Exit For
                    End If
                Next
            End If
            UserSettings.Datasources = New Specialized.StringCollection
        End If
        ' The stored collection is rebuilt from the Datasource list in its current priority order.
        Dim dss As New Specialized.StringCollection
        For Each ds As Datasource In datasources
            dss.Add(ds.AsEncryptedConnString)
        Next
        UserSettings.Datasources = dss
        'Save measurement units
        If rdoMeters.Checked Then
            If UserSettings.MeasurementUnits <> "Meters" Then
                MeasurementUnitsChanged = True
            End If
            UserSettings.MeasurementUnits = "Meters"
        End If
        If rdoFeet.Checked Then
            If UserSettings.MeasurementUnits <> "Feet" Then
                MeasurementUnitsChanged = True
            End If
            UserSettings.MeasurementUnits = "Feet"
        End If
        'Save printing settings
        If UserSettings.PrintImageProperties <> chkPrintDisplayProperties.Checked Then
            PrintImagePropertiesChanged = True
        End If
        UserSettings.PrintImageProperties = chkPrintDisplayProperties.Checked
        If UserSettings.PrintImageVisibleExtent <> chkPrintDisplayVisibleExtent.Checked Then
            PrintImageVisibleExtentChanged = True
        End If
        UserSettings.PrintImageVisibleExtent = chkPrintDisplayVisibleExtent.Checked
        If UserSettings.PrintMeasurements <> chkPrintDisplayResults.Checked Then
            PrintMeasurementsChanged = True
        End If
        UserSettings.PrintMeasurements = chkPrintDisplayResults.Checked
        If UserSettings.PrintShootDate <> chkPrintDisplayDate.Checked Then
            PrintShootDateChanged = True
        End If
        UserSettings.PrintShootDate = chkPrintDisplayDate.Checked
        'Save language
        If Translator.Language <> cmbLanguage.SelectedIndex Then
            LanguageChanged = True
        End If
        UserSettings.Language = cmbLanguage.SelectedIndex
        ' The log level is saved without a change flag.
        UserSettings.LogLevel = cmbLogLevel.Text
        'Save proxy settings
        If rdoProxyPrivate.Checked Then
            If Not UserSettings.UseProxy Then
                ProxyChanged = True
            End If
            UserSettings.UseProxy = True
            If UserSettings.ProxyAddress <> txtProxyAddress.Text Then
                ProxyChanged = True
            End If
            UserSettings.ProxyAddress = txtProxyAddress.Text
            If UserSettings.ProxyUser <> txtProxyUser.Text Then
                ProxyChanged = True
            End If
            UserSettings.ProxyUser = txtProxyUser.Text
            If UserSettings.ProxyPassword <> txtProxyPassword.Text Then
                ProxyChanged = True
            End If
            UserSettings.ProxyPassword = txtProxyPassword.Text
        Else
            If UserSettings.UseProxy Then
                ProxyChanged = True
            End If
            UserSettings.UseProxy = False
        End If
        'Save GIS settings
        If UserSettings.SynchronizeViews <> chkSynchronizeViews.Checked Then
            SynchronizeViewsChanged = True
        End If
        UserSettings.SynchronizeViews = chkSynchronizeViews.Checked
        If UserSettings.ShowVisibleExtent <> chkShowVisibleExtent.Checked Then
            ShowVisibleExtentChanged = True
        End If
        UserSettings.ShowVisibleExtent = chkShowVisibleExtent.Checked
        If UserSettings.ShowTotalExtent <> chkShowTotalExtent.Checked Then
            ShowTotalExtentChanged = True
        End If
        UserSettings.ShowTotalExtent = chkShowTotalExtent.Checked
        ' All three projection parts feed the single GISProjectionChanged flag.
        If UserSettings.GISProjectionEPSG <> GISProjectionEPSG Then
            GISProjectionChanged = True
        End If
        UserSettings.GISProjectionEPSG = GISProjectionEPSG
        If UserSettings.GISProjectionName <> GISProjectionName Then
            GISProjectionChanged = True
        End If
        UserSettings.GISProjectionName = GISProjectionName
        If UserSettings.GISProjectionParams <> GISProjectionParams Then
            GISProjectionChanged = True
        End If
        UserSettings.GISProjectionParams = GISProjectionParams
        ' Each option maps to a fixed stored string that Load compares against again: "Mercator",
        ' "WGS84LatLon" or "Other". If none is checked, the stored value stays unchanged.
        If rdoLocationOriginal.Checked Then
            If UserSettings.SaveLocationProjection <> "Mercator" Then
                SaveLocationProjectionChanged = True
            End If
            UserSettings.SaveLocationProjection = "Mercator"
        End If
        If rdoLocationLatLon.Checked Then
            If UserSettings.SaveLocationProjection <> "WGS84LatLon" Then
                SaveLocationProjectionChanged = True
            End If
            UserSettings.SaveLocationProjection = "WGS84LatLon"
        End If
        If rdoLocationOther.Checked Then
            If UserSettings.SaveLocationProjection <> "Other" Then
                SaveLocationProjectionChanged = True
            End If
            UserSettings.SaveLocationProjection = "Other"
        End If
        'Save measurements table
        If UserSettings.SavingTable <> cmbTable.Text Then
            TableChanged = True
        End If
        UserSettings.SavingTable = cmbTable.Text
        'Save Area Column
        If UserSettings.SavingFieldArea <> cmbFieldArea.Text Then
            ColumnAreaChanged = True
        End If
        UserSettings.SavingFieldArea = cmbFieldArea.Text
        'Save Bearing Column
        If UserSettings.SavingFieldBearing <> cmbFieldBearing.Text Then
            ColumnBearingChanged = True
        End If
        UserSettings.SavingFieldBearing = cmbFieldBearing.Text
        'Save Distance Column
        If UserSettings.SavingFieldDistance <> cmbFieldDistance.Text Then
            ColumnDistanceChanged = True
        End If
        UserSettings.SavingFieldDistance = cmbFieldDistance.Text
        'Save Elevation Column
        If UserSettings.SavingFieldElevation <> cmbFieldElevation.Text Then
            ColumnElevationChanged = True
        End If
        UserSettings.SavingFieldElevation = cmbFieldElevation.Text
        'Save Height Column
        If UserSettings.SavingFieldHeight <> cmbFieldHeight.Text Then
            ColumnHeightChanged = True
        End If
        UserSettings.SavingFieldHeight = cmbFieldHeight.Text
        'Save X Column
        If UserSettings.SavingFieldX <> cmbFieldX.Text Then
            ColumnXChanged = True
        End If
        UserSettings.SavingFieldX = cmbFieldX.Text
        'Save Y Column
        If UserSettings.SavingFieldY <> cmbFieldY.Text Then
            ColumnYChanged = True
        End If
        UserSettings.SavingFieldY = cmbFieldY.Text
        'Save Overlay settings
        If UserSettings.OverlayFaster <> chkFastObliqueOverlay.Checked Then
            OverlayFasterChanged = True
        End If
        UserSettings.OverlayFaster = chkFastObliqueOverlay.Checked
        ' Decimal.ToInt32 truncates toward zero, so a value such as 12.7 would be stored as 12.
        ' Both the checkbox and the point count feed OverlayFasterChanged.
        If UserSettings.OverlayFasterNumPoints <> Decimal.ToInt32(updFastObliqueOverlayNumPoints.Value) Then
            OverlayFasterChanged = True
        End If
        UserSettings.OverlayFasterNumPoints = Decimal.ToInt32(updFastObliqueOverlayNumPoints.Value)
        If UserSettings.CacheFolder <> txtCacheFolder.Text Then
            CacheFolderChanged = True
        End If
        UserSettings.CacheFolder = txtCacheFolder.Text
        DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        ' UserSettings is left untouched. List edits and a picked projection live only in this
        ' form, and no Save ran.
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Moves the selected source one place up, wrapping the first item to the end. With three
    ''' items, index 0 is removed and reinserted at 2 (cnt - 1), which after the removal is the end
    ''' of the list. Both lists get the same remove and insert so their positions stay aligned, and
    ''' the moved item stays selected.
    ''' </summary>
    Private Sub btnPriorityUp_Click(sender As System.Object, e As System.EventArgs) Handles btnPriorityUp.Click
        Dim selitem = lbxDatasources.SelectedItem
        Dim index As Integer = lbxDatasources.Items.IndexOf(selitem)
        ' The Datasource is read before the removal, because RemoveAt shifts the later entries.
        Dim ds As Datasource = datasources(index)
        Dim cnt As Integer = lbxDatasources.Items.Count
        If index = 0 Then
            lbxDatasources.Items.Remove(selitem)
            lbxDatasources.Items.Insert(cnt - 1, selitem)
            lbxDatasources.SetSelected(cnt - 1, True)
            datasources.RemoveAt(index)
            datasources.Insert(cnt - 1, ds)
        Else
            lbxDatasources.Items.Remove(selitem)
            lbxDatasources.Items.Insert(index - 1, selitem)
            lbxDatasources.SetSelected(index - 1, True)
            datasources.RemoveAt(index)
            datasources.Insert(index - 1, ds)
        End If
    End Sub

    ''' <summary>
    ''' Mirror of the up move: the last item wraps to index 0, and any other item goes to index + 1.
    ''' With three items, moving index 1 down removes it and reinserts it at 2.
    ''' </summary>
    Private Sub btnPriorityDown_Click(sender As System.Object, e As System.EventArgs) Handles btnPriorityDown.Click
        Dim selitem = lbxDatasources.SelectedItem
        Dim index As Integer = lbxDatasources.Items.IndexOf(selitem)
        Dim ds As Datasource = datasources(index)
        Dim cnt As Integer = lbxDatasources.Items.Count
        If index = cnt - 1 Then
            lbxDatasources.Items.Remove(selitem)
            lbxDatasources.Items.Insert(0, selitem)
            lbxDatasources.SetSelected(0, True)
            datasources.RemoveAt(index)
            datasources.Insert(0, ds)
        Else
            lbxDatasources.Items.Remove(selitem)
            lbxDatasources.Items.Insert(index + 1, selitem)
            lbxDatasources.SetSelected(index + 1, True)
            datasources.RemoveAt(index)
            datasources.Insert(index + 1, ds)
        End If
    End Sub

    Private Sub btnRemoveDatasource_Click(sender As System.Object, e As System.EventArgs) Handles btnRemoveDatasource.Click
        Dim selitem = lbxDatasources.SelectedItem
        ' The index is read before the list box item is removed, so the same position can be
        ' removed from datasources.
        Dim index As Integer = lbxDatasources.Items.IndexOf(selitem)
        lbxDatasources.Items.Remove(selitem)
        datasources.RemoveAt(index)
    End Sub

    Private Sub lbxDatasources_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles lbxDatasources.SelectedIndexChanged
        ' The move and remove buttons act on the selected item, so this handler enables them only
        ' while an item is selected.
        btnPriorityUp.Enabled = lbxDatasources.SelectedItems.Count > 0
        btnPriorityDown.Enabled = lbxDatasources.SelectedItems.Count > 0
        btnRemoveDatasource.Enabled = lbxDatasources.SelectedItems.Count > 0
    End Sub

    ''' <summary>
    ''' Opens the projection picker only if a file named "epsg" exists beside the running assembly.
    ''' Otherwise it shows a translated message and nothing changes.
    ''' </summary>
    Private Sub btnSelectProjection_Click(sender As System.Object, e As System.EventArgs) Handles btnSelectProjection.Click
        Dim epsgMsg As String = Translator.OptionsForm4
        Dim executingAssembly As String = System.Reflection.Assembly.GetExecutingAssembly().Location
        Dim assemblyFileInfo As New FileInfo(executingAssembly)
        Dim myProjectionPath As String = assemblyFileInfo.DirectoryName
        myProjectionPath = Path.Combine(myProjectionPath, "epsg")
        'Test if the projection file exists
        If Not File.Exists(myProjectionPath) Then
            MessageBox.Show(epsgMsg)
            Return
        Else
            ' The picker starts from the stored UserSettings projection, not from the pending
            ' fields. A choice made earlier in this session but not yet saved is therefore not its
            ' starting point.
            Dim pf As New ProjectionForm(UserSettings.GISProjectionEPSG, UserSettings.GISProjectionName, UserSettings.GISProjectionParams)
            Cursor = Cursors.WaitCursor
            Cursor = Cursors.Default
            If pf.ShowDialog(Me) = DialogResult.OK Then
                txtEPSGLink.Text = String.Format("{0} (EPSG:{1})", pf.EPSGName, pf.EPSG.ToString)
                ' Only the pending fields and the display text change here; Save later writes them
                ' to UserSettings.
                GISProjectionEPSG = pf.EPSG
                GISProjectionName = pf.EPSGName
                GISProjectionParams = pf.EPSGParams
            End If
            pf.Dispose()
        End If
    End Sub

#Region "Settings form load"
    ''' <summary>
    ''' Fills the controls from UserSettings, translating captions first. The table combo is filled
    ''' before its selection is set, because its change handler fills the column combos and selects
    ''' the stored columns.
    ''' </summary>
    Private Sub SettingsForm_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        If Translator.Language <> Language.en Then
            ChangeLanguage() ''Vaihdetaan kieli kun kieli ei ole englanti
        End If

        'Fields/tables/DB information
        cmbTable.Items.Clear()
        cmbTable.Items.Add("<None>")
        For i As Integer = 0 To tableinfos.Count - 1
            Dim columns = tableinfos(i).Split(","c)
            If columns.Length >= 1 Then
                cmbTable.Items.Add(columns(0))
            End If
        Next

        ' A stored table name that is not in the list falls back to index 0, "<None>".
        Dim index As Integer = cmbTable.Items.IndexOf(UserSettings.SavingTable)
        If index = -1 Then index = 0
        If cmbTable.Items.Count >= index + 1 Then
            cmbTable.SelectedIndex = index
            ' Called directly so the column combos are filled for the chosen table and their
            ' stored columns are selected.
            cmbTable_SelectedIndexChanged(Nothing, Nothing) 'To set up table
        End If

        'Datasources
        If Not UserSettings.Datasources Is Nothing Then
            Dim o As Specialized.StringEnumerator = UserSettings.Datasources.GetEnumerator()
            Do While o.MoveNext
                Dim constr As String = o.Current
                ' Stored entries go through the same filtering as added ones: empty, duplicate and
                ' second FentafenMivolor entries are dropped. A later Save then sees a different
                ' count and sets DatasourcesChanged.
                Dim ds As New Datasource(constr, True)
                If Not String.IsNullOrEmpty(ds.AsSimpleConnString) Then
                    Dim exist As Boolean = False
                    For Each d As Datasource In datasources
                        If (d.Equals(ds)) Then
                            exist = True
                            Exit For
                        End If
                    Next
                    If Not exist Then
                        ' Unlike the add button, which checks only the existing entries, this rule
                        ' applies only when the loaded entry itself reports IsFentafenMivolor.
                        If ds.IsFentafenMivolor Then
                            Dim existFentafenDB As Boolean = False
                            For Each d As Datasource In datasources
                                If (d.IsFentafenMivolor()) Then
                                    existFentafenDB = True
                                    Exit For
                                End If
                            Next
                            If Not existFentafenDB Then
                                lbxDatasources.Items.Add(ds.AsVisibleConnString)
                                datasources.Add(ds)
                            End If
                        Else
                            lbxDatasources.Items.Add(ds.AsVisibleConnString)
                            datasources.Add(ds)
                        End If
                    End If
                End If
            Loop
        End If

        'Measurement units
        rdoMeters.Checked = UserSettings.MeasurementUnits = "Meters"
        rdoFeet.Checked = UserSettings.MeasurementUnits = "Feet"

        'Document settings
        chkPrintDisplayProperties.Checked = UserSettings.PrintImageProperties
        chkPrintDisplayVisibleExtent.Checked = UserSettings.PrintImageVisibleExtent
        chkPrintDisplayResults.Checked = UserSettings.PrintMeasurements
        chkPrintDisplayDate.Checked = UserSettings.PrintShootDate

        'Language
        cmbLanguage.SelectedIndex = CInt(Translator.Language)

        'Proxy
        rdoProxyPrivate.Checked = UserSettings.UseProxy
        ' Both options are set, so exactly one is checked whatever UseProxy holds.
        rdoProxyNone.Checked = Not UserSettings.UseProxy
        txtProxyAddress.Text = UserSettings.ProxyAddress
        txtProxyUser.Text = UserSettings.ProxyUser
        txtProxyPassword.Text = UserSettings.ProxyPassword

        'Linking to GIS
        chkSynchronizeViews.Checked = UserSettings.SynchronizeViews
        chkShowVisibleExtent.Checked = UserSettings.ShowVisibleExtent
        chkShowTotalExtent.Checked = UserSettings.ShowTotalExtent

        ' The pending projection starts from the stored values, so Save reports no projection
        ' change unless the picker was used.
        GISProjectionEPSG = UserSettings.GISProjectionEPSG
        GISProjectionName = UserSettings.GISProjectionName
        GISProjectionParams = UserSettings.GISProjectionParams
        ' With the initial field values this would read "Mercator Spheric (EPSG:3785)"; the
        ' projection picker writes the same format.
        txtEPSGLink.Text = String.Format("{0} (EPSG:{1})", GISProjectionName, GISProjectionEPSG.ToString)
        
        ' A stored value other than the three known strings leaves every option unchecked.
        rdoLocationOriginal.Checked = UserSettings.SaveLocationProjection = "Mercator"
        rdoLocationLatLon.Checked = UserSettings.SaveLocationProjection = "WGS84LatLon"
        rdoLocationOther.Checked = UserSettings.SaveLocationProjection = "Other"

        'Overlays
        chkFastObliqueOverlay.Checked = UserSettings.OverlayFaster
        ' The stored count must lie within the up-down control's Minimum and Maximum, since
        ' NumericUpDown throws ArgumentOutOfRangeException otherwise.
        updFastObliqueOverlayNumPoints.Value = UserSettings.OverlayFasterNumPoints
        txtCacheFolder.Text = UserSettings.CacheFolder

        'LogLevel
        Dim index2 As Integer = cmbLogLevel.Items.IndexOf(UserSettings.LogLevel)
        If index2 = -1 Then
            cmbLogLevel.SelectedIndex = 0
        Else
            cmbLogLevel.SelectedIndex = index2
        End If
    End Sub
#End Region

    ''' <summary>
    ''' The license manager's flag is copied whatever its dialog returns, and whatever the Settings
    ''' dialog later returns. Opening the manager again overwrites the earlier value.
    ''' </summary>
    Private Sub btnManageLicenses_Click(sender As System.Object, e As System.EventArgs) Handles btnManageLicenses.Click
        Dim licchooser As New LicenseManager
        Dim dlgResult As DialogResult = licchooser.ShowDialog(Me)
        LicenseListChanged = licchooser.LicenseListChanged
    End Sub

    ''' <summary>
    ''' Only fills the path box; the add button creates the source from it.
    ''' </summary>
    Private Sub btnBrowseFentafenLib_Click(sender As System.Object, e As System.EventArgs) Handles btnBrowseFentafenLib.Click
        Dim dialog As New FolderBrowserDialog
        If dialog.ShowDialog(Me) = DialogResult.OK Then
            txtFentafenLibPath.Text = dialog.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the seven column combos for the selected table. Each starts with "&lt;None&gt;",
    ''' and for index &gt; 0 the columns of tableinfos(index - 1) follow. With the entry
    ''' "Meas,Area,Len" at position 0, choosing index 1 gives "&lt;None&gt;", "Area", "Len" in every
    ''' combo.
    ''' </summary>
    Private Sub cmbTable_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbTable.SelectedIndexChanged
        Dim index As Integer = cmbTable.SelectedIndex
        ' A negative index occurs when the combo has no selection, e.g. right after its items are
        ' cleared.
        If index < 0 Then Return

        cmbFieldArea.Items.Clear()
        cmbFieldBearing.Items.Clear()
        cmbFieldDistance.Items.Clear()
        cmbFieldElevation.Items.Clear()
        cmbFieldHeight.Items.Clear()
        cmbFieldX.Items.Clear()
        cmbFieldY.Items.Clear()

        cmbFieldArea.Items.Add("<None>")
        cmbFieldBearing.Items.Add("<None>")
        cmbFieldDistance.Items.Add("<None>")
        cmbFieldElevation.Items.Add("<None>")
        cmbFieldHeight.Items.Add("<None>")
        cmbFieldX.Items.Add("<None>")
        cmbFieldY.Items.Add("<None>")

        If (index > 0) Then
            Dim columns = tableinfos(index - 1).Split(","c)
            If columns.Length >= 1 Then
                For i As Integer = 1 To columns.Length - 1
                    cmbFieldArea.Items.Add(columns(i))
                    cmbFieldBearing.Items.Add(columns(i))
                    cmbFieldDistance.Items.Add(columns(i))
                    cmbFieldElevation.Items.Add(columns(i))
                    cmbFieldHeight.Items.Add(columns(i))
                    cmbFieldX.Items.Add(columns(i))
                    cmbFieldY.Items.Add(columns(i))
                Next
            End If
        End If

        ' Each combo reselects its stored column by name, so a column of the same name stays
        ' selected even after switching tables. A name that is not present selects "<None>" at
        ' index 0.
        Dim areaIndex = cmbFieldArea.Items.IndexOf(UserSettings.SavingFieldArea)
        Dim bearingIndex = cmbFieldBearing.Items.IndexOf(UserSettings.SavingFieldBearing)
        Dim distanceIndex = cmbFieldDistance.Items.IndexOf(UserSettings.SavingFieldDistance)
        Dim elevationIndex = cmbFieldElevation.Items.IndexOf(UserSettings.SavingFieldElevation)
        Dim heightIndex = cmbFieldHeight.Items.IndexOf(UserSettings.SavingFieldHeight)
        Dim xIndex = cmbFieldX.Items.IndexOf(UserSettings.SavingFieldX)
        Dim yIndex = cmbFieldY.Items.IndexOf(UserSettings.SavingFieldY)

        If areaIndex = -1 Then
            cmbFieldArea.SelectedIndex = 0
        Else
            cmbFieldArea.SelectedIndex = areaIndex
        End If

        If bearingIndex = -1 Then
            cmbFieldBearing.SelectedIndex = 0
        Else
            cmbFieldBearing.SelectedIndex = bearingIndex
        End If

        If distanceIndex = -1 Then
            cmbFieldDistance.SelectedIndex = 0
        Else
            cmbFieldDistance.SelectedIndex = distanceIndex
        End If

        If elevationIndex = -1 Then
            cmbFieldElevation.SelectedIndex = 0
        Else
            cmbFieldElevation.SelectedIndex = elevationIndex
        End If

        If heightIndex = -1 Then
            cmbFieldHeight.SelectedIndex = 0
        Else
            cmbFieldHeight.SelectedIndex = heightIndex
        End If

        If xIndex = -1 Then
            cmbFieldX.SelectedIndex = 0
        Else
            cmbFieldX.SelectedIndex = xIndex
        End If

        If yIndex = -1 Then
            cmbFieldY.SelectedIndex = 0
        Else
            cmbFieldY.SelectedIndex = yIndex
        End If
    End Sub

    ''' /// LANGUAGE
    Public Sub ChangeLanguage()
        ' Applies Translator strings to the form caption, tabs, group boxes, labels, buttons and
        ' options. Values and selections are not touched. Load calls it only when the language is
        ' not English.
        Me.Text = Translator.SettingsFormFentafenURBEXGIS

        btnCancel.Text = Translator.SettingsFormCancel
        btnSave.Text = Translator.SettingsFormSaveChanges

        TabDatasources.Text = Translator.SettingsFormFentafenMIVOLORDatasources
        TabSettings.Text = Translator.SettingsFormSettings
        TabLinking.Text = Translator.SettingsFormLinking
        TabOverlays.Text = Translator.SettingsFormOverlays

        TabPageFentafenMIVOLOR.Text = Translator.SettingsFormFentafenMIVOLOR
        TabPageFentafenSHOT.Text = Translator.SettingsFormFentafenSHOT
        TabPageFentafenLib.Text = Translator.SettingsFormFentafenLocal

        ''Blomurbex/Blomshot
        GroupBox2.Text = Translator.SettingsFormFentafenMIVOLORConnection
        Label1.Text = Translator.SettingsFormUser
        Label2.Text = Translator.SettingsFormPassword
        ' The second connection tab reuses the same user and password strings as the first.
        Label4.Text = Translator.SettingsFormUser
        Label3.Text = Translator.SettingsFormPassword
        Label5.Text = Translator.SettingsFormServer

        ''Blomlib
        Label6.Text = Translator.SettingsFormLibrarypath
        btnBrowseFentafenLib.Text = Translator.SettingsFormBrowse
        btnManageLicenses.Text = Translator.SettingsFormManagelicenses

        btnAddDatasource.Text = Translator.SettingsFormAddDatasource
        GroupBox1.Text = Translator.SettingsFormCurrentloaded
        Label7.Text = Translator.SettingsFormDatasourcepriority

        ''Settings
        GroupBox8.Text = Translator.SettingsFormGeneralsettings
        GroupBox6.Text = Translator.SettingsFormMeasurementunits
        rdoMeters.Text = Translator.SettingsFormMeters
        rdoFeet.Text = Translator.SettingsFormFeet
        GroupBox11.Text = Translator.SettingsFormPrintingsettings
        chkPrintDisplayProperties.Text = Translator.SettingsFormPrintimageproperties
        chkPrintDisplayVisibleExtent.Text = Translator.SettingsFormPrintimagevisibleextent
        chkPrintDisplayDate.Text = Translator.SettingsFormPrintshootdate
        chkPrintDisplayResults.Text = Translator.SettingsFormPrintmeasurements
        GroupBox12.Text = Translator.SettingsFormLanguage
        GroupBox5.Text = Translator.SettingsFormProxysettings
        rdoProxyNone.Text = Translator.SettingsFormDontuse
        rdoProxyPrivate.Text = Translator.SettingsFormUseaprivate
        Label12.Text = Translator.SettingsFormAddress
        Label11.Text = Translator.SettingsFormUser
        Label10.Text = Translator.SettingsFormPassword

        ''Linking
        GroupBox10.Text = Translator.SettingsFormLinkingtoGIS
        chkSynchronizeViews.Text = Translator.SettingsFormSynchronize
        chkShowVisibleExtent.Text = Translator.SettingsFormShowvisibleextent
        chkShowTotalExtent.Text = Translator.SettingsFormShowimagetotalextent
        Label9.Text = Translator.SettingsFormProjectioninthemap
        btnSelectProjection.Text = Translator.SettingsFormSelectprojection
        GroupBox9.Text = Translator.SettingsFormSavelocation
        rdoLocationOriginal.Text = Translator.SettingsForminSphericalMercator
        rdoLocationLatLon.Text = Translator.SettingsForminWGS84
        rdoLocationOther.Text = Translator.SettingsForminselectedmap
        GroupBox13.Text = Translator.SettingsFormOptionsforsaving
        Label13.Text = Translator.SettingsFormTable
        Label14.Text = Translator.SettingsFormColumnforareas
        Label15.Text = Translator.SettingsFormColumnfordistances
        Label17.Text = Translator.SettingsFormColumnforelevations
        Label18.Text = Translator.SettingsFormColumnforXcoords
        Label19.Text = Translator.SettingsFormColumnforYcoords
        Label20.Text = Translator.SettingsFormColumnforbearings

        ''Overlays
        GroupBox7.Text = Translator.SettingsFormOverlaySettings
        chkFastObliqueOverlay.Text = Translator.SettingsFormFasterobliqueoverlays
        lblFastObliqueOverlayNumPoints.Text = Translator.SettingsFormPointsofinterpolation
        lblCacheFolder.Text = Translator.SettingsFormCachefolder
    End Sub

    Private Sub btnOpenLog_Click(sender As Object, e As EventArgs) Handles btnOpenLog.Click
        ' Opens the log through Logger; no setting or flag changes.
        Logger.OpenFile()
    End Sub

End Class
