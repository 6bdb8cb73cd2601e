<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ProxySettingsForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ProxySettingsForm))
        Me.contextMenuStrip2 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.addToMostUsedToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.contextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.removeFromMostUsedToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.rdoProxyPrivate = New System.Windows.Forms.RadioButton()
        Me.rdoProxyNone = New System.Windows.Forms.RadioButton()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.label4 = New System.Windows.Forms.Label()
        Me.txtUser = New System.Windows.Forms.TextBox()
        Me.label3 = New System.Windows.Forms.Label()
        Me.txtAddress = New System.Windows.Forms.TextBox()
        Me.label1 = New System.Windows.Forms.Label()
        Me.contextMenuStrip2.SuspendLayout()
        Me.contextMenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'contextMenuStrip2
        '
        Me.contextMenuStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.addToMostUsedToolStripMenuItem})
        Me.contextMenuStrip2.Name = "contextMenuStrip2"
        Me.contextMenuStrip2.Size = New System.Drawing.Size(170, 26)
        '
        'addToMostUsedToolStripMenuItem
        '
        Me.addToMostUsedToolStripMenuItem.Name = "addToMostUsedToolStripMenuItem"
        Me.addToMostUsedToolStripMenuItem.Size = New System.Drawing.Size(169, 22)
        Me.addToMostUsedToolStripMenuItem.Text = "Add to most used"
        '
        'contextMenuStrip1
        '
        Me.contextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.removeFromMostUsedToolStripMenuItem})
        Me.contextMenuStrip1.Name = "contextMenuStrip1"
        Me.contextMenuStrip1.Size = New System.Drawing.Size(202, 26)
        '
        'removeFromMostUsedToolStripMenuItem
        '
        Me.removeFromMostUsedToolStripMenuItem.Name = "removeFromMostUsedToolStripMenuItem"
        Me.removeFromMostUsedToolStripMenuItem.Size = New System.Drawing.Size(201, 22)
        Me.removeFromMostUsedToolStripMenuItem.Text = "Remove from most used"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(183, 143)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 13
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(102, 143)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 12
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'rdoProxyPrivate
        '
        Me.rdoProxyPrivate.AutoSize = True
        Me.rdoProxyPrivate.Location = New System.Drawing.Point(11, 36)
        Me.rdoProxyPrivate.Name = "rdoProxyPrivate"
        Me.rdoProxyPrivate.Size = New System.Drawing.Size(148, 17)
        Me.rdoProxyPrivate.TabIndex = 35
        Me.rdoProxyPrivate.Text = "Use a private proxy server"
        Me.rdoProxyPrivate.UseVisualStyleBackColor = True
        '
        'rdoProxyNone
        '
        Me.rdoProxyNone.AutoSize = True
        Me.rdoProxyNone.Checked = True
        Me.rdoProxyNone.Location = New System.Drawing.Point(11, 12)
        Me.rdoProxyNone.Name = "rdoProxyNone"
        Me.rdoProxyNone.Size = New System.Drawing.Size(143, 17)
        Me.rdoProxyNone.TabIndex = 34
        Me.rdoProxyNone.TabStop = True
        Me.rdoProxyNone.Text = "Dont´t use a proxy server"
        Me.rdoProxyNone.UseVisualStyleBackColor = True
        '
        'txtPassword
        '
        Me.txtPassword.Enabled = False
        Me.txtPassword.Location = New System.Drawing.Point(120, 113)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(139, 20)
        Me.txtPassword.TabIndex = 33
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'label4
        '
        Me.label4.AutoSize = True
        Me.label4.Location = New System.Drawing.Point(44, 117)
        Me.label4.Name = "label4"
        Me.label4.Size = New System.Drawing.Size(56, 13)
        Me.label4.TabIndex = 32
        Me.label4.Text = "Password:"
        '
        'txtUser
        '
        Me.txtUser.Enabled = False
        Me.txtUser.Location = New System.Drawing.Point(120, 88)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.Size = New System.Drawing.Size(139, 20)
        Me.txtUser.TabIndex = 31
        '
        'label3
        '
        Me.label3.AutoSize = True
        Me.label3.Location = New System.Drawing.Point(44, 92)
        Me.label3.Name = "label3"
        Me.label3.Size = New System.Drawing.Size(32, 13)
        Me.label3.TabIndex = 30
        Me.label3.Text = "User:"
        '
        'txtAddress
        '
        Me.txtAddress.Enabled = False
        Me.txtAddress.Location = New System.Drawing.Point(120, 62)
        Me.txtAddress.Name = "txtAddress"
        Me.txtAddress.Size = New System.Drawing.Size(139, 20)
        Me.txtAddress.TabIndex = 29
        '
        'label1
        '
        Me.label1.AutoSize = True
        Me.label1.Location = New System.Drawing.Point(44, 66)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(48, 13)
        Me.label1.TabIndex = 28
        Me.label1.Text = "Address:"
        '
        'ProxySettingsForm
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(269, 177)
        Me.ControlBox = False
        Me.Controls.Add(Me.rdoProxyPrivate)
        Me.Controls.Add(Me.rdoProxyNone)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.label4)
        Me.Controls.Add(Me.txtUser)
        Me.Controls.Add(Me.label3)
        Me.Controls.Add(Me.txtAddress)
        Me.Controls.Add(Me.label1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ProxySettingsForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Proxy settings"
        Me.contextMenuStrip2.ResumeLayout(False)
        Me.contextMenuStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents contextMenuStrip2 As System.Windows.Forms.ContextMenuStrip
    Private WithEvents addToMostUsedToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents contextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Private WithEvents removeFromMostUsedToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents btnOK As System.Windows.Forms.Button
    Private WithEvents rdoProxyPrivate As System.Windows.Forms.RadioButton
    Private WithEvents rdoProxyNone As System.Windows.Forms.RadioButton
    Private WithEvents txtPassword As System.Windows.Forms.TextBox
    Private WithEvents label4 As System.Windows.Forms.Label
    Private WithEvents txtUser As System.Windows.Forms.TextBox
    Private WithEvents label3 As System.Windows.Forms.Label
    Private WithEvents txtAddress As System.Windows.Forms.TextBox
    Private WithEvents label1 As System.Windows.Forms.Label
End Class
