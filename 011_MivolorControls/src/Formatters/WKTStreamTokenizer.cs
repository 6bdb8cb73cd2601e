using System;
using System.Globalization;
using System.IO;
using System.Text;

namespace Mivolor.Controls.Formatters
{
    /// <summary>
    /// Splits Well-Known Text into tokens: words (letters, digits and '_', starting with a
    /// letter), numbers (optional sign, digits, '.', exponent) and one-character symbols such as
    /// '(', ')' and ','. White space and line ends between tokens are skipped.
    /// </summary>
    internal class WKTStreamTokenizer
    {
        private readonly TextReader _reader;
        private TokenType _currentType = TokenType.Eof;
        private string _currentValue = string.Empty;

        public WKTStreamTokenizer(TextReader reader)
        {
            if (reader == null)
            {
                throw new ArgumentNullException("reader");
            }
            _reader = reader;
        }

        /// <summary>
        /// Reads the next token and returns its type; Eof at the end of the text.
        /// </summary>
        public TokenType NextToken()
        {
            int c = _reader.Peek();
            while (c != -1 && char.IsWhiteSpace((char)c))
            {
                _reader.Read();
                c = _reader.Peek();
            }

            StringBuilder token = new StringBuilder();
            if (c == -1)
            {
                _currentType = TokenType.Eof;
            }
            else if (char.IsLetter((char)c))
            {
                while (c != -1 && (char.IsLetterOrDigit((char)c) || c == '_'))
                {
                    token.Append((char)_reader.Read());
                    c = _reader.Peek();
                }
                _currentType = TokenType.Word;
            }
            else if (char.IsDigit((char)c) || c == '-' || c == '+' || c == '.')
            {
                // The exponent sign is taken only right after 'e' or 'E'.
                char previous = '\0';
                while (c != -1 && (char.IsDigit((char)c) || c == '.' || c == 'e' || c == 'E'
                    || ((c == '-' || c == '+') && (token.Length == 0 || previous == 'e' || previous == 'E'))))
                {
                    previous = (char)_reader.Read();
                    token.Append(previous);
                    c = _reader.Peek();
                }
                _currentType = TokenType.Number;
            }
            else
            {
                token.Append((char)_reader.Read());
                _currentType = TokenType.Symbol;
            }
            _currentValue = token.ToString();
            return _currentType;
        }

        /// <summary>
        /// The text of the current token (empty at the end of the text).
        /// </summary>
        public string GetStringValue()
        {
            return _currentValue;
        }

        /// <summary>
        /// The value of the current token, which must be a number.
        /// </summary>
        public double GetNumericValue()
        {
            double value;
            if (_currentType != TokenType.Number
                || !double.TryParse(_currentValue, NumberStyles.Float, CultureInfo.InvariantCulture, out value))
            {
                throw new Exception("Expected a number but encountered '" + _currentValue + "'");
            }
            return value;
        }
    }
}
