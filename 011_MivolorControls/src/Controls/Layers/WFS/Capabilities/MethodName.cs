namespace Mivolor.Controls.Controls.Layers.WFS.Capabilities
{
    /// <summary>  Method names. </summary>
    public enum MethodName
    {
        /// <summary> Get method. </summary>
        Get,
        
        /// <summary> Post method. </summary>
        Post
    }
}
