namespace Mivolor.Controls.Formatters
{
    /// <summary>
    /// Enumeration containing the different types of tokens
    /// </summary>
    enum TokenType
    {
        /// <summary>
        /// Values follow declaration order, so inserting a member renumbers every member after it.
        /// </summary>
        Word,
        Number,
        Eol,
        Eof,
        Whitespace,
        Symbol
    };
}
