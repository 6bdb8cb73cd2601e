/*
 * Builds lists of coordinate reference systems from the pcs.csv and gcs.csv tables in the
 * directory named by GDAL's GDAL_DATA option. Each list pairs an EPSG code with a name and, where
 * available, a PROJ.4 string, taken from the static preset list or imported through OSR.
 * GetProjSRIDs and GetGeocSRIDs are lazy iterators, so each enumeration rereads the file.
 * GetCSbyID searches projected codes, then geographic codes, then the presets. GetSRIDList merges
 * all three sources into one dictionary, with preset names winning.
 */
using System;
using System.Data.SqlTypes;
using OSGeo.GDAL;
using OSGeo.OSR;
using System.IO;
using System.Collections.Generic;
using System.Linq;
namespace Mivolor.Controls
{
    /// <summary>
    /// Plain record for one CSV row: the code, the name, and the looked-up PROJ.4 and
    /// projection-system text.
    /// </summary>
    public class PRJstring
    {
        #region Properties
        public int ProjEPSG { get; set; }
        public string ProjName { get; set; }
        public string Proj4 { get; set; }
        public string ProjectionSystem { get; set; }
        #endregion
    }
    class SRIDReader
    {
        /// <summary>
        /// Appended directly to the GDAL_DATA value, so the directory string must not end with a
        /// separator already.
        /// </summary>
        const string procjfilename = "\\pcs.csv";  //File containing the defenitions of the projected coordinate systems
        const string geocjfilename = "\\gcs.csv";  //File containing the defenitions of the geographic coordinate systems

