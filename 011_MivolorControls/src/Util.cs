using System.Globalization;

namespace Mivolor.Controls
{
    /// <summary>
    /// Shared helpers for writing numbers in map texts (coordinates, bounds, WKT).
    /// </summary>
    public static class Util
    {
        /// <summary>
        /// Culture-independent number format: '.' as decimal separator and no group separator,
        /// so that the texts read back the same on every machine.
        /// </summary>
        public static readonly NumberFormatInfo NFormat = CultureInfo.InvariantCulture.NumberFormat;
    }
}
