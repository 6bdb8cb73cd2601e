/*
 * Pairs a source and a destination ProjectionInfo from DotSpatial. Both are set by the constructor
 * and can be replaced later through the properties; the class holds them without checking or
 * converting them.
 */
using DotSpatial.Projections;

using Fentafen.Mivolor.Geometries;

namespace Fentafen.Mivolor.Controls.Projections
{
    public class TransformationInfo
    {
        private ProjectionInfo _srcPrj;

        private ProjectionInfo _dstPrj;


        public TransformationInfo(ProjectionInfo srcPrj, ProjectionInfo dstPrj)
        {
            _srcPrj = srcPrj;
            _dstPrj = dstPrj;
        }


        public ProjectionInfo DestinationPrj
        {
            get { return _dstPrj; }
            set { _dstPrj = value; }
        }

        public ProjectionInfo SourcePrj
        {
            get { return _srcPrj; }
            set { _srcPrj = value; }
        }

    }
}
