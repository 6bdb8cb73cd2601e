using System;
namespace Mivolor.Controls
{
    /// <summary>
    /// Class containing a pair of images and the corresponding icon type
    /// </summary>
    [Serializable()]
    public enum SymbolIconType
    {
        /// <summary>
        /// The explicit values fix each member's number, so reordering the members does not change
        /// it.
        /// </summary>
        Circle = 0,
        Square = 1,
        Triangle = 2,
        Star = 3,
        Cross = 4,
        X = 5,
        Asterisk = 6,
        Image = 7,
        Point = 8, // Special case
    }
}
