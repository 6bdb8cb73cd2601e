namespace Mivolor.Controls.Vector
{
    /// <summary>
    /// Type codes of the attribute values (Parameter.TYPE).
    /// </summary>
    public static class ParameterType
    {
        /// <summary>
        /// A type that has no code of its own; the value is kept as the file's text.
        /// </summary>
        public const int INVALIDTYPE = -1;
        public const int STRINGTYPE = 0;
        public const int INTEGERTYPE = 1;
        public const int DOUBLETYPE = 2;
        public const int DATETYPE = 3;
        public const int LOGICALTYPE = 4;
    }
}
