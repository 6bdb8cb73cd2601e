using System.Drawing;
using System.IO;

namespace Mivolor.Controls
{
    /// <summary>
    /// The sprites' images, embedded in this assembly from Resources/*.png. Each read returns a
    /// new bitmap, as a resource designer class does.
    /// </summary>
    internal static class Icons
    {
        internal static Bitmap arrow_E { get { return Load("arrow_E"); } }
        internal static Bitmap arrow_E_on { get { return Load("arrow_E_on"); } }
        internal static Bitmap arrow_N { get { return Load("arrow_N"); } }
        internal static Bitmap arrow_N_on { get { return Load("arrow_N_on"); } }
        internal static Bitmap arrow_O { get { return Load("arrow_O"); } }
        internal static Bitmap arrow_O_on { get { return Load("arrow_O_on"); } }
        internal static Bitmap arrow_S { get { return Load("arrow_S"); } }
        internal static Bitmap arrow_S_on { get { return Load("arrow_S_on"); } }
        internal static Bitmap arrow_W { get { return Load("arrow_W"); } }
        internal static Bitmap arrow_W_on { get { return Load("arrow_W_on"); } }
        internal static Bitmap compass { get { return Load("compass"); } }
        internal static Bitmap slider { get { return Load("slider"); } }
        internal static Bitmap zoom_in { get { return Load("zoom_in"); } }
        internal static Bitmap zoom_out { get { return Load("zoom_out"); } }
        internal static Bitmap zoombar { get { return Load("zoombar"); } }

        private static Bitmap Load(string name)
        {
            MemoryStream image = new MemoryStream();
            using (Stream stream = typeof(Icons).Assembly.GetManifestResourceStream("Mivolor.Controls.Resources." + name + ".png"))
            {
                stream.CopyTo(image);
            }
            // The bitmap keeps reading its stream, so the in-memory copy stays open with it.
            return new Bitmap(image);
        }
    }
}
