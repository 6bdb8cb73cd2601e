Imports Fentafen.Mivolor.Controls.Labels

Partial Class MultiMapFrame
    Inherits System.Windows.Forms.UserControl

    Friend WithEvents SplitContainer4 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer2 As System.Windows.Forms.SplitContainer
    Friend WithEvents TopToolStripPanel As System.Windows.Forms.ToolStripPanel
    Friend WithEvents BottomToolStripPanel As System.Windows.Forms.ToolStripPanel
    Friend WithEvents RightToolStripPanel As System.Windows.Forms.ToolStripPanel
    Friend WithEvents LeftToolStripPanel As System.Windows.Forms.ToolStripPanel
    Friend WithEvents toolStripContainer2 As System.Windows.Forms.ToolStripContainer
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer3 As System.Windows.Forms.SplitContainer
    Friend WithEvents MivolorPrintDocument1 As Fentafen.Mivolor.Controls.MivolorPrintDocument
    Friend WithEvents ToolStrip2 As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripDropDownButton1 As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents ExportAllViewsMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StartSavingMeasurementsMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents PrintAllViewsMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PrintAllViewsPreviewMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PageSetupMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OverlayButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ReloadOverlaysButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents LocationButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents GroundLengthButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents BearingButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents AreaButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents DiagonalButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents RubberButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripDropDownButton3 As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents FentafenWebsiteMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UpdateMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DistanceButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents HeightButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ElevationButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents FacadeAreaButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSplitButton2 As System.Windows.Forms.ToolStripSplitButton
    Friend WithEvents SingleViewMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents DualViewMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FourViewMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ThreeViewMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PentaViewMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SettingsButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ViewFrame1 As MapFrame
    Friend WithEvents ViewFrame2 As MapFrame
    Friend WithEvents ViewFrame3 As MapFrame
    Friend WithEvents ViewFrame4 As MapFrame
    Friend WithEvents ViewFrame5 As MapFrame

End Class
