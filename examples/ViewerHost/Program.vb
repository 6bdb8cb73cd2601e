''' <summary>
''' Does a plug-in's part for the viewer: a window holding a MultiMapFrame, the product name and
''' version set, then a go-to in the GIS projection (spherical Mercator unless the settings say
''' otherwise). Usage: ViewerHost.exe [X Y]; without them it goes to 260000 6250000.
''' </summary>
Module Program
    <STAThread>
    Sub Main(ByVal args() As String)
        Dim x As Double = 260000
        Dim y As Double = 6250000
        If args.Length >= 2 Then
            x = Double.Parse(args(0), Globalization.CultureInfo.InvariantCulture)
            y = Double.Parse(args(1), Globalization.CultureInfo.InvariantCulture)
        End If
        Application.EnableVisualStyles()
        Dim viewer As New Fentafen.Mivolor.Controls.Ext.MultiMapFrame()
        viewer.Dock = DockStyle.Fill
        viewer.SetProductNameAndVersion("FentafenMIVOLOR viewer host", "4.0.0")
        Dim form As New Form()
        form.Text = "FentafenMIVOLOR viewer"
        form.Size = New Size(900, 700)
        form.Controls.Add(viewer)
        AddHandler form.Shown, Sub(sender, e) viewer.GoToCoord(x, y)
        Application.Run(form)
    End Sub
End Module
