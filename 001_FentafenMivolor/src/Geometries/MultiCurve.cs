namespace Fentafen.Mivolor.Geometries
{
    /// <summary>
    /// Base for collections whose members are curves.
    /// </summary>
    public abstract class MultiCurve : GeometryCollection
    {
        /// <summary>
        /// Gets the length of this curve.
        /// </summary>
        public abstract double Length { get; }

        /// <summary>
        /// Gets the number of geometries in this <c>GeometryCollection</c>.
        /// </summary>
        public abstract int NumGeometries { get; }

        /// <summary>
        /// Returns the Nth geometry as a fully typed Geometry.
        /// </summary>
        /// <param name="N">If N equals 0, this method returns the first geometry.</param>
        public abstract Geometry Geometry( int N );
        
        
        /// <summary>
        /// Gets The inherent dimension of this <c>GeometryCollection</c>, which
        /// is the maximum dimension of its members.
        /// </summary>
        public override int Dimension
        {
            // Always 1, whatever the members are and even when there are none, since curves are
            // one-dimensional.
            get { return 1; }
        }

        #region Construction
        protected MultiCurve()
        { }
        #endregion
    }
}
