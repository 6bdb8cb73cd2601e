using System;
using System.Drawing;
using System.Windows.Forms;

namespace Fentafen.Mivolor.Controls
{
  /// <summary>
  /// Class that can be used to create a map image.
  /// </summary>
  public abstract class IMapSprite : IMapButton
  {

    /// <summary>
    /// Return the location of the image.
    /// </summary>
    /// <param name="width">The width of the map.</param>
    /// <param name="height">The height of the map.</param>
    /// <returns>The rectangle that is used by the image.</returns>
    public abstract System.Drawing.Rectangle GetLocation(int width, int height);

    /// <summary>
    /// The paint method to draw a sprite.
    /// </summary>
    /// <param name="g">The graphics object.</param>
	/// <param name="width">The width of the canvas.</param>
	/// <param name="height">The height of the canvas.</param>
    public abstract void Paint(System.Drawing.Graphics g, int width, int height);

    /// <summary>
    /// Signals a mouse down event.
    /// </summary>
    /// <param name="e">The mouse arguments.</param>
    /// <returns>The value whether it used a mouse down event.</returns>
    public abstract bool OnMouseDown(System.Windows.Forms.MouseEventArgs e);

    /// <summary>
    /// Signals a mouse move event.
    /// </summary>
    /// <param name="e">The mouse arguments.</param>
    /// <returns>The value whether it used a mouse move event.</returns>
    public abstract bool OnMouseMove(System.Windows.Forms.MouseEventArgs e);

    /// <summary>
    /// Signals a mouse up event.
    /// </summary>
    /// <param name="e">The mouse arguments.</param>
    /// <returns>The value whether it used a mouse up event.</returns>
    public abstract bool OnMouseUp(System.Windows.Forms.MouseEventArgs e);

    /// <summary>
    /// Signals a mouse click event.
    /// </summary>
    /// <param name="e">The mouse arguments.</param>
    /// <returns>The value whether it used a mouse click event.</returns>
    public abstract bool OnMouseClick(System.Windows.Forms.MouseEventArgs e);

    /// <summary>
    /// Signals a mouse double click event.
    /// </summary>
    /// <param name="e">The mouse arguments.</param>
    /// <returns>The value whether it used a mouse double click event.</returns>
    public abstract bool OnMouseDoubleClick(System.Windows.Forms.MouseEventArgs e);

    /// <summary>
    /// Returns a tool tip at the location x, y.
    /// </summary>
    /// <param name="x">The x position.</param>
    /// <param name="y">The y position.</param>
    /// <returns>A tool tip.</returns>
    public abstract string GetToolTip(int x, int y);

    /// <summary>
    /// Event that will be triggered when the location of the image changes.
    /// </summary>
    public abstract event System.EventHandler MapSpriteLocationChanged;
    /// <summary>
    /// Event that will be triggered when the image of the image changes.
    /// </summary>
    public abstract event System.EventHandler MapSpriteImageChanged;
  }//end class IMapSprite
}//end namespace Fentafen.Mivolor.Controls
