''' <summary>
''' Does AutoCAD's part for an AutoCAD plug-in (AutoCADHost2012: 005, AutoCADHost2014: 006): opens
''' a drawing in the stand-in, creates the plug-in's DockControl in a palette, has it list its save
''' options, activates the drawing, and answers the user's pick with the point X Y given on the
''' command line when the viewer is centred on it.
''' </summary>
Module Program

    Sub Main(ByVal args As String())
        Dim x As Double = If(args.Length >= 2, Double.Parse(args(0), CultureInfo.InvariantCulture), 155000)
        Dim y As Double = If(args.Length >= 2, Double.Parse(args(1), CultureInfo.InvariantCulture), 463000)

        Dim drawing As AcadDocument = New AcadApplication().Documents.Add()

        Dim palette As New Form With {.Text = "FentafenMIVOLOR", .Size = New Size(800, 600)}
        Dim dock As New DockControl With {.Dock = DockStyle.Fill}
        palette.Controls.Add(dock)
        dock.SetTableInfo()
        drawing.Activate()

        drawing.Utility.Picks.Enqueue(New Double() {x, y, 0})
        AddHandler palette.Shown, Sub() dock.CenterViewer()
        Application.Run(palette)
    End Sub

End Module
