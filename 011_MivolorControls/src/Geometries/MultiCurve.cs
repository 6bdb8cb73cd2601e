namespace Mivolor.Controls.Geometries {

	/// <summary>
	/// Abstract class for 1-dimensional geometries (lines)
	/// </summary>
	public abstract class MultiCurve : GeometryCollection {
		#region Public properties
		/// <summary>
		/// Derived classes must report the total length of their lines.
		/// </summary>
		public abstract double Length { get; }
		public abstract int NumGeometries { get; }
		/// <summary>
		/// Line groups are always 1-dimensional, whatever their members report.
		/// </summary>
		public override int Dimension => 1;
		#endregion
		public abstract Geometry Geometry(int N);
	}
}
