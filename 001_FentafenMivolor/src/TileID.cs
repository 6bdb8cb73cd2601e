using System;

namespace Fentafen.Mivolor
{
  /// <summary>
  /// Class that represents an unique tile ID
  /// </summary>
  public class TileID : IEquatable<TileID>, IComparable<TileID>
  {
    private int _x;
    private int _y;
    private int _zoom;

    /// <summary>
    /// Konstruktor
    /// </summary>
    /// <param name="mosaicQuadTreeKey"></param>
    public TileID(string mosaicQuadTreeKey)
    {
      // Zoom is the key length, with one digit per level and the first digit most significant. Bit
      // 0 of a digit is x and bit 1 is y. Example: "13" gives x = 3, y = 1, zoom = 2.
      this._zoom = mosaicQuadTreeKey.Length;
      _x = 0;
      _y = 0;
      int mask = 1;
      for (int j = this._zoom - 1; j >= 0; j--, mask <<= 1)
      {
        switch (mosaicQuadTreeKey[j])
        {
          case '0':
            break;
          case '1':
            this._x += mask;
            break;
          case '2':
            this._y += mask;
            break;
          case '3':
            this._x += mask;
            this._y += mask;
            break;
          // On any other character, decoding stops. Only the digits already read from the end are
          // kept, and zoom stays at the full length.
          default:
            return;
        }//end switch
      }//end for
    }//end contructor

    /// <summary>
    /// Konstruktor
    /// </summary>
    /// <param name="x"></param>
    /// <param name="y"></param>
    /// <param name="zoom"></param>
    public TileID(int x, int y, int zoom)
    {
      _x = x;
      _y = y;
      _zoom = zoom;
    }//end contructor
    public int X
    {
      get
      {
        return _x;
      }//end get
    }//end prop X
    public int Y
    {
      get
      {
        return _y;
      }//end get
    }//end prop y
    public int Zoom
    {
      get
      {
        return _zoom;
      }//end get
    }//end prop _zoom
    /// <summary>
    /// Genereer MosaicQuadTreeKey
    /// </summary>
    public string MosaicQuadTreeKey
    {
      get
      {
        // Inverse of the string constructor. Example: (3, 1, 2) gives "13". Zoom 0 gives an empty
        // key.
        string key = "";
        for (int j = _zoom; j > 0; j--)
        {
          int mask = 1 << (j - 1);
          int value = 0;
          if ((_x & mask) != 0)
            value++;
          if ((_y & mask) != 0)
            value += 2;
          key += value;
        }
        return key;
      }//end get
    }//end prop MosaicQuadTreeKey

    /// <summary>
    /// Returns de QuadTreeKey for the parent
    /// </summary>
    /// <returns>TileID for the parent</returns>
    public TileID GetParentQuadTreeKey()
    {
      // Halving drops the lowest bit, which is the last key digit.
      return new TileID(_x / 2, _y / 2, _zoom - 1);
    }//end GetParentQuadTreeKey

    /// <summary>
    /// Returns the last key digit (0 to 3) with the same bit layout.
    /// GetParentQuadTreeKey().GetChild(WhichChild()) gives this tile again.
    /// </summary>
    public int WhichChild()
    {
      int i = 0;
      if ((_x & 1) != 0)
        i++;
      if ((_y & 1) != 0)
        i += 2;
      return i;
    }//end WhichChild
    public TileID GetChild(int child)
    {
      int x = _x << 1;
      int y = _y << 1;
      if ((child & 1) != 0)
        x += 1;
      // Children 2 and 3 take the lower row, and children 1 and 3 the right column.
      if (child >= 2)
        y++;
      return new TileID(x, y, _zoom + 1);
    }//end GetChild
    /// <summary>
    /// Geeft de Bounds van dit Tile object
    /// </summary>
    public Bounds Bounds
    {
      get
      {
        return null;
      }//end get
    }//end prop Bounds
    /// <summary>
    /// vergelijkt het huidige object met een ander object
    /// </summary>
    /// <param name="other"></param>
    /// <returns></returns>
    public bool Equals(TileID other)
    {
      return (_x == other._x && _y == other._y && _zoom == other._zoom);

    }//end method Equals
    /// <summary>
    /// Vergelijkt het huidige object met een ander object met behulp van een Comparer.
    /// </summary>
    /// <param name="other"></param>
    /// <returns></returns>
    public int CompareTo(TileID other)
    {
      // Orders by x, then y, then zoom.
      if(_x != other._x)
      {
        return _x - other._x;
      }//end if
      if(_y != other._y)
      {
        return _y - other._y;
      }//end if
      if(_zoom != other._zoom)
      {
        return _zoom - other._zoom;
      }//end if
      return 0;

    }//end method CompareTo


  }//end class TileID  
}//end namespace fentafen
