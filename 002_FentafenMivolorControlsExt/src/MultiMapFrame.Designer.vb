Imports System.ComponentModel

Partial Class MultiMapFrame
    Inherits System.Windows.Forms.UserControl

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MultiMapFrame))
        Me.TopToolStripPanel = New System.Windows.Forms.ToolStripPanel()
        Me.BottomToolStripPanel = New System.Windows.Forms.ToolStripPanel()
        Me.RightToolStripPanel = New System.Windows.Forms.ToolStripPanel()
        Me.LeftToolStripPanel = New System.Windows.Forms.ToolStripPanel()
        Me.toolStripContainer2 = New System.Windows.Forms.ToolStripContainer()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.SplitContainer3 = New System.Windows.Forms.SplitContainer()
        Me.ViewFrame1 = New Fentafen.Mivolor.Controls.Ext.MapFrame()
        Me.ViewFrame2 = New Fentafen.Mivolor.Controls.Ext.MapFrame()
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.ViewFrame3 = New Fentafen.Mivolor.Controls.Ext.MapFrame()
        Me.SplitContainer4 = New System.Windows.Forms.SplitContainer()
        Me.ViewFrame4 = New Fentafen.Mivolor.Controls.Ext.MapFrame()
        Me.ViewFrame5 = New Fentafen.Mivolor.Controls.Ext.MapFrame()
        Me.ToolStrip2 = New System.Windows.Forms.ToolStrip()
        Me.ToolStripDropDownButton1 = New System.Windows.Forms.ToolStripDropDownButton()
        Me.ExportAllViewsMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StartSavingMeasurementsMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.PrintAllViewsMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PrintAllViewsPreviewMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PageSetupMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OverlayButton = New System.Windows.Forms.ToolStripButton()
        Me.ReloadOverlaysButton = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripSplitButton2 = New System.Windows.Forms.ToolStripSplitButton()
        Me.SingleViewMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DualViewMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ThreeViewMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FourViewMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PentaViewMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.LocationButton = New System.Windows.Forms.ToolStripButton()
        Me.DistanceButton = New System.Windows.Forms.ToolStripButton()
        Me.HeightButton = New System.Windows.Forms.ToolStripButton()
        Me.GroundLengthButton = New System.Windows.Forms.ToolStripButton()
        Me.BearingButton = New System.Windows.Forms.ToolStripButton()
        Me.AreaButton = New System.Windows.Forms.ToolStripButton()
        Me.ElevationButton = New System.Windows.Forms.ToolStripButton()
        Me.FacadeAreaButton = New System.Windows.Forms.ToolStripButton()
        Me.DiagonalButton = New System.Windows.Forms.ToolStripButton()
        Me.RubberButton = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator()
        Me.SettingsButton = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripDropDownButton3 = New System.Windows.Forms.ToolStripDropDownButton()
        Me.FentafenWebsiteMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UpdateMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MivolorPrintDocument1 = New Fentafen.Mivolor.Controls.Ext.MivolorPrintDocument()
        Me.toolStripContainer2.ContentPanel.SuspendLayout()
        Me.toolStripContainer2.TopToolStripPanel.SuspendLayout()
        Me.toolStripContainer2.SuspendLayout()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SplitContainer3.Panel1.SuspendLayout()
        Me.SplitContainer3.Panel2.SuspendLayout()
        Me.SplitContainer3.SuspendLayout()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        Me.SplitContainer4.Panel1.SuspendLayout()
        Me.SplitContainer4.Panel2.SuspendLayout()
        Me.SplitContainer4.SuspendLayout()
        Me.ToolStrip2.SuspendLayout()
        Me.SuspendLayout()
        '
        'TopToolStripPanel
        '
        Me.TopToolStripPanel.Location = New System.Drawing.Point(0, 0)
        Me.TopToolStripPanel.Name = "TopToolStripPanel"
        Me.TopToolStripPanel.Orientation = System.Windows.Forms.Orientation.Horizontal
        Me.TopToolStripPanel.RowMargin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.TopToolStripPanel.Size = New System.Drawing.Size(0, 0)
        '
        'BottomToolStripPanel
        '
        Me.BottomToolStripPanel.Location = New System.Drawing.Point(0, 0)
        Me.BottomToolStripPanel.Name = "BottomToolStripPanel"
        Me.BottomToolStripPanel.Orientation = System.Windows.Forms.Orientation.Horizontal
        Me.BottomToolStripPanel.RowMargin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.BottomToolStripPanel.Size = New System.Drawing.Size(0, 0)
        '
        'RightToolStripPanel
        '
        Me.RightToolStripPanel.Location = New System.Drawing.Point(0, 0)
        Me.RightToolStripPanel.Name = "RightToolStripPanel"
        Me.RightToolStripPanel.Orientation = System.Windows.Forms.Orientation.Horizontal
        Me.RightToolStripPanel.RowMargin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.RightToolStripPanel.Size = New System.Drawing.Size(0, 0)
        '
        'LeftToolStripPanel
        '
        Me.LeftToolStripPanel.Location = New System.Drawing.Point(0, 0)
        Me.LeftToolStripPanel.Name = "LeftToolStripPanel"
        Me.LeftToolStripPanel.Orientation = System.Windows.Forms.Orientation.Horizontal
        Me.LeftToolStripPanel.RowMargin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.LeftToolStripPanel.Size = New System.Drawing.Size(0, 0)
        '
        'toolStripContainer2
        '
        Me.toolStripContainer2.AllowDrop = True
        '
        'toolStripContainer2.ContentPanel
        '
        Me.toolStripContainer2.ContentPanel.Controls.Add(Me.SplitContainer1)
        Me.toolStripContainer2.ContentPanel.Size = New System.Drawing.Size(704, 507)
        Me.toolStripContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.toolStripContainer2.Location = New System.Drawing.Point(0, 0)
        Me.toolStripContainer2.Name = "toolStripContainer2"
        Me.toolStripContainer2.Size = New System.Drawing.Size(704, 563)
        Me.toolStripContainer2.TabIndex = 15
        Me.toolStripContainer2.Text = "toolStripContainer2"
        '
        'toolStripContainer2.TopToolStripPanel
        '
        Me.toolStripContainer2.TopToolStripPanel.Controls.Add(Me.ToolStrip2)
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.SplitContainer3)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.SplitContainer2)
        Me.SplitContainer1.Size = New System.Drawing.Size(704, 507)
        Me.SplitContainer1.SplitterDistance = 205
        Me.SplitContainer1.TabIndex = 0
        '
        'SplitContainer3
        '
        Me.SplitContainer3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer3.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer3.Name = "SplitContainer3"
        Me.SplitContainer3.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer3.Panel1
        '
        Me.SplitContainer3.Panel1.Controls.Add(Me.ViewFrame1)
        '
        'SplitContainer3.Panel2
        '
        Me.SplitContainer3.Panel2.Controls.Add(Me.ViewFrame2)
        Me.SplitContainer3.Size = New System.Drawing.Size(205, 507)
        Me.SplitContainer3.SplitterDistance = 227
        Me.SplitContainer3.TabIndex = 0
        '
        'ViewFrame1
        '
        Me.ViewFrame1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ViewFrame1.Location = New System.Drawing.Point(0, 0)
        Me.ViewFrame1.Name = "ViewFrame1"
        Me.ViewFrame1.Size = New System.Drawing.Size(205, 227)
        Me.ViewFrame1.TabIndex = 0
        Me.ViewFrame1.ViewIndex = 1
        '
        'ViewFrame2
        '
        Me.ViewFrame2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ViewFrame2.Location = New System.Drawing.Point(0, 0)
        Me.ViewFrame2.Name = "ViewFrame2"
        Me.ViewFrame2.Size = New System.Drawing.Size(205, 276)
        Me.ViewFrame2.TabIndex = 0
        Me.ViewFrame2.ViewIndex = 1
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer2.Name = "SplitContainer2"
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.ViewFrame3)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.SplitContainer4)
        Me.SplitContainer2.Size = New System.Drawing.Size(495, 507)
        Me.SplitContainer2.SplitterDistance = 261
        Me.SplitContainer2.TabIndex = 0
        '
        'ViewFrame3
        '
        Me.ViewFrame3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ViewFrame3.Location = New System.Drawing.Point(0, 0)
        Me.ViewFrame3.Name = "ViewFrame3"
        Me.ViewFrame3.Size = New System.Drawing.Size(261, 507)
        Me.ViewFrame3.TabIndex = 0
        Me.ViewFrame3.ViewIndex = 1
        '
        'SplitContainer4
        '
        Me.SplitContainer4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer4.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer4.Name = "SplitContainer4"
        Me.SplitContainer4.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer4.Panel1
        '
        Me.SplitContainer4.Panel1.Controls.Add(Me.ViewFrame4)
        '
        'SplitContainer4.Panel2
        '
        Me.SplitContainer4.Panel2.Controls.Add(Me.ViewFrame5)
        Me.SplitContainer4.Size = New System.Drawing.Size(230, 507)
        Me.SplitContainer4.SplitterDistance = 236
        Me.SplitContainer4.TabIndex = 0
        '
        'ViewFrame4
        '
        Me.ViewFrame4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ViewFrame4.Location = New System.Drawing.Point(0, 0)
        Me.ViewFrame4.Name = "ViewFrame4"
        Me.ViewFrame4.Size = New System.Drawing.Size(230, 236)
        Me.ViewFrame4.TabIndex = 0
        Me.ViewFrame4.ViewIndex = 1
        '
        'ViewFrame5
        '
        Me.ViewFrame5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ViewFrame5.Location = New System.Drawing.Point(0, 0)
        Me.ViewFrame5.Name = "ViewFrame5"
        Me.ViewFrame5.Size = New System.Drawing.Size(230, 267)
        Me.ViewFrame5.TabIndex = 0
        Me.ViewFrame5.ViewIndex = 1
        '
        'ToolStrip2
        '
        Me.ToolStrip2.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolStrip2.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.ToolStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripDropDownButton1, Me.OverlayButton, Me.ReloadOverlaysButton, Me.ToolStripSeparator7, Me.ToolStripSplitButton2, Me.ToolStripSeparator6, Me.LocationButton, Me.DistanceButton, Me.HeightButton, Me.GroundLengthButton, Me.BearingButton, Me.AreaButton, Me.ElevationButton, Me.FacadeAreaButton, Me.DiagonalButton, Me.RubberButton, Me.ToolStripSeparator8, Me.SettingsButton, Me.ToolStripDropDownButton3})
        Me.ToolStrip2.Location = New System.Drawing.Point(3, 0)
        Me.ToolStrip2.Name = "ToolStrip2"
        Me.ToolStrip2.Size = New System.Drawing.Size(556, 31)
        Me.ToolStrip2.TabIndex = 3
        Me.ToolStrip2.Text = "ToolStrip2"
        '
        'ToolStripDropDownButton1
        '
        Me.ToolStripDropDownButton1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ToolStripDropDownButton1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExportAllViewsMenuItem, Me.StartSavingMeasurementsMenuItem, Me.ToolStripSeparator5, Me.PrintAllViewsMenuItem, Me.PrintAllViewsPreviewMenuItem, Me.PageSetupMenuItem})
        Me.ToolStripDropDownButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripDropDownButton1.Name = "ToolStripDropDownButton1"
        Me.ToolStripDropDownButton1.Size = New System.Drawing.Size(38, 28)
        Me.ToolStripDropDownButton1.Text = "File"
        '
        'ExportAllViewsMenuItem
        '
        Me.ExportAllViewsMenuItem.Name = "ExportAllViewsMenuItem"
        Me.ExportAllViewsMenuItem.Size = New System.Drawing.Size(221, 30)
        Me.ExportAllViewsMenuItem.Text = "Export all views to image..."
        '
        'StartSavingMeasurementsMenuItem
        '
        Me.StartSavingMeasurementsMenuItem.Image = My.Resources.Icons.Save
        Me.StartSavingMeasurementsMenuItem.Name = "StartSavingMeasurementsMenuItem"
        Me.StartSavingMeasurementsMenuItem.Size = New System.Drawing.Size(221, 30)
        Me.StartSavingMeasurementsMenuItem.Text = "Start saving measurements"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(218, 6)
        '
        'PrintAllViewsMenuItem
        '
        Me.PrintAllViewsMenuItem.Image = My.Resources.Icons.Print
        Me.PrintAllViewsMenuItem.Name = "PrintAllViewsMenuItem"
        Me.PrintAllViewsMenuItem.Size = New System.Drawing.Size(221, 30)
        Me.PrintAllViewsMenuItem.Text = "Print all views..."
        '
        'PrintAllViewsPreviewMenuItem
        '
        Me.PrintAllViewsPreviewMenuItem.Image = My.Resources.Icons.PrintPreview
        Me.PrintAllViewsPreviewMenuItem.Name = "PrintAllViewsPreviewMenuItem"
        Me.PrintAllViewsPreviewMenuItem.Size = New System.Drawing.Size(221, 30)
        Me.PrintAllViewsPreviewMenuItem.Text = "Print all views preview..."
        '
        'PageSetupMenuItem
        '
        Me.PageSetupMenuItem.Image = My.Resources.Icons.PageSetup
        Me.PageSetupMenuItem.Name = "PageSetupMenuItem"
        Me.PageSetupMenuItem.Size = New System.Drawing.Size(221, 30)
        Me.PageSetupMenuItem.Text = "Page setup..."
        '
        'OverlayButton
        '
        Me.OverlayButton.CheckOnClick = True
        Me.OverlayButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.OverlayButton.Image = CType(resources.GetObject("OverlayButton.Image"), System.Drawing.Image)
        Me.OverlayButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.OverlayButton.Name = "OverlayButton"
        Me.OverlayButton.Size = New System.Drawing.Size(30, 30)
        Me.OverlayButton.Text = "ToolStripButton1"
        Me.OverlayButton.ToolTipText = "Overlay vector layers"
        '
        'ReloadOverlaysButton
        '
        Me.ReloadOverlaysButton.CheckOnClick = True
        Me.ReloadOverlaysButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ReloadOverlaysButton.Image = CType(resources.GetObject("ReloadOverlaysButton.Image"), System.Drawing.Image)
        Me.ReloadOverlaysButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ReloadOverlaysButton.Name = "ReloadOverlaysButton"
        Me.ReloadOverlaysButton.Size = New System.Drawing.Size(30, 30)
        Me.ReloadOverlaysButton.Text = "ToolStripButton1"
        Me.ReloadOverlaysButton.ToolTipText = "Reload overlays"
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.ToolStripSeparator7.Size = New System.Drawing.Size(6, 30)
        '
        'ToolStripSplitButton2
        '
        Me.ToolStripSplitButton2.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripSplitButton2.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SingleViewMenuItem, Me.DualViewMenuItem, Me.ThreeViewMenuItem, Me.FourViewMenuItem, Me.PentaViewMenuItem})
        Me.ToolStripSplitButton2.Image = CType(resources.GetObject("ToolStripSplitButton2.Image"), System.Drawing.Image)
        Me.ToolStripSplitButton2.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripSplitButton2.Name = "ToolStripSplitButton2"
        Me.ToolStripSplitButton2.Size = New System.Drawing.Size(40, 30)
        '
        'SingleViewMenuItem
        '
        Me.SingleViewMenuItem.Name = "SingleViewMenuItem"
        Me.SingleViewMenuItem.Size = New System.Drawing.Size(133, 30)
        Me.SingleViewMenuItem.Text = "Single view"
        '
        'DualViewMenuItem
        '
        Me.DualViewMenuItem.Name = "DualViewMenuItem"
        Me.DualViewMenuItem.Size = New System.Drawing.Size(133, 30)
        Me.DualViewMenuItem.Text = "Dual view"
        '
        'ThreeViewMenuItem
        '
        Me.ThreeViewMenuItem.Name = "ThreeViewMenuItem"
        Me.ThreeViewMenuItem.Size = New System.Drawing.Size(133, 30)
        Me.ThreeViewMenuItem.Text = "Three view"
        '
        'FourViewMenuItem
        '
        Me.FourViewMenuItem.Name = "FourViewMenuItem"
        Me.FourViewMenuItem.Size = New System.Drawing.Size(133, 30)
        Me.FourViewMenuItem.Text = "Four view"
        '
        'PentaViewMenuItem
        '
        Me.PentaViewMenuItem.Name = "PentaViewMenuItem"
        Me.PentaViewMenuItem.Size = New System.Drawing.Size(133, 30)
        Me.PentaViewMenuItem.Text = "Penta view"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(6, 30)
        '
        'LocationButton
        '
        Me.LocationButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.LocationButton.Image = CType(resources.GetObject("LocationButton.Image"), System.Drawing.Image)
        Me.LocationButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.LocationButton.Name = "LocationButton"
        Me.LocationButton.Size = New System.Drawing.Size(30, 30)
        Me.LocationButton.Text = "ToolStripButton1"
        Me.LocationButton.ToolTipText = "Location tool"
        '
        'DistanceButton
        '
        Me.DistanceButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.DistanceButton.Image = CType(resources.GetObject("DistanceButton.Image"), System.Drawing.Image)
        Me.DistanceButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.DistanceButton.Name = "DistanceButton"
        Me.DistanceButton.Size = New System.Drawing.Size(30, 30)
        Me.DistanceButton.Tag = "ToolLocation"
        Me.DistanceButton.Text = "toolStripButton1"
        Me.DistanceButton.ToolTipText = "Distance tool"
        '
        'HeightButton
        '
        Me.HeightButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.HeightButton.Image = CType(resources.GetObject("HeightButton.Image"), System.Drawing.Image)
        Me.HeightButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.HeightButton.Name = "HeightButton"
        Me.HeightButton.Size = New System.Drawing.Size(30, 30)
        Me.HeightButton.Tag = "ToolLocation"
        Me.HeightButton.Text = "toolStripButton1"
        Me.HeightButton.ToolTipText = "Height tool"
        '
        'GroundLengthButton
        '
        Me.GroundLengthButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.GroundLengthButton.Image = CType(resources.GetObject("GroundLengthButton.Image"), System.Drawing.Image)
        Me.GroundLengthButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.GroundLengthButton.Name = "GroundLengthButton"
        Me.GroundLengthButton.Size = New System.Drawing.Size(30, 30)
        Me.GroundLengthButton.Tag = "ToolLocation"
        Me.GroundLengthButton.Text = "toolStripButton1"
        Me.GroundLengthButton.ToolTipText = "Ground length tool"
        '
        'BearingButton
        '
        Me.BearingButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BearingButton.Image = CType(resources.GetObject("BearingButton.Image"), System.Drawing.Image)
        Me.BearingButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BearingButton.Name = "BearingButton"
        Me.BearingButton.Size = New System.Drawing.Size(30, 30)
        Me.BearingButton.Tag = "ToolBearing"
        Me.BearingButton.Text = "toolStripButton1"
        Me.BearingButton.ToolTipText = "Bearing tool"
        '
        'AreaButton
        '
        Me.AreaButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.AreaButton.Image = CType(resources.GetObject("AreaButton.Image"), System.Drawing.Image)
        Me.AreaButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.AreaButton.Name = "AreaButton"
        Me.AreaButton.Size = New System.Drawing.Size(30, 30)
        Me.AreaButton.Tag = "ToolArea"
        Me.AreaButton.Text = "toolStripButton1"
        Me.AreaButton.ToolTipText = "Area tool"
        '
        'ElevationButton
        '
        Me.ElevationButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ElevationButton.Image = CType(resources.GetObject("ElevationButton.Image"), System.Drawing.Image)
        Me.ElevationButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ElevationButton.Name = "ElevationButton"
        Me.ElevationButton.Size = New System.Drawing.Size(30, 30)
        Me.ElevationButton.Tag = "ToolElevation"
        Me.ElevationButton.Text = "toolStripButton1"
        Me.ElevationButton.ToolTipText = "Elevation tool"
        '
        'FacadeAreaButton
        '
        Me.FacadeAreaButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.FacadeAreaButton.Image = CType(resources.GetObject("FacadeAreaButton.Image"), System.Drawing.Image)
        Me.FacadeAreaButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.FacadeAreaButton.Name = "FacadeAreaButton"
        Me.FacadeAreaButton.Size = New System.Drawing.Size(30, 30)
        Me.FacadeAreaButton.Tag = "ToolElevation"
        Me.FacadeAreaButton.Text = "toolStripButton1"
        Me.FacadeAreaButton.ToolTipText = "Facade area tool"
        '
        'DiagonalButton
        '
        Me.DiagonalButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.DiagonalButton.Image = CType(resources.GetObject("DiagonalButton.Image"), System.Drawing.Image)
        Me.DiagonalButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.DiagonalButton.Name = "DiagonalButton"
        Me.DiagonalButton.Size = New System.Drawing.Size(30, 30)
        Me.DiagonalButton.Tag = "ToolElevation"
        Me.DiagonalButton.Text = "toolStripButton1"
        Me.DiagonalButton.ToolTipText = "Diagonal length tool"
        '
        'RubberButton
        '
        Me.RubberButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.RubberButton.Image = CType(resources.GetObject("RubberButton.Image"), System.Drawing.Image)
        Me.RubberButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.RubberButton.Name = "RubberButton"
        Me.RubberButton.Size = New System.Drawing.Size(30, 30)
        Me.RubberButton.Text = "ToolStripButton1"
        Me.RubberButton.ToolTipText = "Clear map"
        '
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.ToolStripSeparator8.Size = New System.Drawing.Size(6, 30)
        '
        'SettingsButton
        '
        Me.SettingsButton.CheckOnClick = True
        Me.SettingsButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.SettingsButton.Image = CType(resources.GetObject("SettingsButton.Image"), System.Drawing.Image)
        Me.SettingsButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SettingsButton.Name = "SettingsButton"
        Me.SettingsButton.Size = New System.Drawing.Size(30, 30)
        Me.SettingsButton.Text = "ToolStripButton1"
        Me.SettingsButton.ToolTipText = "Change settings"
        '
        'ToolStripDropDownButton3
        '
        Me.ToolStripDropDownButton3.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ToolStripDropDownButton3.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FentafenWebsiteMenuItem, Me.UpdateMenuItem, Me.AboutMenuItem})
        Me.ToolStripDropDownButton3.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripDropDownButton3.Name = "ToolStripDropDownButton3"
        Me.ToolStripDropDownButton3.Size = New System.Drawing.Size(53, 30)
        Me.ToolStripDropDownButton3.Text = "About"
        '
        'FentafenWebsiteMenuItem
        '
        Me.FentafenWebsiteMenuItem.Image = My.Resources.Icons.GoToWebPage
        Me.FentafenWebsiteMenuItem.Name = "FentafenWebsiteMenuItem"
        Me.FentafenWebsiteMenuItem.Size = New System.Drawing.Size(154, 30)
        Me.FentafenWebsiteMenuItem.Text = "Fentafen website..."
        '
        'UpdateMenuItem
        '
        Me.UpdateMenuItem.Image = My.Resources.Icons.Update
        Me.UpdateMenuItem.Name = "UpdateMenuItem"
        Me.UpdateMenuItem.Size = New System.Drawing.Size(154, 30)
        Me.UpdateMenuItem.Text = "Check now for updates..."
        '
        'AboutMenuItem
        '
        Me.AboutMenuItem.Image = My.Resources.Icons.About
        Me.AboutMenuItem.Name = "AboutMenuItem"
        Me.AboutMenuItem.Size = New System.Drawing.Size(154, 30)
        Me.AboutMenuItem.Text = "About..."
        '
        'MivolorPrintDocument1
        '
        Me.MivolorPrintDocument1.DocumentName = "Urban Explorer Viewer"
        '
        'MultiMapFrame
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TopToolStripPanel)
        Me.Controls.Add(Me.BottomToolStripPanel)
        Me.Controls.Add(Me.RightToolStripPanel)
        Me.Controls.Add(Me.LeftToolStripPanel)
        Me.Controls.Add(Me.toolStripContainer2)
        Me.Name = "MultiMapFrame"
        Me.Size = New System.Drawing.Size(704, 563)
        Me.toolStripContainer2.ContentPanel.ResumeLayout(False)
        Me.toolStripContainer2.TopToolStripPanel.ResumeLayout(False)
        Me.toolStripContainer2.TopToolStripPanel.PerformLayout()
        Me.toolStripContainer2.ResumeLayout(False)
        Me.toolStripContainer2.PerformLayout()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.SplitContainer3.Panel1.ResumeLayout(False)
        Me.SplitContainer3.Panel2.ResumeLayout(False)
        Me.SplitContainer3.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        Me.SplitContainer2.ResumeLayout(False)
        Me.SplitContainer4.Panel1.ResumeLayout(False)
        Me.SplitContainer4.Panel2.ResumeLayout(False)
        Me.SplitContainer4.ResumeLayout(False)
        Me.ToolStrip2.ResumeLayout(False)
        Me.ToolStrip2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub


End Class
