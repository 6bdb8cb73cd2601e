<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConfigureOverlaylayers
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
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.cmbToYear = New System.Windows.Forms.ComboBox
        Me.cmbFromYear = New System.Windows.Forms.ComboBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.chkAllDates = New System.Windows.Forms.CheckBox
        Me.btnClose = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.btnDown = New System.Windows.Forms.Button
        Me.btnUp = New System.Windows.Forms.Button
        Me.btnRemove = New System.Windows.Forms.Button
        Me.btnAdd = New System.Windows.Forms.Button
        Me.lstSelected = New System.Windows.Forms.ListBox
        Me.lstAvailable = New System.Windows.Forms.ListBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.bt_s = New System.Windows.Forms.Button
        Me.bt_e = New System.Windows.Forms.Button
        Me.bt_o = New System.Windows.Forms.Button
        Me.bt_w = New System.Windows.Forms.Button
        Me.bt_n = New System.Windows.Forms.Button
        Me.rb_nofollow = New System.Windows.Forms.RadioButton
        Me.rb_follow = New System.Windows.Forms.RadioButton
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.cmbToYear)
        Me.GroupBox2.Controls.Add(Me.cmbFromYear)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.chkAllDates)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 339)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(462, 147)
        Me.GroupBox2.TabIndex = 2
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Date range selection"
        '
        'cmbToYear
        '
        Me.cmbToYear.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbToYear.FormattingEnabled = True
        Me.cmbToYear.Location = New System.Drawing.Point(222, 104)
        Me.cmbToYear.Name = "cmbToYear"
        Me.cmbToYear.Size = New System.Drawing.Size(127, 21)
        Me.cmbToYear.TabIndex = 5
        '
        'cmbFromYear
        '
        Me.cmbFromYear.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFromYear.FormattingEnabled = True
        Me.cmbFromYear.Location = New System.Drawing.Point(56, 104)
        Me.cmbFromYear.Name = "cmbFromYear"
        Me.cmbFromYear.Size = New System.Drawing.Size(127, 21)
        Me.cmbFromYear.TabIndex = 4
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(219, 86)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(43, 13)
        Me.Label5.TabIndex = 3
        Me.Label5.Text = "To year"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(54, 86)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(53, 13)
        Me.Label4.TabIndex = 2
        Me.Label4.Text = "From year"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(29, 61)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(91, 13)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Select date range"
        '
        'chkAllDates
        '
        Me.chkAllDates.AutoSize = True
        Me.chkAllDates.Location = New System.Drawing.Point(32, 32)
        Me.chkAllDates.Name = "chkAllDates"
        Me.chkAllDates.Size = New System.Drawing.Size(111, 17)
        Me.chkAllDates.TabIndex = 0
        Me.chkAllDates.Text = "All available dates"
        Me.chkAllDates.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(363, 492)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(113, 23)
        Me.btnClose.TabIndex = 5
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(243, 492)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(114, 23)
        Me.btnOK.TabIndex = 4
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btnDown)
        Me.GroupBox1.Controls.Add(Me.btnUp)
        Me.GroupBox1.Controls.Add(Me.btnRemove)
        Me.GroupBox1.Controls.Add(Me.btnAdd)
        Me.GroupBox1.Controls.Add(Me.lstSelected)
        Me.GroupBox1.Controls.Add(Me.lstAvailable)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(459, 204)
        Me.GroupBox1.TabIndex = 6
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Layer name"
        '
        'btnDown
        '
        Me.btnDown.Image = My.Resources.Icons.arrow_down_50
        Me.btnDown.Location = New System.Drawing.Point(411, 90)
        Me.btnDown.Name = "btnDown"
        Me.btnDown.Size = New System.Drawing.Size(29, 27)
        Me.btnDown.TabIndex = 16
        Me.btnDown.UseVisualStyleBackColor = True
        '
        'btnUp
        '
        Me.btnUp.Image = My.Resources.Icons.arrow_up_50
        Me.btnUp.Location = New System.Drawing.Point(411, 61)
        Me.btnUp.Name = "btnUp"
        Me.btnUp.Size = New System.Drawing.Size(29, 27)
        Me.btnUp.TabIndex = 15
        Me.btnUp.UseVisualStyleBackColor = True
        '
        'btnRemove
        '
        Me.btnRemove.Location = New System.Drawing.Point(200, 91)
        Me.btnRemove.Name = "btnRemove"
        Me.btnRemove.Size = New System.Drawing.Size(25, 24)
        Me.btnRemove.TabIndex = 14
        Me.btnRemove.Text = "<"
        Me.btnRemove.UseVisualStyleBackColor = True
        '
        'btnAdd
        '
        Me.btnAdd.Location = New System.Drawing.Point(200, 61)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(25, 24)
        Me.btnAdd.TabIndex = 13
        Me.btnAdd.Text = ">"
        Me.btnAdd.UseVisualStyleBackColor = True
        '
        'lstSelected
        '
        Me.lstSelected.FormattingEnabled = True
        Me.lstSelected.Location = New System.Drawing.Point(231, 42)
        Me.lstSelected.Name = "lstSelected"
        Me.lstSelected.Size = New System.Drawing.Size(174, 147)
        Me.lstSelected.TabIndex = 12
        '
        'lstAvailable
        '
        Me.lstAvailable.FormattingEnabled = True
        Me.lstAvailable.Location = New System.Drawing.Point(20, 42)
        Me.lstAvailable.Name = "lstAvailable"
        Me.lstAvailable.Size = New System.Drawing.Size(174, 147)
        Me.lstAvailable.TabIndex = 11
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(228, 26)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(138, 13)
        Me.Label2.TabIndex = 10
        Me.Label2.Text = "Selected tiled overlay layers"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(17, 26)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(139, 13)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "Available tiled overlay layers"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.bt_s)
        Me.GroupBox3.Controls.Add(Me.bt_e)
        Me.GroupBox3.Controls.Add(Me.bt_o)
        Me.GroupBox3.Controls.Add(Me.bt_w)
        Me.GroupBox3.Controls.Add(Me.bt_n)
        Me.GroupBox3.Controls.Add(Me.rb_nofollow)
        Me.GroupBox3.Controls.Add(Me.rb_follow)
        Me.GroupBox3.Location = New System.Drawing.Point(18, 222)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(453, 111)
        Me.GroupBox3.TabIndex = 7
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Orientation type"
        '
        'bt_s
        '
        Me.bt_s.Location = New System.Drawing.Point(287, 70)
        Me.bt_s.Name = "bt_s"
        Me.bt_s.Size = New System.Drawing.Size(25, 25)
        Me.bt_s.TabIndex = 6
        Me.bt_s.Text = "S"
        Me.bt_s.UseVisualStyleBackColor = True
        '
        'bt_e
        '
        Me.bt_e.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bt_e.Location = New System.Drawing.Point(313, 44)
        Me.bt_e.Name = "bt_e"
        Me.bt_e.Size = New System.Drawing.Size(25, 25)
        Me.bt_e.TabIndex = 5
        Me.bt_e.Text = "E"
        Me.bt_e.UseVisualStyleBackColor = True
        '
        'bt_o
        '
        Me.bt_o.Location = New System.Drawing.Point(287, 44)
        Me.bt_o.Name = "bt_o"
        Me.bt_o.Size = New System.Drawing.Size(25, 25)
        Me.bt_o.TabIndex = 4
        Me.bt_o.Text = "O"
        Me.bt_o.UseVisualStyleBackColor = True
        '
        'bt_w
        '
        Me.bt_w.Location = New System.Drawing.Point(261, 44)
        Me.bt_w.Name = "bt_w"
        Me.bt_w.Size = New System.Drawing.Size(25, 25)
        Me.bt_w.TabIndex = 3
        Me.bt_w.Text = "W"
        Me.bt_w.UseVisualStyleBackColor = True
        '
        'bt_n
        '
        Me.bt_n.ForeColor = System.Drawing.SystemColors.ControlText
        Me.bt_n.Location = New System.Drawing.Point(287, 19)
        Me.bt_n.Name = "bt_n"
        Me.bt_n.Size = New System.Drawing.Size(25, 25)
        Me.bt_n.TabIndex = 2
        Me.bt_n.Text = "N"
        Me.bt_n.UseVisualStyleBackColor = True
        '
        'rb_nofollow
        '
        Me.rb_nofollow.AutoSize = True
        Me.rb_nofollow.Location = New System.Drawing.Point(26, 70)
        Me.rb_nofollow.Name = "rb_nofollow"
        Me.rb_nofollow.Size = New System.Drawing.Size(107, 17)
        Me.rb_nofollow.TabIndex = 1
        Me.rb_nofollow.TabStop = True
        Me.rb_nofollow.Text = "Select orientation"
        Me.rb_nofollow.UseVisualStyleBackColor = True
        '
        'rb_follow
        '
        Me.rb_follow.AutoSize = True
        Me.rb_follow.Location = New System.Drawing.Point(26, 37)
        Me.rb_follow.Name = "rb_follow"
        Me.rb_follow.Size = New System.Drawing.Size(130, 17)
        Me.rb_follow.TabIndex = 0
        Me.rb_follow.TabStop = True
        Me.rb_follow.Text = "Follow user orientation"
        Me.rb_follow.UseVisualStyleBackColor = True
        '
        'ConfigureOverlaylayers
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(483, 527)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.GroupBox2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ConfigureOverlaylayers"
        Me.Text = "Configure tiled overlay layers"
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents cmbToYear As System.Windows.Forms.ComboBox
    Friend WithEvents cmbFromYear As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents chkAllDates As System.Windows.Forms.CheckBox
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents btnDown As System.Windows.Forms.Button
    Friend WithEvents btnUp As System.Windows.Forms.Button
    Friend WithEvents btnRemove As System.Windows.Forms.Button
    Friend WithEvents btnAdd As System.Windows.Forms.Button
    Friend WithEvents lstSelected As System.Windows.Forms.ListBox
    Friend WithEvents lstAvailable As System.Windows.Forms.ListBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents bt_s As System.Windows.Forms.Button
    Friend WithEvents bt_e As System.Windows.Forms.Button
    Friend WithEvents bt_o As System.Windows.Forms.Button
    Friend WithEvents bt_w As System.Windows.Forms.Button
    Friend WithEvents bt_n As System.Windows.Forms.Button
    Friend WithEvents rb_nofollow As System.Windows.Forms.RadioButton
    Friend WithEvents rb_follow As System.Windows.Forms.RadioButton

End Class
