namespace Mivolor.Controls.Controls.Layers.WFS
{
    /// <summary>
    /// ServiceType
    /// </summary>
    public enum ServiceType
    {
        /// <summary>
        /// WMS
        /// </summary>
        WMS,
        /// <summary>
        /// WFS
        /// </summary>
        WFS
    }
}
