namespace Mivolor.Controls.Vector
{
    /// <summary>
    /// One attribute of a vector feature: its name, its type (a ParameterType code) and its
    /// value written as text.
    /// </summary>
    public class Parameter
    {
        /// <summary>
        /// Name of the attribute (the column name in the file).
        /// </summary>
        public string NAME;

        /// <summary>
        /// Type of the value, one of the ParameterType codes.
        /// </summary>
        public int TYPE;

        /// <summary>
        /// Value of the attribute as text.
        /// </summary>
        public string VALUE;

        /// <summary>
        /// Creates an attribute with no value yet; the reader sets TYPE and VALUE afterwards.
        /// </summary>
        public Parameter(string name)
            : this(name, ParameterType.INVALIDTYPE, string.Empty)
        {
        }

        /// <summary>
        /// Creates an attribute with its type and value.
        /// </summary>
        public Parameter(string name, int type, string value)
        {
            NAME = name;
            TYPE = type;
            VALUE = value;
        }
    }
}
