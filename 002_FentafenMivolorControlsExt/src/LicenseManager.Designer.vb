<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LicenseManager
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(LicenseManager))
        Me.PictureBox3 = New System.Windows.Forms.PictureBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnAddDatasource = New System.Windows.Forms.Button()
        Me.btnDelete = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.lvwLicenses = New System.Windows.Forms.ListView()
        Me.chLicenseFile = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chLicenseDate = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chLicenseType = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PictureBox3
        '
        Me.PictureBox3.Image = CType(resources.GetObject("PictureBox3.Image"), System.Drawing.Image)
        Me.PictureBox3.Location = New System.Drawing.Point(467, -9)
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.Size = New System.Drawing.Size(143, 56)
        Me.PictureBox3.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox3.TabIndex = 7
        Me.PictureBox3.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 34)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(82, 13)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "Licenses found:"
        '
        'btnAddDatasource
        '
        Me.btnAddDatasource.Image = CType(resources.GetObject("btnAddDatasource.Image"), System.Drawing.Image)
        Me.btnAddDatasource.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnAddDatasource.Location = New System.Drawing.Point(327, 203)
        Me.btnAddDatasource.Name = "btnAddDatasource"
        Me.btnAddDatasource.Size = New System.Drawing.Size(153, 40)
        Me.btnAddDatasource.TabIndex = 10
        Me.btnAddDatasource.Text = "Add new license..."
        Me.btnAddDatasource.UseVisualStyleBackColor = True
        '
        'btnDelete
        '
        Me.btnDelete.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnDelete.Image = CType(resources.GetObject("btnDelete.Image"), System.Drawing.Image)
        Me.btnDelete.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnDelete.Location = New System.Drawing.Point(565, 55)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(45, 36)
        Me.btnDelete.TabIndex = 43
        Me.btnDelete.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(486, 203)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(124, 40)
        Me.btnClose.TabIndex = 44
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'lvwLicenses
        '
        Me.lvwLicenses.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.chLicenseFile, Me.chLicenseDate, Me.chLicenseType})
        Me.lvwLicenses.FullRowSelect = True
        Me.lvwLicenses.Location = New System.Drawing.Point(15, 55)
        Me.lvwLicenses.Name = "lvwLicenses"
        Me.lvwLicenses.Size = New System.Drawing.Size(544, 139)
        Me.lvwLicenses.TabIndex = 45
        Me.lvwLicenses.UseCompatibleStateImageBehavior = False
        Me.lvwLicenses.View = System.Windows.Forms.View.Details
        '
        'chLicenseFile
        '
        Me.chLicenseFile.Text = "File"
        Me.chLicenseFile.Width = 330
        '
        'chLicenseDate
        '
        Me.chLicenseDate.Text = "Expiration date"
        Me.chLicenseDate.Width = 100
        '
        'chLicenseType
        '
        Me.chLicenseType.Text = "Type"
        Me.chLicenseType.Width = 80
        '
        'LicenseManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(616, 252)
        Me.Controls.Add(Me.lvwLicenses)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnDelete)
        Me.Controls.Add(Me.btnAddDatasource)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.PictureBox3)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "LicenseManager"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "License Manager"
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnAddDatasource As System.Windows.Forms.Button
    Private WithEvents btnDelete As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents lvwLicenses As System.Windows.Forms.ListView
    Friend WithEvents chLicenseFile As System.Windows.Forms.ColumnHeader
    Friend WithEvents chLicenseDate As System.Windows.Forms.ColumnHeader
    Friend WithEvents chLicenseType As System.Windows.Forms.ColumnHeader
End Class
