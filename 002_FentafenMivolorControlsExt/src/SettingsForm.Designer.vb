<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SettingsForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SettingsForm))
        Me.TabGISSettings = New System.Windows.Forms.TabControl()
        Me.TabDatasources = New System.Windows.Forms.TabPage()
        Me.btnAddDatasource = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPageFentafenMIVOLOR = New System.Windows.Forms.TabPage()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.txtFentafenMIVOLORPwd = New System.Windows.Forms.TextBox()
        Me.txtFentafenMIVOLORUser = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.TabPageFentafenSHOT = New System.Windows.Forms.TabPage()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtFentafenSHOTServer = New System.Windows.Forms.TextBox()
        Me.txtFentafenSHOTPwd = New System.Windows.Forms.TextBox()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.txtFentafenSHOTUser = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TabPageFentafenLib = New System.Windows.Forms.TabPage()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.btnManageLicenses = New System.Windows.Forms.Button()
        Me.btnBrowseFentafenLib = New System.Windows.Forms.Button()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtFentafenLibPath = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.btnRemoveDatasource = New System.Windows.Forms.Button()
        Me.btnPriorityDown = New System.Windows.Forms.Button()
        Me.btnPriorityUp = New System.Windows.Forms.Button()
        Me.lbxDatasources = New System.Windows.Forms.ListBox()
        Me.TabSettings = New System.Windows.Forms.TabPage()
        Me.GroupBox8 = New System.Windows.Forms.GroupBox()
        Me.GroupBox14 = New System.Windows.Forms.GroupBox()
        Me.btnOpenLog = New System.Windows.Forms.Button()
        Me.cmbLogLevel = New System.Windows.Forms.ComboBox()
        Me.GroupBox12 = New System.Windows.Forms.GroupBox()
        Me.cmbLanguage = New System.Windows.Forms.ComboBox()
        Me.GroupBox11 = New System.Windows.Forms.GroupBox()
        Me.chkPrintDisplayProperties = New System.Windows.Forms.CheckBox()
        Me.chkPrintDisplayVisibleExtent = New System.Windows.Forms.CheckBox()
        Me.chkPrintDisplayResults = New System.Windows.Forms.CheckBox()
        Me.chkPrintDisplayDate = New System.Windows.Forms.CheckBox()
        Me.GroupBox6 = New System.Windows.Forms.GroupBox()
        Me.rdoMeters = New System.Windows.Forms.RadioButton()
        Me.rdoFeet = New System.Windows.Forms.RadioButton()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.rdoProxyPrivate = New System.Windows.Forms.RadioButton()
        Me.rdoProxyNone = New System.Windows.Forms.RadioButton()
        Me.txtProxyPassword = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtProxyUser = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtProxyAddress = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.TabLinking = New System.Windows.Forms.TabPage()
        Me.GroupBox10 = New System.Windows.Forms.GroupBox()
        Me.btnSelectProjection = New System.Windows.Forms.Button()
        Me.GroupBox13 = New System.Windows.Forms.GroupBox()
        Me.cmbFieldBearing = New System.Windows.Forms.ComboBox()
        Me.cmbFieldY = New System.Windows.Forms.ComboBox()
        Me.cmbFieldX = New System.Windows.Forms.ComboBox()
        Me.cmbFieldElevation = New System.Windows.Forms.ComboBox()
        Me.cmbFieldHeight = New System.Windows.Forms.ComboBox()
        Me.cmbFieldDistance = New System.Windows.Forms.ComboBox()
        Me.cmbFieldArea = New System.Windows.Forms.ComboBox()
        Me.cmbTable = New System.Windows.Forms.ComboBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.chkShowVisibleExtent = New System.Windows.Forms.CheckBox()
        Me.chkSynchronizeViews = New System.Windows.Forms.CheckBox()
        Me.chkShowTotalExtent = New System.Windows.Forms.CheckBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtEPSGLink = New System.Windows.Forms.TextBox()
        Me.GroupBox9 = New System.Windows.Forms.GroupBox()
        Me.rdoLocationLatLon = New System.Windows.Forms.RadioButton()
        Me.rdoLocationOther = New System.Windows.Forms.RadioButton()
        Me.rdoLocationOriginal = New System.Windows.Forms.RadioButton()
        Me.TabOverlays = New System.Windows.Forms.TabPage()
        Me.GroupBox7 = New System.Windows.Forms.GroupBox()
        Me.lblCacheFolder = New System.Windows.Forms.Label()
        Me.txtCacheFolder = New System.Windows.Forms.TextBox()
        Me.updFastObliqueOverlayNumPoints = New System.Windows.Forms.NumericUpDown()
        Me.btnBrowseIconCacheFolder = New System.Windows.Forms.Button()
        Me.lblFastObliqueOverlayNumPoints = New System.Windows.Forms.Label()
        Me.chkFastObliqueOverlay = New System.Windows.Forms.CheckBox()
        Me.TabImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.PictureBox3 = New System.Windows.Forms.PictureBox()
        Me.TabGISSettings.SuspendLayout
        Me.TabDatasources.SuspendLayout
        Me.TabControl1.SuspendLayout
        Me.TabPageFentafenMIVOLOR.SuspendLayout
        Me.GroupBox2.SuspendLayout
        CType(Me.PictureBox1,System.ComponentModel.ISupportInitialize).BeginInit
        Me.TabPageFentafenSHOT.SuspendLayout
        Me.GroupBox3.SuspendLayout
        CType(Me.PictureBox2,System.ComponentModel.ISupportInitialize).BeginInit
        Me.TabPageFentafenLib.SuspendLayout
        Me.GroupBox4.SuspendLayout
        Me.GroupBox1.SuspendLayout
        Me.TabSettings.SuspendLayout
        Me.GroupBox8.SuspendLayout
        Me.GroupBox14.SuspendLayout
        Me.GroupBox12.SuspendLayout
        Me.GroupBox11.SuspendLayout
        Me.GroupBox6.SuspendLayout
        Me.GroupBox5.SuspendLayout
        Me.TabLinking.SuspendLayout
        Me.GroupBox10.SuspendLayout
        Me.GroupBox13.SuspendLayout
        Me.GroupBox9.SuspendLayout
        Me.TabOverlays.SuspendLayout
        Me.GroupBox7.SuspendLayout
        CType(Me.updFastObliqueOverlayNumPoints,System.ComponentModel.ISupportInitialize).BeginInit
        CType(Me.PictureBox3,System.ComponentModel.ISupportInitialize).BeginInit
        Me.SuspendLayout
        '
        'TabGISSettings
        '
        Me.TabGISSettings.Controls.Add(Me.TabDatasources)
        Me.TabGISSettings.Controls.Add(Me.TabSettings)
        Me.TabGISSettings.Controls.Add(Me.TabLinking)
        Me.TabGISSettings.Controls.Add(Me.TabOverlays)
        Me.TabGISSettings.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.TabGISSettings.ImageList = Me.TabImageList
        Me.TabGISSettings.ItemSize = New System.Drawing.Size(121, 36)
        Me.TabGISSettings.Location = New System.Drawing.Point(6, 12)
        Me.TabGISSettings.Name = "TabGISSettings"
        Me.TabGISSettings.SelectedIndex = 0
        Me.TabGISSettings.Size = New System.Drawing.Size(760, 375)
        Me.TabGISSettings.SizeMode = System.Windows.Forms.TabSizeMode.FillToRight
        Me.TabGISSettings.TabIndex = 0
        '
        'TabDatasources
        '
        Me.TabDatasources.Controls.Add(Me.btnAddDatasource)
        Me.TabDatasources.Controls.Add(Me.TabControl1)
        Me.TabDatasources.Controls.Add(Me.GroupBox1)
        Me.TabDatasources.ImageIndex = 0
        Me.TabDatasources.Location = New System.Drawing.Point(4, 40)
        Me.TabDatasources.Name = "TabDatasources"
        Me.TabDatasources.Padding = New System.Windows.Forms.Padding(3, 3, 8, 3)
        Me.TabDatasources.Size = New System.Drawing.Size(752, 331)
        Me.TabDatasources.TabIndex = 0
        Me.TabDatasources.Text = "FentafenMIVOLOR Datasources"
        Me.TabDatasources.UseVisualStyleBackColor = true
        '
        'btnAddDatasource
        '
        Me.btnAddDatasource.Image = CType(resources.GetObject("btnAddDatasource.Image"),System.Drawing.Image)
        Me.btnAddDatasource.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnAddDatasource.Location = New System.Drawing.Point(178, 264)
        Me.btnAddDatasource.Name = "btnAddDatasource"
        Me.btnAddDatasource.Size = New System.Drawing.Size(186, 40)
        Me.btnAddDatasource.TabIndex = 6
        Me.btnAddDatasource.Text = "Add Datasource"
        Me.btnAddDatasource.UseVisualStyleBackColor = true
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPageFentafenMIVOLOR)
        Me.TabControl1.Controls.Add(Me.TabPageFentafenSHOT)
        Me.TabControl1.Controls.Add(Me.TabPageFentafenLib)
        Me.TabControl1.Location = New System.Drawing.Point(19, 19)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(345, 239)
        Me.TabControl1.TabIndex = 8
        '
        'TabPageFentafenMIVOLOR
        '
        Me.TabPageFentafenMIVOLOR.Controls.Add(Me.GroupBox2)
        Me.TabPageFentafenMIVOLOR.Location = New System.Drawing.Point(4, 25)
        Me.TabPageFentafenMIVOLOR.Name = "TabPageFentafenMIVOLOR"
        Me.TabPageFentafenMIVOLOR.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageFentafenMIVOLOR.Size = New System.Drawing.Size(337, 210)
        Me.TabPageFentafenMIVOLOR.TabIndex = 0
        Me.TabPageFentafenMIVOLOR.Text = "FentafenMIVOLOR"
        Me.TabPageFentafenMIVOLOR.UseVisualStyleBackColor = true
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.txtFentafenMIVOLORPwd)
        Me.GroupBox2.Controls.Add(Me.txtFentafenMIVOLORUser)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Controls.Add(Me.PictureBox1)
        Me.GroupBox2.Location = New System.Drawing.Point(13, 15)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(311, 171)
        Me.GroupBox2.TabIndex = 3
        Me.GroupBox2.TabStop = false
        Me.GroupBox2.Text = "FentafenMIVOLOR Connection"
        '
        'txtFentafenMIVOLORPwd
        '
        Me.txtFentafenMIVOLORPwd.Location = New System.Drawing.Point(96, 109)
        Me.txtFentafenMIVOLORPwd.Name = "txtFentafenMIVOLORPwd"
        Me.txtFentafenMIVOLORPwd.Size = New System.Drawing.Size(191, 22)
        Me.txtFentafenMIVOLORPwd.TabIndex = 5
        Me.txtFentafenMIVOLORPwd.UseSystemPasswordChar = true
        '
        'txtFentafenMIVOLORUser
        '
        Me.txtFentafenMIVOLORUser.Location = New System.Drawing.Point(96, 75)
        Me.txtFentafenMIVOLORUser.Name = "txtFentafenMIVOLORUser"
        Me.txtFentafenMIVOLORUser.Size = New System.Drawing.Size(191, 22)
        Me.txtFentafenMIVOLORUser.TabIndex = 4
        '
        'Label2
        '
        Me.Label2.AutoSize = true
        Me.Label2.Location = New System.Drawing.Point(19, 112)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(69, 16)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Password:"
        '
        'Label1
        '
        Me.Label1.AutoSize = true
        Me.Label1.Location = New System.Drawing.Point(19, 78)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(39, 16)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "User:"
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"),System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(164, 21)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(128, 37)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 1
        Me.PictureBox1.TabStop = false
        '
        'TabPageFentafenSHOT
        '
        Me.TabPageFentafenSHOT.Controls.Add(Me.GroupBox3)
        Me.TabPageFentafenSHOT.Location = New System.Drawing.Point(4, 25)
        Me.TabPageFentafenSHOT.Name = "TabPageFentafenSHOT"
        Me.TabPageFentafenSHOT.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageFentafenSHOT.Size = New System.Drawing.Size(337, 210)
        Me.TabPageFentafenSHOT.TabIndex = 1
        Me.TabPageFentafenSHOT.Text = "FentafenSHOT"
        Me.TabPageFentafenSHOT.UseVisualStyleBackColor = true
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Label5)
        Me.GroupBox3.Controls.Add(Me.txtFentafenSHOTServer)
        Me.GroupBox3.Controls.Add(Me.txtFentafenSHOTPwd)
        Me.GroupBox3.Controls.Add(Me.PictureBox2)
        Me.GroupBox3.Controls.Add(Me.txtFentafenSHOTUser)
        Me.GroupBox3.Controls.Add(Me.Label3)
        Me.GroupBox3.Controls.Add(Me.Label4)
        Me.GroupBox3.Location = New System.Drawing.Point(13, 15)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(311, 171)
        Me.GroupBox3.TabIndex = 7
        Me.GroupBox3.TabStop = false
        Me.GroupBox3.Text = "FentafenSHOT Connection"
        '
        'Label5
        '
        Me.Label5.AutoSize = true
        Me.Label5.Location = New System.Drawing.Point(21, 131)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(48, 16)
        Me.Label5.TabIndex = 7
        Me.Label5.Text = "Server:"
        '
        'txtFentafenSHOTServer
        '
        Me.txtFentafenSHOTServer.Location = New System.Drawing.Point(96, 128)
        Me.txtFentafenSHOTServer.Name = "txtFentafenSHOTServer"
        Me.txtFentafenSHOTServer.Size = New System.Drawing.Size(191, 22)
        Me.txtFentafenSHOTServer.TabIndex = 6
        '
        'txtFentafenSHOTPwd
        '
        Me.txtFentafenSHOTPwd.Location = New System.Drawing.Point(96, 91)
        Me.txtFentafenSHOTPwd.Name = "txtFentafenSHOTPwd"
        Me.txtFentafenSHOTPwd.Size = New System.Drawing.Size(191, 22)
        Me.txtFentafenSHOTPwd.TabIndex = 5
        Me.txtFentafenSHOTPwd.UseSystemPasswordChar = true
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = CType(resources.GetObject("PictureBox2.Image"),System.Drawing.Image)
        Me.PictureBox2.Location = New System.Drawing.Point(164, 21)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(123, 30)
        Me.PictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox2.TabIndex = 2
        Me.PictureBox2.TabStop = false
        '
        'txtFentafenSHOTUser
        '
        Me.txtFentafenSHOTUser.Location = New System.Drawing.Point(96, 57)
        Me.txtFentafenSHOTUser.Name = "txtFentafenSHOTUser"
        Me.txtFentafenSHOTUser.Size = New System.Drawing.Size(191, 22)
        Me.txtFentafenSHOTUser.TabIndex = 4
        '
        'Label3
        '
        Me.Label3.AutoSize = true
        Me.Label3.Location = New System.Drawing.Point(19, 94)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(69, 16)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "Password:"
        '
        'Label4
        '
        Me.Label4.AutoSize = true
        Me.Label4.Location = New System.Drawing.Point(19, 60)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(39, 16)
        Me.Label4.TabIndex = 2
        Me.Label4.Text = "User:"
        '
        'TabPageFentafenLib
        '
        Me.TabPageFentafenLib.Controls.Add(Me.GroupBox4)
        Me.TabPageFentafenLib.Location = New System.Drawing.Point(4, 25)
        Me.TabPageFentafenLib.Name = "TabPageFentafenLib"
        Me.TabPageFentafenLib.Size = New System.Drawing.Size(337, 210)
        Me.TabPageFentafenLib.TabIndex = 2
        Me.TabPageFentafenLib.Text = "Fentafen Local Library"
        Me.TabPageFentafenLib.UseVisualStyleBackColor = true
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.btnManageLicenses)
        Me.GroupBox4.Controls.Add(Me.btnBrowseFentafenLib)
        Me.GroupBox4.Controls.Add(Me.Label6)
        Me.GroupBox4.Controls.Add(Me.txtFentafenLibPath)
        Me.GroupBox4.Location = New System.Drawing.Point(13, 15)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(311, 182)
        Me.GroupBox4.TabIndex = 9
        Me.GroupBox4.TabStop = false
        Me.GroupBox4.Text = "Fentafen Local Library"
        '
        'btnManageLicenses
        '
        Me.btnManageLicenses.Image = CType(resources.GetObject("btnManageLicenses.Image"),System.Drawing.Image)
        Me.btnManageLicenses.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnManageLicenses.Location = New System.Drawing.Point(78, 129)
        Me.btnManageLicenses.Name = "btnManageLicenses"
        Me.btnManageLicenses.Size = New System.Drawing.Size(208, 38)
        Me.btnManageLicenses.TabIndex = 3
        Me.btnManageLicenses.Text = "Manage licenses..."
        Me.btnManageLicenses.UseVisualStyleBackColor = true
        '
        'btnBrowseFentafenLib
        '
        Me.btnBrowseFentafenLib.Image = CType(resources.GetObject("btnBrowseFentafenLib.Image"),System.Drawing.Image)
        Me.btnBrowseFentafenLib.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnBrowseFentafenLib.Location = New System.Drawing.Point(78, 85)
        Me.btnBrowseFentafenLib.Name = "btnBrowseFentafenLib"
        Me.btnBrowseFentafenLib.Size = New System.Drawing.Size(208, 38)
        Me.btnBrowseFentafenLib.TabIndex = 2
        Me.btnBrowseFentafenLib.Text = "Browse..."
        Me.btnBrowseFentafenLib.UseVisualStyleBackColor = true
        '
        'Label6
        '
        Me.Label6.AutoSize = true
        Me.Label6.Location = New System.Drawing.Point(15, 31)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(76, 16)
        Me.Label6.TabIndex = 1
        Me.Label6.Text = "Library path"
        '
        'txtFentafenLibPath
        '
        Me.txtFentafenLibPath.Location = New System.Drawing.Point(17, 51)
        Me.txtFentafenLibPath.Name = "txtFentafenLibPath"
        Me.txtFentafenLibPath.Size = New System.Drawing.Size(269, 22)
        Me.txtFentafenLibPath.TabIndex = 0
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.btnRemoveDatasource)
        Me.GroupBox1.Controls.Add(Me.btnPriorityDown)
        Me.GroupBox1.Controls.Add(Me.btnPriorityUp)
        Me.GroupBox1.Controls.Add(Me.lbxDatasources)
        Me.GroupBox1.Location = New System.Drawing.Point(384, 19)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(357, 307)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = false
        Me.GroupBox1.Text = "Current loaded datasources"
        '
        'Label7
        '
        Me.Label7.AutoSize = true
        Me.Label7.Location = New System.Drawing.Point(12, 27)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(117, 16)
        Me.Label7.TabIndex = 4
        Me.Label7.Text = "Datasource priority"
        '
        'btnRemoveDatasource
        '
        Me.btnRemoveDatasource.Enabled = false
        Me.btnRemoveDatasource.Image = CType(resources.GetObject("btnRemoveDatasource.Image"),System.Drawing.Image)
        Me.btnRemoveDatasource.Location = New System.Drawing.Point(311, 251)
        Me.btnRemoveDatasource.Name = "btnRemoveDatasource"
        Me.btnRemoveDatasource.Size = New System.Drawing.Size(40, 39)
        Me.btnRemoveDatasource.TabIndex = 3
        Me.btnRemoveDatasource.UseVisualStyleBackColor = true
        '
        'btnPriorityDown
        '
        Me.btnPriorityDown.Enabled = false
        Me.btnPriorityDown.Image = CType(resources.GetObject("btnPriorityDown.Image"),System.Drawing.Image)
        Me.btnPriorityDown.Location = New System.Drawing.Point(311, 95)
        Me.btnPriorityDown.Name = "btnPriorityDown"
        Me.btnPriorityDown.Size = New System.Drawing.Size(40, 39)
        Me.btnPriorityDown.TabIndex = 2
        Me.btnPriorityDown.UseVisualStyleBackColor = true
        '
        'btnPriorityUp
        '
        Me.btnPriorityUp.Enabled = false
        Me.btnPriorityUp.Image = CType(resources.GetObject("btnPriorityUp.Image"),System.Drawing.Image)
        Me.btnPriorityUp.Location = New System.Drawing.Point(311, 46)
        Me.btnPriorityUp.Name = "btnPriorityUp"
        Me.btnPriorityUp.Size = New System.Drawing.Size(40, 39)
        Me.btnPriorityUp.TabIndex = 1
        Me.btnPriorityUp.UseVisualStyleBackColor = true
        '
        'lbxDatasources
        '
        Me.lbxDatasources.FormattingEnabled = true
        Me.lbxDatasources.ImeMode = System.Windows.Forms.ImeMode.Off
        Me.lbxDatasources.ItemHeight = 16
        Me.lbxDatasources.Location = New System.Drawing.Point(15, 46)
        Me.lbxDatasources.Name = "lbxDatasources"
        Me.lbxDatasources.ScrollAlwaysVisible = true
        Me.lbxDatasources.Size = New System.Drawing.Size(290, 244)
        Me.lbxDatasources.TabIndex = 0
        '
        'TabSettings
        '
        Me.TabSettings.Controls.Add(Me.GroupBox8)
        Me.TabSettings.ImageIndex = 1
        Me.TabSettings.Location = New System.Drawing.Point(4, 40)
        Me.TabSettings.Name = "TabSettings"
        Me.TabSettings.Padding = New System.Windows.Forms.Padding(3)
        Me.TabSettings.Size = New System.Drawing.Size(752, 331)
        Me.TabSettings.TabIndex = 1
        Me.TabSettings.Text = "Settings"
        Me.TabSettings.UseVisualStyleBackColor = true
        '
        'GroupBox8
        '
        Me.GroupBox8.Controls.Add(Me.GroupBox14)
        Me.GroupBox8.Controls.Add(Me.GroupBox12)
        Me.GroupBox8.Controls.Add(Me.GroupBox11)
        Me.GroupBox8.Controls.Add(Me.GroupBox6)
        Me.GroupBox8.Controls.Add(Me.GroupBox5)
        Me.GroupBox8.Location = New System.Drawing.Point(16, 16)
        Me.GroupBox8.Name = "GroupBox8"
        Me.GroupBox8.Size = New System.Drawing.Size(718, 309)
        Me.GroupBox8.TabIndex = 7
        Me.GroupBox8.TabStop = false
        Me.GroupBox8.Text = "General settings"
        '
        'GroupBox14
        '
        Me.GroupBox14.Controls.Add(Me.btnOpenLog)
        Me.GroupBox14.Controls.Add(Me.cmbLogLevel)
        Me.GroupBox14.Location = New System.Drawing.Point(21, 239)
        Me.GroupBox14.Name = "GroupBox14"
        Me.GroupBox14.Size = New System.Drawing.Size(284, 58)
        Me.GroupBox14.TabIndex = 13
        Me.GroupBox14.TabStop = false
        Me.GroupBox14.Text = "Log level"
        '
        'btnOpenLog
        '
        Me.btnOpenLog.Location = New System.Drawing.Point(194, 17)
        Me.btnOpenLog.Name = "btnOpenLog"
        Me.btnOpenLog.Size = New System.Drawing.Size(84, 31)
        Me.btnOpenLog.TabIndex = 2
        Me.btnOpenLog.Text = "Open log"
        Me.btnOpenLog.UseVisualStyleBackColor = true
        '
        'cmbLogLevel
        '
        Me.cmbLogLevel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbLogLevel.FormattingEnabled = true
        Me.cmbLogLevel.Items.AddRange(New Object() {"None", "Information", "Warning", "Error"})
        Me.cmbLogLevel.Location = New System.Drawing.Point(22, 21)
        Me.cmbLogLevel.Name = "cmbLogLevel"
        Me.cmbLogLevel.Size = New System.Drawing.Size(150, 24)
        Me.cmbLogLevel.TabIndex = 1
        '
        'GroupBox12
        '
        Me.GroupBox12.Controls.Add(Me.cmbLanguage)
        Me.GroupBox12.Location = New System.Drawing.Point(329, 26)
        Me.GroupBox12.Name = "GroupBox12"
        Me.GroupBox12.Size = New System.Drawing.Size(364, 71)
        Me.GroupBox12.TabIndex = 12
        Me.GroupBox12.TabStop = false
        Me.GroupBox12.Text = "Language"
        '
        'cmbLanguage
        '
        Me.cmbLanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbLanguage.FormattingEnabled = true
        Me.cmbLanguage.Items.AddRange(New Object() {"English", "Español", "Deutsch", "Français", "Italiano", "Nederlands", "Portugués", "Dansk", "Norsk", "Suomi", "Româna"})
        Me.cmbLanguage.Location = New System.Drawing.Point(32, 27)
        Me.cmbLanguage.Name = "cmbLanguage"
        Me.cmbLanguage.Size = New System.Drawing.Size(299, 24)
        Me.cmbLanguage.TabIndex = 1
        '
        'GroupBox11
        '
        Me.GroupBox11.Controls.Add(Me.chkPrintDisplayProperties)
        Me.GroupBox11.Controls.Add(Me.chkPrintDisplayVisibleExtent)
        Me.GroupBox11.Controls.Add(Me.chkPrintDisplayResults)
        Me.GroupBox11.Controls.Add(Me.chkPrintDisplayDate)
        Me.GroupBox11.Location = New System.Drawing.Point(21, 105)
        Me.GroupBox11.Name = "GroupBox11"
        Me.GroupBox11.Size = New System.Drawing.Size(284, 131)
        Me.GroupBox11.TabIndex = 11
        Me.GroupBox11.TabStop = false
        Me.GroupBox11.Text = "Printing settings"
        '
        'chkPrintDisplayProperties
        '
        Me.chkPrintDisplayProperties.AutoSize = true
        Me.chkPrintDisplayProperties.Location = New System.Drawing.Point(28, 24)
        Me.chkPrintDisplayProperties.Name = "chkPrintDisplayProperties"
        Me.chkPrintDisplayProperties.Size = New System.Drawing.Size(154, 20)
        Me.chkPrintDisplayProperties.TabIndex = 7
        Me.chkPrintDisplayProperties.Text = "Print image properties"
        Me.chkPrintDisplayProperties.UseVisualStyleBackColor = true
        '
        'chkPrintDisplayVisibleExtent
        '
        Me.chkPrintDisplayVisibleExtent.AutoSize = true
        Me.chkPrintDisplayVisibleExtent.Location = New System.Drawing.Point(28, 50)
        Me.chkPrintDisplayVisibleExtent.Name = "chkPrintDisplayVisibleExtent"
        Me.chkPrintDisplayVisibleExtent.Size = New System.Drawing.Size(172, 20)
        Me.chkPrintDisplayVisibleExtent.TabIndex = 10
        Me.chkPrintDisplayVisibleExtent.Text = "Print image visible extent"
        Me.chkPrintDisplayVisibleExtent.UseVisualStyleBackColor = true
        '
        'chkPrintDisplayResults
        '
        Me.chkPrintDisplayResults.AutoSize = true
        Me.chkPrintDisplayResults.Location = New System.Drawing.Point(28, 102)
        Me.chkPrintDisplayResults.Name = "chkPrintDisplayResults"
        Me.chkPrintDisplayResults.Size = New System.Drawing.Size(144, 20)
        Me.chkPrintDisplayResults.TabIndex = 8
        Me.chkPrintDisplayResults.Text = "Print measurements"
        Me.chkPrintDisplayResults.UseVisualStyleBackColor = true
        '
        'chkPrintDisplayDate
        '
        Me.chkPrintDisplayDate.AutoSize = true
        Me.chkPrintDisplayDate.Location = New System.Drawing.Point(28, 76)
        Me.chkPrintDisplayDate.Name = "chkPrintDisplayDate"
        Me.chkPrintDisplayDate.Size = New System.Drawing.Size(119, 20)
        Me.chkPrintDisplayDate.TabIndex = 9
        Me.chkPrintDisplayDate.Text = "Print shoot date"
        Me.chkPrintDisplayDate.UseVisualStyleBackColor = true
        '
        'GroupBox6
        '
        Me.GroupBox6.Controls.Add(Me.rdoMeters)
        Me.GroupBox6.Controls.Add(Me.rdoFeet)
        Me.GroupBox6.Location = New System.Drawing.Point(21, 24)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(284, 73)
        Me.GroupBox6.TabIndex = 6
        Me.GroupBox6.TabStop = false
        Me.GroupBox6.Text = "Measurement units"
        '
        'rdoMeters
        '
        Me.rdoMeters.AutoSize = true
        Me.rdoMeters.Checked = true
        Me.rdoMeters.Location = New System.Drawing.Point(28, 18)
        Me.rdoMeters.Name = "rdoMeters"
        Me.rdoMeters.Size = New System.Drawing.Size(66, 20)
        Me.rdoMeters.TabIndex = 3
        Me.rdoMeters.TabStop = true
        Me.rdoMeters.Text = "Meters"
        Me.rdoMeters.UseVisualStyleBackColor = true
        '
        'rdoFeet
        '
        Me.rdoFeet.AutoSize = true
        Me.rdoFeet.Location = New System.Drawing.Point(28, 44)
        Me.rdoFeet.Name = "rdoFeet"
        Me.rdoFeet.Size = New System.Drawing.Size(52, 20)
        Me.rdoFeet.TabIndex = 4
        Me.rdoFeet.Text = "Feet"
        Me.rdoFeet.UseVisualStyleBackColor = true
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.rdoProxyPrivate)
        Me.GroupBox5.Controls.Add(Me.rdoProxyNone)
        Me.GroupBox5.Controls.Add(Me.txtProxyPassword)
        Me.GroupBox5.Controls.Add(Me.Label10)
        Me.GroupBox5.Controls.Add(Me.txtProxyUser)
        Me.GroupBox5.Controls.Add(Me.Label11)
        Me.GroupBox5.Controls.Add(Me.txtProxyAddress)
        Me.GroupBox5.Controls.Add(Me.Label12)
        Me.GroupBox5.Location = New System.Drawing.Point(329, 105)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(364, 192)
        Me.GroupBox5.TabIndex = 5
        Me.GroupBox5.TabStop = false
        Me.GroupBox5.Text = "Proxy settings"
        '
        'rdoProxyPrivate
        '
        Me.rdoProxyPrivate.AutoSize = true
        Me.rdoProxyPrivate.Location = New System.Drawing.Point(32, 59)
        Me.rdoProxyPrivate.Name = "rdoProxyPrivate"
        Me.rdoProxyPrivate.Size = New System.Drawing.Size(175, 20)
        Me.rdoProxyPrivate.TabIndex = 43
        Me.rdoProxyPrivate.Text = "Use a private proxy server"
        Me.rdoProxyPrivate.UseVisualStyleBackColor = true
        '
        'rdoProxyNone
        '
        Me.rdoProxyNone.AutoSize = true
        Me.rdoProxyNone.Checked = true
        Me.rdoProxyNone.Location = New System.Drawing.Point(32, 35)
        Me.rdoProxyNone.Name = "rdoProxyNone"
        Me.rdoProxyNone.Size = New System.Drawing.Size(171, 20)
        Me.rdoProxyNone.TabIndex = 42
        Me.rdoProxyNone.TabStop = true
        Me.rdoProxyNone.Text = "Dont´t use a proxy server"
        Me.rdoProxyNone.UseVisualStyleBackColor = true
        '
        'txtProxyPassword
        '
        Me.txtProxyPassword.Enabled = false
        Me.txtProxyPassword.Location = New System.Drawing.Point(141, 136)
        Me.txtProxyPassword.Name = "txtProxyPassword"
        Me.txtProxyPassword.Size = New System.Drawing.Size(190, 22)
        Me.txtProxyPassword.TabIndex = 41
        Me.txtProxyPassword.UseSystemPasswordChar = true
        '
        'Label10
        '
        Me.Label10.AutoSize = true
        Me.Label10.Location = New System.Drawing.Point(65, 140)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(69, 16)
        Me.Label10.TabIndex = 40
        Me.Label10.Text = "Password:"
        '
        'txtProxyUser
        '
        Me.txtProxyUser.Enabled = false
        Me.txtProxyUser.Location = New System.Drawing.Point(141, 111)
        Me.txtProxyUser.Name = "txtProxyUser"
        Me.txtProxyUser.Size = New System.Drawing.Size(190, 22)
        Me.txtProxyUser.TabIndex = 39
        '
        'Label11
        '
        Me.Label11.AutoSize = true
        Me.Label11.Location = New System.Drawing.Point(65, 115)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(39, 16)
        Me.Label11.TabIndex = 38
        Me.Label11.Text = "User:"
        '
        'txtProxyAddress
        '
        Me.txtProxyAddress.Enabled = false
        Me.txtProxyAddress.Location = New System.Drawing.Point(141, 85)
        Me.txtProxyAddress.Name = "txtProxyAddress"
        Me.txtProxyAddress.Size = New System.Drawing.Size(190, 22)
        Me.txtProxyAddress.TabIndex = 37
        '
        'Label12
        '
        Me.Label12.AutoSize = true
        Me.Label12.Location = New System.Drawing.Point(65, 89)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(60, 16)
        Me.Label12.TabIndex = 36
        Me.Label12.Text = "Address:"
        '
        'TabLinking
        '
        Me.TabLinking.Controls.Add(Me.GroupBox10)
        Me.TabLinking.ImageIndex = 2
        Me.TabLinking.Location = New System.Drawing.Point(4, 40)
        Me.TabLinking.Name = "TabLinking"
        Me.TabLinking.Size = New System.Drawing.Size(752, 331)
        Me.TabLinking.TabIndex = 2
        Me.TabLinking.Text = "Linking"
        Me.TabLinking.UseVisualStyleBackColor = true
        '
        'GroupBox10
        '
        Me.GroupBox10.Controls.Add(Me.btnSelectProjection)
        Me.GroupBox10.Controls.Add(Me.GroupBox13)
        Me.GroupBox10.Controls.Add(Me.chkShowVisibleExtent)
        Me.GroupBox10.Controls.Add(Me.chkSynchronizeViews)
        Me.GroupBox10.Controls.Add(Me.chkShowTotalExtent)
        Me.GroupBox10.Controls.Add(Me.Label9)
        Me.GroupBox10.Controls.Add(Me.txtEPSGLink)
        Me.GroupBox10.Controls.Add(Me.GroupBox9)
        Me.GroupBox10.Location = New System.Drawing.Point(16, 16)
        Me.GroupBox10.Name = "GroupBox10"
        Me.GroupBox10.Size = New System.Drawing.Size(718, 309)
        Me.GroupBox10.TabIndex = 38
        Me.GroupBox10.TabStop = false
        Me.GroupBox10.Text = "Linking to GIS settings"
        '
        'btnSelectProjection
        '
        Me.btnSelectProjection.Location = New System.Drawing.Point(113, 158)
        Me.btnSelectProjection.Name = "btnSelectProjection"
        Me.btnSelectProjection.Size = New System.Drawing.Size(178, 27)
        Me.btnSelectProjection.TabIndex = 39
        Me.btnSelectProjection.Text = "Select projection..."
        Me.btnSelectProjection.UseVisualStyleBackColor = true
        '
        'GroupBox13
        '
        Me.GroupBox13.Controls.Add(Me.cmbFieldBearing)
        Me.GroupBox13.Controls.Add(Me.cmbFieldY)
        Me.GroupBox13.Controls.Add(Me.cmbFieldX)
        Me.GroupBox13.Controls.Add(Me.cmbFieldElevation)
        Me.GroupBox13.Controls.Add(Me.cmbFieldHeight)
        Me.GroupBox13.Controls.Add(Me.cmbFieldDistance)
        Me.GroupBox13.Controls.Add(Me.cmbFieldArea)
        Me.GroupBox13.Controls.Add(Me.cmbTable)
        Me.GroupBox13.Controls.Add(Me.Label20)
        Me.GroupBox13.Controls.Add(Me.Label19)
        Me.GroupBox13.Controls.Add(Me.Label18)
        Me.GroupBox13.Controls.Add(Me.Label17)
        Me.GroupBox13.Controls.Add(Me.Label16)
        Me.GroupBox13.Controls.Add(Me.Label15)
        Me.GroupBox13.Controls.Add(Me.Label14)
        Me.GroupBox13.Controls.Add(Me.Label13)
        Me.GroupBox13.Location = New System.Drawing.Point(329, 19)
        Me.GroupBox13.Name = "GroupBox13"
        Me.GroupBox13.Size = New System.Drawing.Size(378, 279)
        Me.GroupBox13.TabIndex = 38
        Me.GroupBox13.TabStop = false
        Me.GroupBox13.Text = "Options for saving measurements:"
        '
        'cmbFieldBearing
        '
        Me.cmbFieldBearing.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFieldBearing.DropDownWidth = 250
        Me.cmbFieldBearing.FormattingEnabled = true
        Me.cmbFieldBearing.Location = New System.Drawing.Point(177, 230)
        Me.cmbFieldBearing.Name = "cmbFieldBearing"
        Me.cmbFieldBearing.Size = New System.Drawing.Size(168, 24)
        Me.cmbFieldBearing.TabIndex = 33
        '
        'cmbFieldY
        '
        Me.cmbFieldY.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFieldY.DropDownWidth = 250
        Me.cmbFieldY.FormattingEnabled = true
        Me.cmbFieldY.Location = New System.Drawing.Point(177, 203)
        Me.cmbFieldY.Name = "cmbFieldY"
        Me.cmbFieldY.Size = New System.Drawing.Size(168, 24)
        Me.cmbFieldY.TabIndex = 32
        '
        'cmbFieldX
        '
        Me.cmbFieldX.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFieldX.DropDownWidth = 250
        Me.cmbFieldX.FormattingEnabled = true
        Me.cmbFieldX.Location = New System.Drawing.Point(177, 176)
        Me.cmbFieldX.Name = "cmbFieldX"
        Me.cmbFieldX.Size = New System.Drawing.Size(168, 24)
        Me.cmbFieldX.TabIndex = 31
        '
        'cmbFieldElevation
        '
        Me.cmbFieldElevation.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFieldElevation.DropDownWidth = 250
        Me.cmbFieldElevation.FormattingEnabled = true
        Me.cmbFieldElevation.Location = New System.Drawing.Point(177, 149)
        Me.cmbFieldElevation.Name = "cmbFieldElevation"
        Me.cmbFieldElevation.Size = New System.Drawing.Size(168, 24)
        Me.cmbFieldElevation.TabIndex = 30
        '
        'cmbFieldHeight
        '
        Me.cmbFieldHeight.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFieldHeight.DropDownWidth = 250
        Me.cmbFieldHeight.FormattingEnabled = true
        Me.cmbFieldHeight.Location = New System.Drawing.Point(177, 123)
        Me.cmbFieldHeight.Name = "cmbFieldHeight"
        Me.cmbFieldHeight.Size = New System.Drawing.Size(168, 24)
        Me.cmbFieldHeight.TabIndex = 29
        '
        'cmbFieldDistance
        '
        Me.cmbFieldDistance.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFieldDistance.DropDownWidth = 250
        Me.cmbFieldDistance.FormattingEnabled = true
        Me.cmbFieldDistance.Location = New System.Drawing.Point(177, 96)
        Me.cmbFieldDistance.Name = "cmbFieldDistance"
        Me.cmbFieldDistance.Size = New System.Drawing.Size(168, 24)
        Me.cmbFieldDistance.TabIndex = 28
        '
        'cmbFieldArea
        '
        Me.cmbFieldArea.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFieldArea.DropDownWidth = 250
        Me.cmbFieldArea.FormattingEnabled = true
        Me.cmbFieldArea.Location = New System.Drawing.Point(177, 69)
        Me.cmbFieldArea.Name = "cmbFieldArea"
        Me.cmbFieldArea.Size = New System.Drawing.Size(168, 24)
        Me.cmbFieldArea.TabIndex = 27
        '
        'cmbTable
        '
        Me.cmbTable.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTable.DropDownWidth = 250
        Me.cmbTable.FormattingEnabled = true
        Me.cmbTable.ItemHeight = 16
        Me.cmbTable.Location = New System.Drawing.Point(177, 42)
        Me.cmbTable.Name = "cmbTable"
        Me.cmbTable.Size = New System.Drawing.Size(168, 24)
        Me.cmbTable.TabIndex = 26
        '
        'Label20
        '
        Me.Label20.AutoSize = true
        Me.Label20.Location = New System.Drawing.Point(17, 233)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(127, 16)
        Me.Label20.TabIndex = 25
        Me.Label20.Text = "Column for bearings:"
        '
        'Label19
        '
        Me.Label19.AutoSize = true
        Me.Label19.Location = New System.Drawing.Point(17, 206)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(130, 16)
        Me.Label19.TabIndex = 24
        Me.Label19.Text = "Column for Y coords:"
        '
        'Label18
        '
        Me.Label18.AutoSize = true
        Me.Label18.Location = New System.Drawing.Point(17, 179)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(128, 16)
        Me.Label18.TabIndex = 23
        Me.Label18.Text = "Column for X coords:"
        '
        'Label17
        '
        Me.Label17.AutoSize = true
        Me.Label17.Location = New System.Drawing.Point(16, 152)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(135, 16)
        Me.Label17.TabIndex = 22
        Me.Label17.Text = "Column for elevations:"
        '
        'Label16
        '
        Me.Label16.AutoSize = true
        Me.Label16.Location = New System.Drawing.Point(17, 126)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(120, 16)
        Me.Label16.TabIndex = 21
        Me.Label16.Text = "Column for heights:"
        '
        'Label15
        '
        Me.Label15.AutoSize = true
        Me.Label15.Location = New System.Drawing.Point(17, 99)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(134, 16)
        Me.Label15.TabIndex = 20
        Me.Label15.Text = "Column for distances:"
        '
        'Label14
        '
        Me.Label14.AutoSize = true
        Me.Label14.Location = New System.Drawing.Point(17, 72)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(110, 16)
        Me.Label14.TabIndex = 19
        Me.Label14.Text = "Column for areas:"
        '
        'Label13
        '
        Me.Label13.AutoSize = true
        Me.Label13.Location = New System.Drawing.Point(17, 45)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(42, 16)
        Me.Label13.TabIndex = 18
        Me.Label13.Text = "Table:"
        '
        'chkShowVisibleExtent
        '
        Me.chkShowVisibleExtent.AutoSize = true
        Me.chkShowVisibleExtent.Location = New System.Drawing.Point(20, 47)
        Me.chkShowVisibleExtent.Name = "chkShowVisibleExtent"
        Me.chkShowVisibleExtent.Size = New System.Drawing.Size(138, 20)
        Me.chkShowVisibleExtent.TabIndex = 30
        Me.chkShowVisibleExtent.Text = "Show visible extent"
        Me.chkShowVisibleExtent.UseVisualStyleBackColor = true
        '
        'chkSynchronizeViews
        '
        Me.chkSynchronizeViews.AutoSize = true
        Me.chkSynchronizeViews.Location = New System.Drawing.Point(20, 21)
        Me.chkSynchronizeViews.Name = "chkSynchronizeViews"
        Me.chkSynchronizeViews.Size = New System.Drawing.Size(151, 20)
        Me.chkSynchronizeViews.TabIndex = 37
        Me.chkSynchronizeViews.Text = "Synchronize all views"
        Me.chkSynchronizeViews.UseVisualStyleBackColor = true
        '
        'chkShowTotalExtent
        '
        Me.chkShowTotalExtent.AutoSize = true
        Me.chkShowTotalExtent.Location = New System.Drawing.Point(20, 73)
        Me.chkShowTotalExtent.Name = "chkShowTotalExtent"
        Me.chkShowTotalExtent.Size = New System.Drawing.Size(167, 20)
        Me.chkShowTotalExtent.TabIndex = 31
        Me.chkShowTotalExtent.Text = "Show image total extent"
        Me.chkShowTotalExtent.UseVisualStyleBackColor = true
        '
        'Label9
        '
        Me.Label9.AutoSize = true
        Me.Label9.Location = New System.Drawing.Point(17, 105)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(197, 16)
        Me.Label9.TabIndex = 32
        Me.Label9.Text = "Projection in the map of the GIS:"
        '
        'txtEPSGLink
        '
        Me.txtEPSGLink.Location = New System.Drawing.Point(20, 130)
        Me.txtEPSGLink.Name = "txtEPSGLink"
        Me.txtEPSGLink.ReadOnly = true
        Me.txtEPSGLink.Size = New System.Drawing.Size(272, 22)
        Me.txtEPSGLink.TabIndex = 33
        '
        'GroupBox9
        '
        Me.GroupBox9.Controls.Add(Me.rdoLocationLatLon)
        Me.GroupBox9.Controls.Add(Me.rdoLocationOther)
        Me.GroupBox9.Controls.Add(Me.rdoLocationOriginal)
        Me.GroupBox9.Location = New System.Drawing.Point(20, 195)
        Me.GroupBox9.Name = "GroupBox9"
        Me.GroupBox9.Size = New System.Drawing.Size(272, 101)
        Me.GroupBox9.TabIndex = 34
        Me.GroupBox9.TabStop = false
        Me.GroupBox9.Text = "Save location measurements"
        '
        'rdoLocationLatLon
        '
        Me.rdoLocationLatLon.AutoSize = true
        Me.rdoLocationLatLon.Location = New System.Drawing.Point(17, 46)
        Me.rdoLocationLatLon.Name = "rdoLocationLatLon"
        Me.rdoLocationLatLon.Size = New System.Drawing.Size(133, 20)
        Me.rdoLocationLatLon.TabIndex = 2
        Me.rdoLocationLatLon.TabStop = true
        Me.rdoLocationLatLon.Text = "in WGS84 Lat/Lon"
        Me.rdoLocationLatLon.UseVisualStyleBackColor = true
        '
        'rdoLocationOther
        '
        Me.rdoLocationOther.AutoSize = true
        Me.rdoLocationOther.Checked = true
        Me.rdoLocationOther.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.rdoLocationOther.Location = New System.Drawing.Point(17, 72)
        Me.rdoLocationOther.Name = "rdoLocationOther"
        Me.rdoLocationOther.Size = New System.Drawing.Size(218, 20)
        Me.rdoLocationOther.TabIndex = 1
        Me.rdoLocationOther.TabStop = true
        Me.rdoLocationOther.Text = "in selected map projection of GIS"
        Me.rdoLocationOther.UseVisualStyleBackColor = true
        '
        'rdoLocationOriginal
        '
        Me.rdoLocationOriginal.AutoSize = true
        Me.rdoLocationOriginal.Location = New System.Drawing.Point(17, 20)
        Me.rdoLocationOriginal.Name = "rdoLocationOriginal"
        Me.rdoLocationOriginal.Size = New System.Drawing.Size(209, 20)
        Me.rdoLocationOriginal.TabIndex = 0
        Me.rdoLocationOriginal.TabStop = true
        Me.rdoLocationOriginal.Text = "in Spherical Mercator projection"
        Me.rdoLocationOriginal.UseVisualStyleBackColor = true
        '
        'TabOverlays
        '
        Me.TabOverlays.Controls.Add(Me.GroupBox7)
        Me.TabOverlays.ImageIndex = 3
        Me.TabOverlays.Location = New System.Drawing.Point(4, 40)
        Me.TabOverlays.Name = "TabOverlays"
        Me.TabOverlays.Padding = New System.Windows.Forms.Padding(3)
        Me.TabOverlays.Size = New System.Drawing.Size(752, 331)
        Me.TabOverlays.TabIndex = 3
        Me.TabOverlays.Text = "Overlays"
        Me.TabOverlays.UseVisualStyleBackColor = true
        '
        'GroupBox7
        '
        Me.GroupBox7.Controls.Add(Me.lblCacheFolder)
        Me.GroupBox7.Controls.Add(Me.txtCacheFolder)
        Me.GroupBox7.Controls.Add(Me.updFastObliqueOverlayNumPoints)
        Me.GroupBox7.Controls.Add(Me.btnBrowseIconCacheFolder)
        Me.GroupBox7.Controls.Add(Me.lblFastObliqueOverlayNumPoints)
        Me.GroupBox7.Controls.Add(Me.chkFastObliqueOverlay)
        Me.GroupBox7.Location = New System.Drawing.Point(16, 16)
        Me.GroupBox7.Name = "GroupBox7"
        Me.GroupBox7.Size = New System.Drawing.Size(718, 309)
        Me.GroupBox7.TabIndex = 42
        Me.GroupBox7.TabStop = false
        Me.GroupBox7.Text = "Overlays settings"
        '
        'lblCacheFolder
        '
        Me.lblCacheFolder.AutoSize = true
        Me.lblCacheFolder.Location = New System.Drawing.Point(20, 247)
        Me.lblCacheFolder.Name = "lblCacheFolder"
        Me.lblCacheFolder.Size = New System.Drawing.Size(240, 16)
        Me.lblCacheFolder.TabIndex = 34
        Me.lblCacheFolder.Text = "Cache folder to store temporary images:"
        Me.lblCacheFolder.Visible = false
        '
        'txtCacheFolder
        '
        Me.txtCacheFolder.Location = New System.Drawing.Point(23, 266)
        Me.txtCacheFolder.Name = "txtCacheFolder"
        Me.txtCacheFolder.Size = New System.Drawing.Size(411, 22)
        Me.txtCacheFolder.TabIndex = 35
        Me.txtCacheFolder.Text = "C:/Temp"
        Me.txtCacheFolder.Visible = false
        '
        'updFastObliqueOverlayNumPoints
        '
        Me.updFastObliqueOverlayNumPoints.Location = New System.Drawing.Point(189, 76)
        Me.updFastObliqueOverlayNumPoints.Maximum = New Decimal(New Integer() {400, 0, 0, 0})
        Me.updFastObliqueOverlayNumPoints.Minimum = New Decimal(New Integer() {4, 0, 0, 0})
        Me.updFastObliqueOverlayNumPoints.Name = "updFastObliqueOverlayNumPoints"
        Me.updFastObliqueOverlayNumPoints.Size = New System.Drawing.Size(58, 22)
        Me.updFastObliqueOverlayNumPoints.TabIndex = 39
        Me.updFastObliqueOverlayNumPoints.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'btnBrowseIconCacheFolder
        '
        Me.btnBrowseIconCacheFolder.Location = New System.Drawing.Point(440, 266)
        Me.btnBrowseIconCacheFolder.Name = "btnBrowseIconCacheFolder"
        Me.btnBrowseIconCacheFolder.Size = New System.Drawing.Size(75, 23)
        Me.btnBrowseIconCacheFolder.TabIndex = 36
        Me.btnBrowseIconCacheFolder.Text = "Browse..."
        Me.btnBrowseIconCacheFolder.UseVisualStyleBackColor = true
        Me.btnBrowseIconCacheFolder.Visible = false
        '
        'lblFastObliqueOverlayNumPoints
        '
        Me.lblFastObliqueOverlayNumPoints.AutoSize = true
        Me.lblFastObliqueOverlayNumPoints.Location = New System.Drawing.Point(42, 76)
        Me.lblFastObliqueOverlayNumPoints.Name = "lblFastObliqueOverlayNumPoints"
        Me.lblFastObliqueOverlayNumPoints.Size = New System.Drawing.Size(141, 16)
        Me.lblFastObliqueOverlayNumPoints.TabIndex = 38
        Me.lblFastObliqueOverlayNumPoints.Text = "Points for interpolation:"
        '
        'chkFastObliqueOverlay
        '
        Me.chkFastObliqueOverlay.AutoSize = true
        Me.chkFastObliqueOverlay.Checked = true
        Me.chkFastObliqueOverlay.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkFastObliqueOverlay.Location = New System.Drawing.Point(23, 43)
        Me.chkFastObliqueOverlay.Name = "chkFastObliqueOverlay"
        Me.chkFastObliqueOverlay.Size = New System.Drawing.Size(269, 20)
        Me.chkFastObliqueOverlay.TabIndex = 37
        Me.chkFastObliqueOverlay.Text = "Faster oblique overlays using interpolation"
        Me.chkFastObliqueOverlay.UseVisualStyleBackColor = true
        '
        'TabImageList
        '
        Me.TabImageList.ImageStream = CType(resources.GetObject("TabImageList.ImageStream"),System.Windows.Forms.ImageListStreamer)
        Me.TabImageList.TransparentColor = System.Drawing.Color.Transparent
        Me.TabImageList.Images.SetKeyName(0, "Datasource.png")
        Me.TabImageList.Images.SetKeyName(1, "Settings.png")
        Me.TabImageList.Images.SetKeyName(2, "link.png")
        Me.TabImageList.Images.SetKeyName(3, "overlay.png")
        '
        'btnSave
        '
        Me.btnSave.Image = CType(resources.GetObject("btnSave.Image"),System.Drawing.Image)
        Me.btnSave.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSave.Location = New System.Drawing.Point(442, 389)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(179, 36)
        Me.btnSave.TabIndex = 43
        Me.btnSave.Text = "Save changes"
        Me.btnSave.UseVisualStyleBackColor = true
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Image = CType(resources.GetObject("btnCancel.Image"),System.Drawing.Image)
        Me.btnCancel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnCancel.Location = New System.Drawing.Point(627, 389)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(139, 36)
        Me.btnCancel.TabIndex = 42
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = true
        '
        'PictureBox3
        '
        Me.PictureBox3.Image = CType(resources.GetObject("PictureBox3.Image"),System.Drawing.Image)
        Me.PictureBox3.Location = New System.Drawing.Point(623, -11)
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.Size = New System.Drawing.Size(143, 56)
        Me.PictureBox3.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox3.TabIndex = 6
        Me.PictureBox3.TabStop = false
        '
        'SettingsForm
        '
        Me.AcceptButton = Me.btnSave
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(772, 430)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.PictureBox3)
        Me.Controls.Add(Me.TabGISSettings)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"),System.Drawing.Icon)
        Me.MaximizeBox = false
        Me.MinimizeBox = false
        Me.Name = "SettingsForm"
        Me.ShowInTaskbar = false
        Me.Text = "FentafenMivolor GIS Plugin Settings"
        Me.TabGISSettings.ResumeLayout(false)
        Me.TabDatasources.ResumeLayout(false)
        Me.TabControl1.ResumeLayout(false)
        Me.TabPageFentafenMIVOLOR.ResumeLayout(false)
        Me.GroupBox2.ResumeLayout(false)
        Me.GroupBox2.PerformLayout
        CType(Me.PictureBox1,System.ComponentModel.ISupportInitialize).EndInit
        Me.TabPageFentafenSHOT.ResumeLayout(false)
        Me.GroupBox3.ResumeLayout(false)
        Me.GroupBox3.PerformLayout
        CType(Me.PictureBox2,System.ComponentModel.ISupportInitialize).EndInit
        Me.TabPageFentafenLib.ResumeLayout(false)
        Me.GroupBox4.ResumeLayout(false)
        Me.GroupBox4.PerformLayout
        Me.GroupBox1.ResumeLayout(false)
        Me.GroupBox1.PerformLayout
        Me.TabSettings.ResumeLayout(false)
        Me.GroupBox8.ResumeLayout(false)
        Me.GroupBox14.ResumeLayout(false)
        Me.GroupBox12.ResumeLayout(false)
        Me.GroupBox11.ResumeLayout(false)
        Me.GroupBox11.PerformLayout
        Me.GroupBox6.ResumeLayout(false)
        Me.GroupBox6.PerformLayout
        Me.GroupBox5.ResumeLayout(false)
        Me.GroupBox5.PerformLayout
        Me.TabLinking.ResumeLayout(false)
        Me.GroupBox10.ResumeLayout(false)
        Me.GroupBox10.PerformLayout
        Me.GroupBox13.ResumeLayout(false)
        Me.GroupBox13.PerformLayout
        Me.GroupBox9.ResumeLayout(false)
        Me.GroupBox9.PerformLayout
        Me.TabOverlays.ResumeLayout(false)
        Me.GroupBox7.ResumeLayout(false)
        Me.GroupBox7.PerformLayout
        CType(Me.updFastObliqueOverlayNumPoints,System.ComponentModel.ISupportInitialize).EndInit
        CType(Me.PictureBox3,System.ComponentModel.ISupportInitialize).EndInit
        Me.ResumeLayout(false)

