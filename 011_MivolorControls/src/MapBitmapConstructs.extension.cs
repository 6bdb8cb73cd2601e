/*
 * Tests whether every bit of an expected MapBitmapConstructs value is set in another.
 */
namespace Mivolor.Controls
{
    internal static class MapExtensions
    {
        internal static bool IsFlaged(this MapBitmapConstructs actualValue, MapBitmapConstructs expected)
        {
            return (actualValue & expected) == expected;
        }
    }
}
