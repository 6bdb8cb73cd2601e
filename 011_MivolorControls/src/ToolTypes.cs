namespace Mivolor.Controls
{
	/// <summary>
	/// The different types of tools defined in the systems
	/// </summary>
	public enum ToolTypes
	{
		/// <summary>
		/// <remarks>Default value</remarks>
		/// </summary>
		None,

        /// <summary>
        /// <see cref="MeasureDiagonalTool"/>
        /// </summary>
        DiagonalMapButton,

        /// <summary>
        /// <see cref="MeasureFacadeAreaTool"/>
        /// </summary>
        FacadeAreaMapButton,

        /// <summary>
        /// <see cref="MeasureLidarTool"/>
        /// </summary>
        LidarMapButton,

        /// <summary>
        /// <see cref="MeasureLidarRectangleTool"/>
        /// </summary>
        LidarRectangleMapButton,


    }
}
