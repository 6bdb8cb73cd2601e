namespace Mivolor.Controls.Controls.Layers.WFS.Capabilities
{
    /// <summary> Operation name. </summary>
    public enum OperationName
    {
        /// <summary> DescribeFeatureType operation. </summary>
        DescribeFeatureType,

        /// <summary> DescribeLayer operation (SLD). </summary>
        DescribeLayer,

        /// <summary> GetCapabilities operation. </summary>
        GetCapabilities,

        /// <summary> GetFeature operation. </summary>
        GetFeature,

        /// <summary> GetFeatureInfo operation. </summary>
        GetFeatureInfo,

        /// <summary> GetFeatureWithLock operation. </summary>
        GetFeatureWithLock,

        /// <summary> GetLegendGraphic operation (SLD). </summary>
        GetLegendGraphic,

        /// <summary> GetMap operation. </summary>
        GetMap,

        /// <summary> LockFeature operation. </summary>
        LockFeature,

        /// <summary> Transaction operation. </summary>
        Transaction,

        /// <summary> Unknown operation. </summary>
        Unknown
    }
}
