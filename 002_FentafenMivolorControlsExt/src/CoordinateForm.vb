' A modal dialog for editing one point: two text boxes carry the latitude (the Y value) and the
' longitude (the X value) of a Coordinates object, and a button opens ProjectionForm to pick its
' EPSG code, name and parameters. Each text change is parsed at once and written into the held
' Coordinates, with an error mark on a box that does not parse. The OK button is enabled only
' while neither box carries an error. Callers construct the form with a coordinate, call ShowForm,
' and on True read the result through GetData or Coordinates.
Imports System.Windows.Forms

Friend Class CoordinateForm
    ''' <summary>
    ''' Starts as a fresh object so the parameterless constructor leaves the form usable; it is
    ''' replaced by the caller's object when an argument of type Coordinates is passed.
    ''' </summary>
    Private _coordinates As New Coordinates

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Public Sub New(ByVal coordinate As Object)
        ' Runs the designer setup first, because every control used below must already exist.
        MyClass.New()

        If Translator.Language <> Language.en Then
            ChangeLanguage()
        End If

        Try
            ' Any other argument, including Nothing, keeps the default coordinates and leaves both
            ' boxes empty.
            If TypeOf coordinate Is Coordinates Then
                _coordinates = DirectCast(coordinate, Coordinates)
                txtLat.Text = _coordinates.Y.ToString
                txtLon.Text = _coordinates.X.ToString
                ' The handlers are called directly so that the error marks, the OK button and the
                ' stored X and Y match the loaded text even where assigning Text raises no change
                ' event.
                txtLat_TextChanged(txtLat, New System.EventArgs)
                txtLon_TextChanged(txtLon, New System.EventArgs)

                ' Shows the name followed by the code, e.g. WGS 84 (EPSG:4326).
                txtEPSGLink.Text = String.Format("{0} (EPSG:{1})", _coordinates.EPSGName, _coordinates.EPSG)
            End If
        Catch
        End Try
    End Sub

    Public Function ShowForm() As Boolean
        If ShowDialog() = Windows.Forms.DialogResult.OK Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function GetData() As Object
        Return Me.Coordinates
    End Function

    Public Sub ChangeLanguage()
        Me.Text = Translator.CoordinateFormCaption
        label1.Text = Translator.CoordinateFormlabel1
        label2.Text = Translator.CoordinateFormlabel2

        btnSelectProj.Text = Translator.CoordinateFormbtnSelectProj
        btnOK.Text = Translator.CoordinateFormbtnOK
        btnCancel.Text = Translator.CoordinateFormbtnCancel
    End Sub

    Public ReadOnly Property Coordinates() As Coordinates
        Get
            Return _coordinates
        End Get
    End Property

    Private Sub txtLon_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtLon.TextChanged
        Dim dLon As Double

        ' TryParse uses the current culture, so the decimal separator typed must match it; a
        ' failed parse keeps the last good X in the coordinates.
        If Double.TryParse(txtLon.Text, dLon) = False Then
            errorProvider1.SetError(txtLon, Translator.CoordinateForm1)
            btnOK.Enabled = False
        Else
            errorProvider1.SetError(txtLon, "")
            _coordinates.X = dLon

            ' OK is re-enabled only if the latitude box has no pending error, so both fields must
            ' parse.
            If errorProvider1.GetError(txtLat) = "" Then
                btnOK.Enabled = True
            End If
        End If
    End Sub

    Private Sub txtLat_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtLat.TextChanged
        Dim dLat As Double

        If Double.TryParse(txtLat.Text, dLat) = False Then
            errorProvider1.SetError(txtLat, Translator.CoordinateForm1)
            btnOK.Enabled = False
        Else
            errorProvider1.SetError(txtLat, "")
            _coordinates.Y = dLat

            If errorProvider1.GetError(txtLon) = "" Then
                btnOK.Enabled = True
            End If

        End If
        
    End Sub

    Private Sub btnSelectProj_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSelectProj.Click
        Dim strEPSGFileMissing As String = Translator.OptionsForm4 'Required file "epsg" was missing.  The application will not work properly without this file.

        'ensure file exists, if not disallow selection of projections
        Dim strAssemblyFileName As String = System.Reflection.Assembly.GetExecutingAssembly().Location
        Dim fiAsm As New System.IO.FileInfo(strAssemblyFileName)
        Dim strEPSGFileName As String = fiAsm.DirectoryName
        strEPSGFileName = System.IO.Path.Combine(strEPSGFileName, "epsg")
        ' The projection list needs a file named epsg beside the running assembly; without it the
        ' dialog is not opened and the coordinates keep their projection.
        If Not System.IO.File.Exists(strEPSGFileName) Then
            MessageBox.Show(strEPSGFileMissing)
            Return
        End If

        ' Seeded with the current code, name and parameters so the list can start from the present
        ' projection.
        Dim listForm As New ProjectionForm(_coordinates.EPSG, _coordinates.EPSGName, _coordinates.EPSGParams)

        Me.Cursor = Cursors.WaitCursor

        Me.Cursor = Cursors.Default

        ' Only OK copies the code, name and parameters back; Cancel leaves both the label and the
        ' coordinates unchanged.
        If listForm.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            txtEPSGLink.Text = String.Format("{0} (EPSG:{1})", listForm.EPSGName, listForm.EPSG)
            _coordinates.EPSG = listForm.EPSG
            _coordinates.EPSGName = listForm.EPSGName
            _coordinates.EPSGParams = listForm.EPSGParams
        End If
        listForm.Dispose()
    End Sub

End Class
