using System.Linq;
using System.Windows.Forms;

namespace Fentafen.Mivolor.Controls
{
    /// <summary>
    /// Defines a tool that can be used to removes all features from a chosen layer
    /// </summary>
    public class LayerEraserMapButton : IMapButton
    {
        private bool _pressed;
        private VectorLayer _layer;
        private Map _map;

        /// <summary>
        /// Create a new tool
        /// </summary>
        /// <param name="map">the map object this tool will be attached to</param>
        public LayerEraserMapButton(Map map)
            : base()
        {
            // The map is kept only to request a repaint after the layer is emptied.
            _map = map;
        }

        /// <summary>
        /// Releases all resources
        /// </summary>
        public override void UnregisterMap()
        {
        }

        public override void InvalidateCurrentOperation()
        {
        }

        /// <summary>
        /// Defines the layer for which all features will be removed
        /// </summary>
        public VectorLayer VectorLayer
        {
            get { return _layer; }
            set { _layer = value; }
        }

        /// <summary>
        /// Indicates or defines if this tool is activated in the map
        /// </summary>
        public override bool Pressed
        {
            get { return _pressed; }
            set
            {
                // Pressing acts once, immediately: setting true with both map and layer set
                // deletes every feature of the layer. Setting false, or a missing map or layer,
                // does nothing.
                if (value && _map != null && _layer != null)
                {
                    VectorLayer layer = _layer;
                    // Delete, redraw the layer, then repaint the map, so that the emptied layer is
                    // shown.
                    layer.DeleteAllFeatures();
                    layer.Invalidate(); layer.EmitRequestRepaint();
                    _map.OnRepaintEvent();
                }
            }
        }

        /// <summary>
        /// Gets the cursor to display when the mouse hovers over the map with this tool activated
        /// </summary>
        public override Cursor MapCursor
        {
            // Same cursor whatever the state, since the tool does nothing on the map itself.
            get { return Cursors.No; }
        }
    }
}
