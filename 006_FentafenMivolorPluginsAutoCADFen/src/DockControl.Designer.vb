Imports Fentafen.Mivolor.Controls.Ext

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DockControl
    Inherits System.Windows.Forms.UserControl

	'UserControl overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing AndAlso components IsNot Nothing Then
			components.Dispose()
		End If
		MyBase.Dispose(disposing)
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.SuspendLayout()
		' 
		' DockControl
		' 
		Me.Name = "DockControl"
		Me.Size = New System.Drawing.Size(415, 439)
		Me.ResumeLayout(False)

	End Sub
	Friend WithEvents MivolorViewer1 As MultiMapFrame
End Class
