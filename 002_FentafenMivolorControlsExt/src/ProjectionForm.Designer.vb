<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ProjectionForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Me.components = New System.ComponentModel.Container()
        Me.contextMenuStrip2 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.addToMostUsedToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.contextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.removeFromMostUsedToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.label1 = New System.Windows.Forms.Label()
        Me.lstMostUsed = New System.Windows.Forms.ListBox()
        Me.label2 = New System.Windows.Forms.Label()
        Me.lstAll = New System.Windows.Forms.ListBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.contextMenuStrip2.SuspendLayout()
        Me.contextMenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'contextMenuStrip2
        '
        Me.contextMenuStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.addToMostUsedToolStripMenuItem})
        Me.contextMenuStrip2.Name = "contextMenuStrip2"
        '
        'addToMostUsedToolStripMenuItem
        '
        Me.addToMostUsedToolStripMenuItem.Name = "addToMostUsedToolStripMenuItem"
        Me.addToMostUsedToolStripMenuItem.Text = "Add to most used"
        '
        'contextMenuStrip1
        '
        Me.contextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.removeFromMostUsedToolStripMenuItem})
        Me.contextMenuStrip1.Name = "contextMenuStrip1"
        '
        'removeFromMostUsedToolStripMenuItem
        '
        Me.removeFromMostUsedToolStripMenuItem.Name = "removeFromMostUsedToolStripMenuItem"
        Me.removeFromMostUsedToolStripMenuItem.Text = "Remove from most used"
        '
        'label1
        '
        Me.label1.AutoSize = True
        Me.label1.Location = New System.Drawing.Point(10, 9)
        Me.label1.Name = "label1"
        Me.label1.Text = "Most used:"
        '
        'lstMostUsed
        '
        Me.lstMostUsed.ContextMenuStrip = Me.contextMenuStrip1
        Me.lstMostUsed.Location = New System.Drawing.Point(13, 27)
        Me.lstMostUsed.Name = "lstMostUsed"
        Me.lstMostUsed.Size = New System.Drawing.Size(380, 82)
        Me.lstMostUsed.TabIndex = 0
        '
        'label2
        '
        Me.label2.AutoSize = True
        Me.label2.Location = New System.Drawing.Point(10, 116)
        Me.label2.Name = "label2"
        Me.label2.Text = "All projections:"
        '
        'lstAll
        '
        Me.lstAll.ContextMenuStrip = Me.contextMenuStrip2
        Me.lstAll.Location = New System.Drawing.Point(13, 134)
        Me.lstAll.Name = "lstAll"
        Me.lstAll.Size = New System.Drawing.Size(380, 212)
        Me.lstAll.TabIndex = 1
        '
        'btnOK
        '
        Me.btnOK.Enabled = False
        Me.btnOK.Location = New System.Drawing.Point(206, 356)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(88, 23)
        Me.btnOK.TabIndex = 2
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(300, 356)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(93, 23)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'ProjectionForm
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(405, 389)
        Me.Controls.Add(Me.label1)
        Me.Controls.Add(Me.lstMostUsed)
        Me.Controls.Add(Me.label2)
        Me.Controls.Add(Me.lstAll)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ProjectionForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Select projection"
        Me.contextMenuStrip2.ResumeLayout(False)
        Me.contextMenuStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents contextMenuStrip2 As System.Windows.Forms.ContextMenuStrip
    Private WithEvents addToMostUsedToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents contextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Private WithEvents removeFromMostUsedToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents label1 As System.Windows.Forms.Label
    Private WithEvents lstMostUsed As System.Windows.Forms.ListBox
    Private WithEvents label2 As System.Windows.Forms.Label
    Private WithEvents lstAll As System.Windows.Forms.ListBox
    Private WithEvents btnOK As System.Windows.Forms.Button
    Private WithEvents btnCancel As System.Windows.Forms.Button
End Class
