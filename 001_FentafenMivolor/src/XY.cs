using System;
using System.Xml.Serialization;

namespace Fentafen.Mivolor
{
	///<summary>
	/// Represents an ordered pair of coordinates
	///</summary>
	[Serializable]
	public class XY
	{
	///<summary>
	/// Creates an ordered pair of coordinates
	///</summary>
		public XY( double x, double y ) {
			X = x; 
			Y = y; 
		}

		///<summary>
		/// Creates an ordered pair of coordinates
		///</summary>
		public XY() { }

		///<summary>
		/// Value of first dimensional axis
		///</summary>
		public double X;

		///<summary>
		/// Value of second dimensional axis
		///</summary>
		public double Y;

		/// <summary>
		/// Both values use Util.NFormat and are joined by a comma without a space.
		/// </summary>
		public override string ToString() {
			return X.ToString( Util.NFormat ) + "," + Y.ToString( Util.NFormat );
		}

		/// <summary>
		/// Computes the Euclidean distance between the given coordinates
		/// </summary>
		public static double DistanceTo( double x1, double y1, double x2, double y2 ) {
			// Plain Euclidean distance: (0,0) to (3,4) gives sqrt(9 + 16) = 5.
			return Math.Sqrt( ( x2 - x1 ) * ( x2 - x1 ) + ( y2 - y1 ) * ( y2 - y1 ) );
		}
	}
}
