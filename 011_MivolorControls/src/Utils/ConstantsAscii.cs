namespace Mivolor.Utils
{
    /// <summary>
    /// ASCII codes used to build random names.
    /// </summary>
    public static class ConstantsAscii
    {
        /// <summary>
        /// Code of 'a'.
        /// </summary>
        public const int ASCII_LOWERCASE_A = 97;

        /// <summary>
        /// Code of 'z'.
        /// </summary>
        public const int ASCII_LOWERCASE_Z = 122;
    }
}
