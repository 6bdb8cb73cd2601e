using System;
using System.Globalization;
using System.Windows.Forms;
using Fentafen.Mivolor.Plugins.Mapinfo;

/// <summary>
/// Does MapInfo's part for the viewer: creates the ViewerForm, names the host and shows it, then
/// calls it as the MapBasic side does: sends the viewer to a map point, polls which views moved
/// and reads their footprints and the main view's centre, offers a table for saving measurements,
/// and overlays a vector layer of points and a polyline in the host's own style. Coordinates are
/// in the GIS projection of the settings (spherical Mercator unless changed).
/// Usage: MapInfoHost.exe [X Y]
/// </summary>
static class Program
{
    [STAThread]
    static void Main(string[] args)
    {
        double x = args.Length > 1 ? double.Parse(args[0], CultureInfo.InvariantCulture) : 2776000;
        double y = args.Length > 1 ? double.Parse(args[1], CultureInfo.InvariantCulture) : 8437000;
        var viewer = new ViewerForm();
        viewer.SetProductNameAndVersion("MapInfo Professional", "12.0");
        viewer.Show();
        Application.DoEvents();

        viewer.GoToCoord(x, y);
        Application.DoEvents();
        // MapInfo's timer: a moved view gives its footprint; the map follows the main view.
        for (int i = 1; i <= 5; i++)
        {
            if (viewer.GetExtentChanged(i))
                Console.WriteLine("View {0} ({1}) visible UL {2:0.#} {3:0.#} LR {4:0.#} {5:0.#}", i, viewer.GetViewType(i),
                    viewer.GetVisibleULx(i), viewer.GetVisibleULy(i), viewer.GetVisibleLRx(i), viewer.GetVisibleLRy(i));
        }
        Console.WriteLine("Main view centre {0:0.#} {1:0.#}", viewer.GetMainViewCenterX(), viewer.GetMainViewCenterY());

        viewer.RemoveAllTableInfo();
        viewer.AddTableInfo("Parcels,AREA,HEIGHT,X,Y");

        // The vector layer is WPF-bound (its pens), so under Mono the overlay stops at its type.
        try
        {
            viewer.AddVectorLayer("Parcels", 0, true, true, false);
            viewer.AddSimpleSymbolInLayerStyle("Parcels", 0, true, "FilledCircle", 255, 0, 0, 255, 8, 8, 0, 0, 0, 1);
            viewer.AddPenInLayerStyle("Parcels", 0, true, 0, 0, 255, 255, "Flat", 0, "Solid", "Round", "Round", "Round", 2);
            viewer.StartAddingVertexes();
            viewer.AddVertex(x - 40, y - 40);
            viewer.AddVertex(x + 40, y + 40);
            viewer.AddPointsFromVertexes("Parcels", 0, true, true);
            viewer.StartAddingVertexes();
            viewer.AddVertex(x - 60, y);
            viewer.AddVertex(x, y + 30);
            viewer.AddVertex(x + 60, y);
            viewer.AddPolylineFromVertexes("Parcels", 0, true, true);
            viewer.DrawLayer("Parcels", 0, true);
            viewer.RedrawViewer(0);
            Application.DoEvents();
            Console.WriteLine("Overlaid layer Parcels: 2 points and a polyline");
        }
        catch (TypeLoadException e)
        {
            Console.WriteLine("No overlay: " + e.Message);
        }

        viewer.Close();
        Console.WriteLine("Closed: the viewer is {0}", viewer.Visible ? "still shown" : "hidden");
    }
}
