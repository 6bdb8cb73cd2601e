/*
 * Converts between OrientationType and the BLorientation values of the CALTALOR API, and inspects
 * a BDataLoader's data-source strings for two prefixes. Every member is static and stateless. The
 * two conversions are not exact inverses: unmapped input falls back to NotDefined in one direction
 * and to Ortho in the other.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CALTALOR;
using System.Windows.Controls;

namespace Mivolor.Controls
{
    abstract class QUAVENIAContentProvider
    {
        #region inits and enums
        const String DATASOURCE_BLOMURBEX = "blomurbex3dserver:";
        const String DATASOURCE_LIBRARY = "blomlib:";

        /// <summary>
        /// Ortho maps to BLO_Chords; Any, and any value not listed here, give BLO_NotDefined.
        /// </summary>
        internal static BLorientation ToQUAVENIAOrientation(OrientationType or)
        {
            BLorientation or_bls = BLorientation.BLO_NotDefined;
            if (or == OrientationType.East) { or_bls = BLorientation.BLO_East; }
            if (or == OrientationType.North) { or_bls = BLorientation.BLO_North; }
            if (or == OrientationType.South) { or_bls = BLorientation.BLO_South; }
            if (or == OrientationType.West) { or_bls = BLorientation.BLO_West; }
            if (or == OrientationType.Ortho) { or_bls = BLorientation.BLO_Chords; }
            if (or == OrientationType.Any) { or_bls = BLorientation.BLO_NotDefined; }

            return or_bls;
        }

        internal static OrientationType FromQUAVENIAOrientation(BLorientation _orientation)
        {
            if (_orientation == BLorientation.BLO_East) { return OrientationType.East; }
            if (_orientation == BLorientation.BLO_North) { return OrientationType.North; }
            if (_orientation == BLorientation.BLO_South) { return OrientationType.South; }
            if (_orientation == BLorientation.BLO_West) { return OrientationType.West; }
            if (_orientation == BLorientation.BLO_Chords) { return OrientationType.Ortho; }
            if (_orientation == BLorientation.BLO_NotDefined) { return OrientationType.Any; }

            // Any BLorientation not matched above becomes Ortho, not Any.
            return OrientationType.Ortho;             
        }
        #endregion

        /// <summary>
        /// The match is a case-insensitive prefix test on each source string; a null loader gives
        /// false.
        /// </summary>
        public static bool IsLibraryInBDataloader(BDataLoader dataLoader)
        {
            if (dataLoader != null)
            {
                List<string> dataSources = new List<string>();
                // The out parameter replaces the list created above.
                dataLoader.GetDataSources(out dataSources);
                foreach (string dataSource in dataSources)
                {
                    if (dataSource.ToLower().StartsWith(DATASOURCE_LIBRARY))
                    {
                        return true;
                    }
                }
                return false;
            }
            return false;
        }

        /// <summary>
        /// Same scan as IsLibraryInBDataloader, but against the other prefix.
        /// </summary>
        public static bool ContainsFentafenMIVOLOR3DDataSource(BDataLoader dataLoader)
        {
            if (dataLoader != null)
            {
                List<string> dataSources = new List<string>();
                dataLoader.GetDataSources(out dataSources);
                foreach (string dataSource in dataSources)
                {
                    if (dataSource.ToLower().StartsWith(DATASOURCE_BLOMURBEX))
                    {
                        return true;
                    }
                }
                return false;
            }
            return false;
        }
    }
}
