/*
 * Converts orientation values between OrientationType and the plugin's BLorientation enum in both
 * directions, and checks a BDataLoader's data sources for one of two fixed prefixes. The members
 * are static and share no state apart from the two prefix constants. Each prefix check asks the
 * loader for its source list and compares a lowercased copy of each entry against its constant. A
 * null loader or an empty source list gives false.
 */
using System;
using System.Collections.Generic;
using Fentafen.Mivolor.Geometries;
using CALTALOR;

namespace Fentafen.Mivolor.Controls
{
    /// <summary>
    /// Provides connection between Fentafen-MIVOLOR and QUAVENIA plugin's native interfaces
    /// </summary>
    internal abstract class QUAVENIAContentProvider
    {
        /// <summary>
        /// Sources are lowercased before the comparison, so these prefixes must stay lowercase or
        /// no source could ever match them.
        /// </summary>
        private const string DATASOURCE_BLOMURBEX = "blomurbex3dserver:";
        private const string DATASOURCE_LIBRARY = "blomlib:";

        #region Public methods

        /// <summary>
        /// Transforms from Fentafen-MIVOLOR to QUAVENIA orientation enums
        /// </summary>
        /// <param name="or">Fentafen-MIVOLOR orientation</param>
        /// <returns></returns>
        internal static BLorientation ToQUAVENIAOrientation(OrientationType or)
        {
            // Starting at Any means an OrientationType that none of the tests below matches comes
            // out as Any.
            BLorientation result = BLorientation.BLorientation_Any;
            // The tests are separate ifs rather than else-ifs, but the input equals at most one
            // value, so at most one assignment runs; for example, West passes only the fourth test
            // and gives BLorientation_West.
            if (or == OrientationType.East)
            {
                result = BLorientation.BLorientation_East;
            }
            if (or == OrientationType.North)
            {
                result = BLorientation.BLorientation_North;
            }
            if (or == OrientationType.South)
            {
                result = BLorientation.BLorientation_South;
            }
            if (or == OrientationType.West)
            {
                result = BLorientation.BLorientation_West;
            }
            if (or == OrientationType.Ortho)
            {
                result = BLorientation.BLorientation_Ortho;
            }
            if (or == OrientationType.Any)
            {
                result = BLorientation.BLorientation_Any;
            }
            return result;
        }
        /// <summary>
        /// Transforms from QUAVENIA to Fentafen-MIVOLOR orientation enums
        /// </summary>
        /// <param name="_orientation">QUAVENIA orientation</param>
        /// <returns></returns>
        internal static OrientationType FromQUAVENIAOrientation(BLorientation _orientation)
        {
            // Each branch returns on its first match; for example, BLorientation_South returns
            // OrientationType.South without testing the later values.
            if (_orientation == BLorientation.BLorientation_East)
            {
                return OrientationType.East;
            }
            if (_orientation == BLorientation.BLorientation_North)
            {
                return OrientationType.North;
            }
            if (_orientation == BLorientation.BLorientation_South)
            {
                return OrientationType.South;
            }
            if (_orientation == BLorientation.BLorientation_West)
            {
                return OrientationType.West;
            }
            if (_orientation == BLorientation.BLorientation_Ortho)
            {
                return OrientationType.Ortho;
            }
            if (_orientation == BLorientation.BLorientation_Any)
            {
                return OrientationType.Any;
            }
            // An unknown QUAVENIA value maps to Ortho, while an unknown OrientationType maps to Any. A
            // round trip of an unlisted value therefore does not give back the same orientation.
            return OrientationType.Ortho;
        }

        /// <summary>
        /// Returns true as soon as any data source starts with the library prefix, whatever the
        /// case of the source string.
        /// </summary>
        public static bool IsLibraryInBDataloader(CALTALOR.BDataLoader dataLoader)
        {
            if (dataLoader != null)
            {
                List<string> dataSources = new List<string>();
                // GetDataSources assigns the list through an out parameter, so the list built on
                // the line before is replaced by the one the loader supplies.
                dataLoader.GetDataSources(out dataSources);

                foreach (string dataSource in dataSources)
                {
                    if (dataSource.ToLower().StartsWith(DATASOURCE_LIBRARY))
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Runs the same scan as IsLibraryInBDataloader but with the other prefix, so one loader
        /// can pass both checks if its sources carry both prefixes.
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
            }
            return false;
        }
        #endregion
    }//end class QUAVENIAContentProvider
}//end namespace Fentafen.Mivolor.Controls
