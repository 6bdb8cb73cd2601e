namespace Mivolor.Controls
{
  using System;
  using System.IO;
  using System.Collections.Generic;

  /// <summary>
  /// Permite leer los parametros de un fichero .prj
  /// </summary>
  public class PRJReader
  {

    #region StaticFunctions

    private enum TokenType
    {
      TOK_ERROR = -1,
      TOK_STRING_VALUE,
      TOK_INTEGER_VALUE,
      TOK_FLOAT_VALUE,
      TOK_IDENTIFIER,
      TOK_OPEN_BRACKETS,
      TOK_CLOSE_BRACKETS,
      TOK_COMMA,
      TOK_END
    }

    /// <summary>
    /// REad string
    /// </summary>
    /// <param name="str"></param>
    /// <param name="strptr"></param>
    /// <param name="readValue"></param>
    private static void _ReadString(string str, ref int strptr, out string readValue)
    {
      bool inScapeSequence = false;
      // strptr arrives on the opening quote. On return it points just past the closing quote.
      strptr++; // saltamos el caracter '"'
      readValue = "";
      while (str.Length > strptr && (str[strptr] != '"' || inScapeSequence))
      {
        if (!inScapeSequence)
        {
          if (str[strptr] == '\\')
          {
            inScapeSequence = true;
          }
          else
          {
            readValue += str[strptr];
          }
        }
        else
        {
          // These are C-style escapes. An unknown escape letter, including s and u, drops both the
          // backslash and the letter.
          switch (str[strptr])
          {
            case 'a': readValue += (char)0x07; break;
            case 'b': readValue += (char)0x08; break;
            case 'f': readValue += (char)0x0c; break;
            case 'n': readValue += '\n'; break;
            case 'r': readValue += '\r'; break;
            case 't': readValue += '\t'; break;
            case 'v': readValue += (char)0x0b; break;
            case '\'': readValue += '\''; break;
            case '"': readValue += '"'; break;
            case '\\': readValue += '\\'; break;
            case '?': readValue += '?'; break;

            case 's':
            case 'u':
            default:
              break;
          }

          inScapeSequence = false;
        }
        strptr++;
      }
      strptr++; // saltamos el caracter '"'

    }

    /// <summary>
    /// READ word
    /// </summary>
    /// <param name="str"></param>
    /// <param name="strptr"></param>
    /// <param name="readValue"></param>
    private static void _ReadWord(string str, ref int strptr, out string readValue)
    {
      readValue = "";
      while (strptr < str.Length && (char.IsLetterOrDigit(str[strptr]) || str[strptr] == '_'))
      {
        readValue += str[strptr];
        strptr++;
      }
    }

    /// <summary>
    /// READ number
    /// </summary>
    /// <param name="str"></param>
    /// <param name="strptr"></param>
    /// <param name="readValue"></param>
    private static void _ReadNumber(string str, ref int strptr, out string readValue)
    {
      readValue = "";
      while (strptr < str.Length &&
             ((str[strptr] >= '0' && str[strptr] <= '9') ||
              (str[strptr] == '.') ||
              (str[strptr] == '-') ||
              (str[strptr] == '+') ||
              (str[strptr] == 'E') ||
              (str[strptr] == 'e')))
      {
        readValue += str[strptr];
        strptr++;
      }
    }

    /// <summary>
    /// Read the token
    /// </summary>
    /// <param name="str"></param>
    /// <param name="strptr"></param>
    /// <param name="readValue"></param>
    /// <returns>tok type</returns>
    private static TokenType _ReadToken(string str, ref int strptr, out string readValue)
    {
      // The separators are space, tab, CR, LF, backspace, form feed and vertical tab.
      while (strptr < str.Length && "\x20\x09\x0d\x0a\x08\x0c\x0b".IndexOf(str[strptr]) >= 0)
      {
        strptr++; // saltamos los separadores
      }
      if (str.Length == strptr)
      {
        readValue = "";
        return TokenType.TOK_END;
      }

      // Control de tokens de un solo caracter
      switch (str[strptr])
      {
        case '[':
          strptr++;
          readValue = "[";
          return TokenType.TOK_OPEN_BRACKETS;

        case ']':
          strptr++;
          readValue = "]";
          return TokenType.TOK_CLOSE_BRACKETS;

        case ',':
          strptr++;
          readValue = ",";
          return TokenType.TOK_COMMA;

        case '"':
          _ReadString(str, ref strptr, out readValue);
          return TokenType.TOK_STRING_VALUE;
      }

      // control de tokens con varios caracteres
      if (char.IsLetter(str[strptr]) || str[strptr] == '_')
      {
        _ReadWord(str, ref strptr, out readValue);
        return TokenType.TOK_IDENTIFIER;
      }
      else if ((str[strptr] >= '0' && str[strptr] <= '9') ||
              (str[strptr] == '.') ||
              (str[strptr] == '-') ||
              (str[strptr] == '+'))
      {
        _ReadNumber(str, ref strptr, out readValue);
        // Only a dot makes a float, so "1e5" is reported as an integer. Both kinds are stored as
        // text.
        if (readValue.IndexOf('.') >= 0)
        {
          return TokenType.TOK_FLOAT_VALUE;
        }
        return TokenType.TOK_INTEGER_VALUE;
      }

      // No se reconoce el token como uno valido
      readValue = null;
      return TokenType.TOK_ERROR;
    }
    #endregion
    /// <summary>
    /// Keys are upper-case paths built by _ReadArray, such as PROJCS[1].GEOGCS[0]. Values are the
    /// raw token text.
    /// </summary>
    private Dictionary<string, string> _params = new Dictionary<string, string>();

    #region Constructor
    /// <summary>
    /// Constructor
    /// </summary>
    /// <param name="filePath"></param>
    public PRJReader(string filePath)
    {

      // leemos todo el fichero
      StreamReader file = new StreamReader(filePath);
      string line = "";
      string content = "";
      while (line != null)
      {
        // Lines are joined with no separator, so a token broken across two lines is read as a
        // single token.
        line = file.ReadLine();
        if (line != null)
          content += line;
      }
      file.Close();

      // obtenemos el primer token
      string readValue;
      int ptr = 0;
      // Any rejected file leaves _params empty, so every GetParam call returns null.
      if (_ReadToken(content, ref ptr, out readValue) != TokenType.TOK_IDENTIFIER)
      {
        // No es un fichero valido
        _params.Clear();
      }
      else
      {
        if (readValue.ToUpper().Equals("PROJCS") || readValue.ToUpper().Equals("GEOGCS") || readValue.ToUpper().Equals("GEOCCS"))
        {
          // leemos todos los parametros
          if (_ReadArray(readValue, content, ref ptr) != 0 || _ReadToken(content, ref ptr, out readValue) != TokenType.TOK_END)
          {
            _params.Clear();
          }
        }
        else
        {
          _params.Clear();
        }
      }

    }

    /// <summary>
    /// Reads en tokes in a string line
    /// </summary>
    /// <param name="varName"></param>
    /// <param name="fileContent"></param>
    /// <param name="ptr"></param>
    /// <returns></returns>
    private int _ReadArray(string varName, string fileContent, ref int ptr)
    {
      string readValue;

      // OpenBracket
      if (_ReadToken(fileContent, ref ptr, out readValue) != TokenType.TOK_OPEN_BRACKETS)
      {
        return -1;
      }

      int count = 0;
      while (true)
      {
        TokenType tk;
        tk = _ReadToken(fileContent, ref ptr, out readValue);
        if (tk == TokenType.TOK_IDENTIFIER)
        {
          // The index is the element's position in its parent list. For
          // PROJCS["N",GEOGCS["G",DATUM["D"]]] the keys are PROJCS[0]="N", PROJCS[1].GEOGCS[0]="G"
          // and PROJCS[1].GEOGCS[1].DATUM[0]="D".
          string nombre = string.Format("{0}[{1}].{2}", varName, count, readValue);
          // Every identifier must be followed by its own bracket list. A bare identifier or an
          // empty list fails the whole parse.
          if (_ReadArray(nombre, fileContent, ref ptr) != 0)
          {
            return -1; // Token no valido
          }
        }
        else if (tk == TokenType.TOK_STRING_VALUE || tk == TokenType.TOK_FLOAT_VALUE || tk == TokenType.TOK_INTEGER_VALUE)
        {
          string nombre = string.Format("{0}[{1}]", varName, count);
          // Keys are upper-cased on insertion, so the case of identifiers in the file does not
          // matter.
          _params.Add(nombre.ToUpper(), readValue);
        }
        else
        {
          return -1; // Token no valido
        }

        // siguiente token debe ser valor o close bracket
        tk = _ReadToken(fileContent, ref ptr, out readValue);
        if (tk == TokenType.TOK_CLOSE_BRACKETS)
        {
          break;
        }
        if (tk != TokenType.TOK_COMMA)
        {
          return -1; // No puede haber otro token
        }

        count++;

      }

      return 0; // correcto
    }
    #endregion

    #region Obtencion de Valores
    /// <summary>
    /// Devuelve el valor del parametro indicado
    /// </summary>
    /// <param name="key">PROYCS[0]</param>
    /// <returns></returns>
    public string GetParam(string key)
    {
      // devolvemos el valor del parametro si existe
      string value = null;
      // The lookup is exact and case-sensitive against the upper-cased keys, so callers must pass
      // upper case.
      if (_params.TryGetValue(key, out value))
      {
        return value;
      }
      return null;
    }

    /// <summary>
    /// se utilice D_WGS_1984 como datum principal
    /// </summary>
    /// <returns></returns>
    public bool IsWGS84Datum()
    {
      // A geographic root holds DATUM at index 1 of GEOGCS, while a projected root nests GEOGCS at
      // index 1 of PROJCS. Only these two positions are checked.
      string key = "GEOGCS[1].DATUM[0]";
      string param;
      if (!_params.TryGetValue(key, out param))
      {
        // comprobamos si esta proyectado
        key = "PROJCS[1].GEOGCS[1].DATUM[0]";
        if (!_params.TryGetValue(key, out param))
        {
          return false;
        }
      }

      // The datum name is compared without regard to case.
      return param.ToUpper().Equals("WGS84") || param.ToUpper().Equals("D_WGS_1984") || param.ToUpper().Equals("D_WGS84");
    }
    #endregion

  }
}
