using System;
using System.Drawing;
using System.Windows.Forms;
using Fentafen.Mivolor.Controls;
using Mivolor.Controls;

/// <summary>
/// The start of the map control: a form holding a Map with its zoom bar, compass and orientation
/// sprites, over the GeoTIFF given on the command line. The buttons add an ortho layer from the
/// imaging library and a vector layer, and press the drawing and measuring tools into it. Each of
/// those classes is created in the handler that uses it, so the window opens where they cannot
/// load (under Mono, the WPF-bound ones); the status line then shows the error.
/// Usage: MapViewer.exe [GEOTIFF [DATASOURCE]], DATASOURCE being a server account of the imaging
/// library, as 002's Datasource settings write it.
/// </summary>
static class Program
{
    static Map map;
    static Label status;
    static Layer vectorLayer;

    [STAThread]
    static void Main(string[] args)
    {
        Application.EnableVisualStyles();
        var form = new Form { Text = "Mivolor map", ClientSize = new Size(900, 650) };
        map = new Map { Dock = DockStyle.Fill };
        status = new Label { Dock = DockStyle.Bottom, Height = 40 };
        var buttons = new FlowLayoutPanel { Dock = DockStyle.Top, Height = 34 };
        form.Controls.AddRange(new Control[] { map, buttons, status });

        map.AddSprite(new ZoomBarSprite(map, 10, 10));
        map.AddSprite(new NorthCompassSprite(map, 45, 10));
        map.AddSprite(new ChangeOrientationSprite(map, 10, 10, true, false));
        map.ZoomChanged += (s, e) => status.Text = "Zoom " + e.Zoom;
        map.OrientationChanged += (s, e) => status.Text = "Orientation " + e.Orientation;

        AddButton(buttons, "Ortho layer", () => AddOrthoLayer(args.Length > 1 ? args[1] : string.Empty));
        AddButton(buttons, "Vector layer", AddVectorLayer);
        AddButton(buttons, "Draw line", () => Press(new DrawLineStringMapButton(map) { VectorLayer = (VectorLayer)vectorLayer }));
        AddButton(buttons, "Draw polygon", () => Press(new DrawPolygonMapButton(map) { VectorLayer = (VectorLayer)vectorLayer }));
        AddButton(buttons, "Length", () => Press(new LengthMapButton(map) { VectorLayer = (VectorLayer)vectorLayer }));
        AddButton(buttons, "Location", () => Press(new LocationMapButton(map) { VectorLayer = (VectorLayer)vectorLayer }));

        if (args.Length > 0)
            form.Shown += (s, e) => Run(() => AddRaster(args[0]));
        Application.Run(form);
    }

    static void AddButton(FlowLayoutPanel buttons, string text, Action action)
    {
        var button = new Button { Text = text, AutoSize = true };
        button.Click += (s, e) => Run(action);
        buttons.Controls.Add(button);
    }

    /// <summary>
    /// Runs a handler and shows what went wrong, e.g. a class that cannot load here.
    /// </summary>
    static void Run(Action action)
    {
        try
        {
            action();
        }
        catch (Exception ex)
        {
            status.Text = ex.GetType().Name + ": " + ex.Message;
            Console.Error.WriteLine(ex);
        }
    }

    static void AddRaster(string path)
    {
        var layer = new TiledRasterImageLayer(map.MapContext, path, null);
        map.AddLayer(layer);
        layer.FitToScreen();
        status.Text = path;
    }

    static void AddOrthoLayer(string dataSource)
    {
        var loader = new CALTALOR.BDataLoader();
        CALTALOR.BLerror result = loader.AddDataSource(dataSource);
        if (result != CALTALOR.BLerror.BL_SUCCESS)
            throw new InvalidOperationException("The data source did not open: " + result);
        map.DataLoader = loader;
        var layer = new MossaicImageryLayer(map.MapContext, loader, true, map.Orientation, string.Empty, string.Empty, ProjectionOsr.SphericalMercator.Name);
        map.AddLayer(layer);
        status.Text = "Ortho layer added";
    }

    static void AddVectorLayer()
    {
        var layer = new VectorLayer(map, false);
        map.AddLayer(layer);
        vectorLayer = layer;
        status.Text = "Vector layer added";
    }

    static void Press(IMapButton tool)
    {
        map.AddMapButton(tool);
        tool.Pressed = true;
        status.Text = tool.GetType().Name + " pressed";
    }
}
