<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CoordinateForm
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CoordinateForm))
        Me.btnSelectProj = New System.Windows.Forms.Button
        Me.errorProvider1 = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.txtEPSGLink = New System.Windows.Forms.TextBox
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.txtLat = New System.Windows.Forms.TextBox
        Me.txtLon = New System.Windows.Forms.TextBox
        Me.label2 = New System.Windows.Forms.Label
        Me.label1 = New System.Windows.Forms.Label
        CType(Me.errorProvider1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnSelectProj
        '
        Me.btnSelectProj.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnSelectProj.Location = New System.Drawing.Point(215, 57)
        Me.btnSelectProj.Name = "btnSelectProj"
        Me.btnSelectProj.Size = New System.Drawing.Size(80, 23)
        Me.btnSelectProj.TabIndex = 34
        Me.btnSelectProj.Text = "Select..."
        Me.btnSelectProj.UseVisualStyleBackColor = True
        '
        'errorProvider1
        '
        Me.errorProvider1.ContainerControl = Me
        '
        'txtEPSGLink
        '
        Me.txtEPSGLink.Location = New System.Drawing.Point(13, 59)
        Me.txtEPSGLink.Name = "txtEPSGLink"
        Me.txtEPSGLink.ReadOnly = True
        Me.txtEPSGLink.Size = New System.Drawing.Size(196, 20)
        Me.txtEPSGLink.TabIndex = 33
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnCancel.Location = New System.Drawing.Point(202, 97)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(93, 23)
        Me.btnCancel.TabIndex = 32
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnOK.Location = New System.Drawing.Point(108, 98)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(88, 23)
        Me.btnOK.TabIndex = 31
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'txtLat
        '
        Me.txtLat.Location = New System.Drawing.Point(95, 33)
        Me.txtLat.Name = "txtLat"
        Me.txtLat.Size = New System.Drawing.Size(175, 20)
        Me.txtLat.TabIndex = 30
        '
        'txtLon
        '
        Me.txtLon.Location = New System.Drawing.Point(95, 7)
        Me.txtLon.Name = "txtLon"
        Me.txtLon.Size = New System.Drawing.Size(175, 20)
        Me.txtLon.TabIndex = 29
        '
        'label2
        '
        Me.label2.AutoSize = True
        Me.label2.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.label2.Location = New System.Drawing.Point(10, 36)
        Me.label2.Name = "label2"
        Me.label2.Size = New System.Drawing.Size(70, 13)
        Me.label2.TabIndex = 28
        Me.label2.Text = "Y or Latitude:"
        '
        'label1
        '
        Me.label1.AutoSize = True
        Me.label1.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.label1.Location = New System.Drawing.Point(10, 10)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(79, 13)
        Me.label1.TabIndex = 27
        Me.label1.Text = "X or Longitude:"
        '
        'CoordinateForm
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(304, 128)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnSelectProj)
        Me.Controls.Add(Me.txtEPSGLink)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.txtLat)
        Me.Controls.Add(Me.txtLon)
        Me.Controls.Add(Me.label2)
        Me.Controls.Add(Me.label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "CoordinateForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Go to coordinate"
        CType(Me.errorProvider1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents btnSelectProj As System.Windows.Forms.Button
    Private WithEvents errorProvider1 As System.Windows.Forms.ErrorProvider
    Private WithEvents txtEPSGLink As System.Windows.Forms.TextBox
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents btnOK As System.Windows.Forms.Button
    Private WithEvents txtLat As System.Windows.Forms.TextBox
    Private WithEvents txtLon As System.Windows.Forms.TextBox
    Private WithEvents label2 As System.Windows.Forms.Label
    Private WithEvents label1 As System.Windows.Forms.Label
End Class