End Sub
    Friend WithEvents TabGISSettings As System.Windows.Forms.TabControl
    Friend WithEvents TabDatasources As System.Windows.Forms.TabPage
    Friend WithEvents TabSettings As System.Windows.Forms.TabPage
    Friend WithEvents TabImageList As System.Windows.Forms.ImageList
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents lbxDatasources As System.Windows.Forms.ListBox
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents btnRemoveDatasource As System.Windows.Forms.Button
    Friend WithEvents btnPriorityDown As System.Windows.Forms.Button
    Friend WithEvents btnPriorityUp As System.Windows.Forms.Button
    Friend WithEvents btnAddDatasource As System.Windows.Forms.Button
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPageFentafenMIVOLOR As System.Windows.Forms.TabPage
    Friend WithEvents txtFentafenMIVOLORPwd As System.Windows.Forms.TextBox
    Friend WithEvents txtFentafenMIVOLORUser As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TabPageFentafenSHOT As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtFentafenSHOTServer As System.Windows.Forms.TextBox
    Friend WithEvents txtFentafenSHOTPwd As System.Windows.Forms.TextBox
    Friend WithEvents txtFentafenSHOTUser As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents TabPageFentafenLib As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents btnBrowseFentafenLib As System.Windows.Forms.Button
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtFentafenLibPath As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents TabLinking As System.Windows.Forms.TabPage
    Friend WithEvents cmbLanguage As System.Windows.Forms.ComboBox
    Private WithEvents rdoFeet As System.Windows.Forms.RadioButton
    Private WithEvents rdoMeters As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Private WithEvents rdoProxyPrivate As System.Windows.Forms.RadioButton
    Private WithEvents rdoProxyNone As System.Windows.Forms.RadioButton
    Private WithEvents txtProxyPassword As System.Windows.Forms.TextBox
    Private WithEvents Label10 As System.Windows.Forms.Label
    Private WithEvents txtProxyUser As System.Windows.Forms.TextBox
    Private WithEvents Label11 As System.Windows.Forms.Label
    Private WithEvents txtProxyAddress As System.Windows.Forms.TextBox
    Private WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents TabOverlays As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox8 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox7 As System.Windows.Forms.GroupBox
    Friend WithEvents lblCacheFolder As System.Windows.Forms.Label
    Private WithEvents txtCacheFolder As System.Windows.Forms.TextBox
    Friend WithEvents updFastObliqueOverlayNumPoints As System.Windows.Forms.NumericUpDown
    Private WithEvents btnBrowseIconCacheFolder As System.Windows.Forms.Button
    Friend WithEvents lblFastObliqueOverlayNumPoints As System.Windows.Forms.Label
    Friend WithEvents chkFastObliqueOverlay As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox10 As System.Windows.Forms.GroupBox
    Private WithEvents chkShowVisibleExtent As System.Windows.Forms.CheckBox
    Private WithEvents chkSynchronizeViews As System.Windows.Forms.CheckBox
    Private WithEvents Label9 As System.Windows.Forms.Label
    Private WithEvents txtEPSGLink As System.Windows.Forms.TextBox
    Private WithEvents GroupBox9 As System.Windows.Forms.GroupBox
    Private WithEvents rdoLocationOther As System.Windows.Forms.RadioButton
    Private WithEvents rdoLocationOriginal As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox12 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox11 As System.Windows.Forms.GroupBox
    Private WithEvents chkPrintDisplayProperties As System.Windows.Forms.CheckBox
    Private WithEvents chkPrintDisplayVisibleExtent As System.Windows.Forms.CheckBox
    Private WithEvents chkPrintDisplayResults As System.Windows.Forms.CheckBox
    Private WithEvents chkPrintDisplayDate As System.Windows.Forms.CheckBox
    Friend WithEvents btnManageLicenses As System.Windows.Forms.Button
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
    Private WithEvents chkShowTotalExtent As System.Windows.Forms.CheckBox
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents GroupBox13 As System.Windows.Forms.GroupBox
    Private WithEvents cmbFieldBearing As System.Windows.Forms.ComboBox
    Private WithEvents cmbFieldY As System.Windows.Forms.ComboBox
    Private WithEvents cmbFieldX As System.Windows.Forms.ComboBox
    Private WithEvents cmbFieldElevation As System.Windows.Forms.ComboBox
    Private WithEvents cmbFieldHeight As System.Windows.Forms.ComboBox
    Private WithEvents cmbFieldDistance As System.Windows.Forms.ComboBox
    Private WithEvents cmbFieldArea As System.Windows.Forms.ComboBox
    Private WithEvents cmbTable As System.Windows.Forms.ComboBox
    Private WithEvents Label20 As System.Windows.Forms.Label
    Private WithEvents Label19 As System.Windows.Forms.Label
    Private WithEvents Label18 As System.Windows.Forms.Label
    Private WithEvents Label17 As System.Windows.Forms.Label
    Private WithEvents Label16 As System.Windows.Forms.Label
    Private WithEvents Label15 As System.Windows.Forms.Label
    Private WithEvents Label14 As System.Windows.Forms.Label
    Private WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents btnSelectProjection As System.Windows.Forms.Button
    Private WithEvents rdoLocationLatLon As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox14 As System.Windows.Forms.GroupBox
    Friend WithEvents btnOpenLog As System.Windows.Forms.Button
    Friend WithEvents cmbLogLevel As System.Windows.Forms.ComboBox
End Class
