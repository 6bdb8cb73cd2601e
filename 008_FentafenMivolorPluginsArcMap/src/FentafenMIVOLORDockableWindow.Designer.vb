<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FentafenMIVOLORDockableWindow
    Inherits System.Windows.Forms.UserControl

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'FentafenMIVOLORDockableWindow
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.Name = "FentafenMIVOLORDockableWindow"
        Me.Size = New System.Drawing.Size(300, 300)
        Me.ResumeLayout(False)

    End Sub

End Class