        #region Functions
        /// <summary>
        /// Gets  a list of projected coordinate system like WDGS 84 UTM
        /// </summary>
        /// <returns></returns>
        public static IEnumerable<PRJstring> GetProjSRIDs()
        {
            // As an iterator, nothing below runs until the caller starts enumerating.
            string data_dir = string.Empty;
            FileInfo EPSG = null;
            try
            {
                data_dir = Gdal.GetConfigOption("GDAL_DATA", "");
                EPSG = new FileInfo(data_dir + procjfilename);
            }
            catch (Exception ex)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error getting GetProjSRIDs : " + data_dir + procjfilename);
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, ex.Message);
            }
            // A missing file or an error building the path yields an empty sequence rather than an
            // exception.
            if (EPSG != null && EPSG.Exists)
            {
                // Reading data
                using (StreamReader sr = File.OpenText(data_dir + procjfilename))
                {
                    Mivolor.Controls.Projections.StaticProjectionsOsr spo = new Projections.StaticProjectionsOsr();
                    List<ProjectionOsr> presets = spo.getStaticProjectionList();
                    while (!sr.EndOfStream)
                    {
                        string s = sr.ReadLine();
                        // Skips empty lines and lines whose first character is a double quote.
                        if (s.IndexOf("\"") != 0 && s != "")        // Do not read empty lines or lines with keywords
                        {
                            char[] line = { ',' };
                            // A plain comma split, so a quoted name containing commas is cut
                            // short; rows like "1234,Name,..." give code 1234 and name "Name".
                            // Int32.Parse throws on a non-numeric first field, ending the
                            // enumeration.
                            string[] ReadLine = s.Split(line);
                            if (ReadLine.Length > 1)
                            {
                                //Reads the EPSG number, name and parameters
                                PRJstring prj = new PRJstring
                                {
                                    ProjEPSG = Int32.Parse(ReadLine[0]),
                                    ProjName = ReadLine[1]
                                };
                                // The preset list is checked first; OSR import is attempted only
                                // for codes with no preset.
                                ProjectionOsr proj = presets.Find(project => project.EPSG == prj.ProjEPSG);
                                if (proj == null)
                                {
                                    proj = ImportProjection(prj);
                                }

                                // An unresolved code still yields a row, with empty Proj4 and
                                // ProjectionSystem.
                                prj.Proj4 = proj != null ? proj.Proj4 : string.Empty;
                                prj.ProjectionSystem = proj != null ? proj.ProjectionSystem : string.Empty;
                                yield return prj;
                            }
                        }
                    }
                    sr.Close();
                }
            }
        }

        /// <summary>
        /// Gets  a list of geographic coordinate system like WDGS 84 ED50
        /// </summary>
        /// <returns></returns>
        public static IEnumerable<PRJstring> GetGeocSRIDs()
        {
            // Unlike GetProjSRIDs, a missing gcs.csv makes File.OpenText throw on the first
            // MoveNext, which the callers shown here catch and log.
            string data_dir = Gdal.GetConfigOption("GDAL_DATA", "");
            using (StreamReader sr = File.OpenText(data_dir + geocjfilename))
            {
                Mivolor.Controls.Projections.StaticProjectionsOsr spo = new Projections.StaticProjectionsOsr();
                List<ProjectionOsr> presets = spo.getStaticProjectionList();
                while (!sr.EndOfStream)
                {
                    string s = sr.ReadLine();
                    if (s.IndexOf("\"") != 0 && s != "")        // Do not read empty lines or lines with keywords
                    {
                        char[] line = { ',' };
                        string[] ReadLine = s.Split(line);
                        if (ReadLine.Length > 1)
                        {
                            PRJstring prj = new PRJstring
                            {
                                ProjEPSG = Int32.Parse(ReadLine[0]),
                                ProjName = ReadLine[1]
                            };

                            ProjectionOsr proj = presets.Find(projection => projection.EPSG == prj.ProjEPSG);

                            if (proj == null)
                            {
                                proj = ImportProjection(prj);
                            }

                            prj.Proj4 = proj != null ? proj.Proj4 : string.Empty;
                            // Geographic rows never carry a projection-system value.
                            prj.ProjectionSystem = null;
                            yield return prj;
                        }

                    }
                }
                sr.Close();
            }
        }

        /// <summary>
        /// Returns null when the code is in no source or when any lookup throws; the error is
        /// logged.
        /// </summary>
        public static ProjectionOsr GetCSbyID(int epsg)
        {
            ProjectionOsr proj;
            try
            {
                //Find from csv-file
                foreach (PRJstring prj in GetProjSRIDs())
                {
                    if (prj.ProjEPSG == epsg)
                    {
                        // A CSV hit builds a new projection from the code rather than reusing the
                        // preset found during the scan.
                        proj = new ProjectionOsr(ProjectionOsr.DefType.EPSG, epsg.ToString());
                        return proj;
                    }
                }
                foreach (PRJstring prj in GetGeocSRIDs())
                {
                    if (prj.ProjEPSG == epsg)
                    {
                        proj = new ProjectionOsr(ProjectionOsr.DefType.EPSG, epsg.ToString());
                        return proj;
                    }
                }

                //Find from static-file
                Mivolor.Controls.Projections.StaticProjectionsOsr spo = new Projections.StaticProjectionsOsr();
                // Presets are reached only for codes that are in neither CSV file.
                foreach (ProjectionOsr p in spo.getStaticProjectionList())
                {
                    if (p.EPSG == epsg)
                    {
                        proj = p;
                        return proj;
                    }
                }

                //No match
                proj = null;
            }
            catch (Exception e)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, e.Message);
                proj = null;
            }

            return proj;
        }

        /// <summary>
        /// Dictionary.Add throws on an EPSG code repeated in the CSV files; the whole call then
        /// logs the error and returns null. Presets replace CSV entries with the same EPSG code.
        /// </summary>
        public static Dictionary<int, string> GetSRIDList()
        {
            try
            {
                Dictionary<int, string> res = new Dictionary<int, string>();
                // Geographic codes are added first, so a projected row with the same code throws
                // on Add.
                foreach (PRJstring prj in GetGeocSRIDs())
                {
                    res.Add(prj.ProjEPSG, prj.ProjName);
                }
                foreach (PRJstring prj in GetProjSRIDs())
                {
                    res.Add(prj.ProjEPSG, prj.ProjName);
                }
                Mivolor.Controls.Projections.StaticProjectionsOsr spo = new Projections.StaticProjectionsOsr();
                foreach (ProjectionOsr p in spo.getStaticProjectionList())
                {
                    // The indexer overwrites or inserts, so a preset's HumanName replaces any CSV
                    // name for its code.
                    res[p.EPSG] = p.HumanName;
                }
                return res;
            }
            catch (Exception e)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, e.Message);
                return null;
            }
            
        }
        #endregion

        #region Support functions
        /// <summary>
        /// OSR's Validate returns 0 for a valid definition, which Convert.ToBoolean turns into
        /// false, so a projection is created only for a code that imports and validates. Otherwise
        /// null is returned and the caller leaves the fields empty.
        /// </summary>
        private static ProjectionOsr ImportProjection(PRJstring prj)
        {
            ProjectionOsr proj = null;
            try
            {
                SpatialReference sr = new SpatialReference("");
                sr.ImportFromEPSG(prj.ProjEPSG);
                if (!Convert.ToBoolean(sr.Validate()))
                {
                    proj = new ProjectionOsr(ProjectionOsr.DefType.EPSG, prj.ProjEPSG.ToString());
                }
            }
            catch (Exception e)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, e.Message);
                proj = null;
            }
            
            return proj;
        }
        #endregion
    }
}
