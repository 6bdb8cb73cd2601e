/*
 * Builds paths under a per-user folder inside the roaming application data directory, which the
 * log, the license files and the key file share. Each method logs and rethrows failures, and
 * CreateDefaultPreferencesPath creates the folder only when it is missing.
 */
using System;
using System.Reflection;
using System.IO;

namespace Fentafen.Mivolor.Licensing
{
    public class Preferences
    {
        /// <summary>
        /// Only combines strings; the folder may not exist yet, so callers that read or write in it
        /// should check for it or call CreateDefaultPreferencesPath first.
        /// </summary>
        public static string GetDefaultPreferencesPath()
        {
            try
            {
                String asAppData = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
                return Path.Combine(asAppData, "FentafenMIVOLOR GIS Plugins");
            }
            catch (Exception ex)
            {
                Logger.WriteException(ex);
                throw;
            }
        }

        public static Boolean ExistsDefaultPreferencesPath()
        {
            try
            {
                string path = GetDefaultPreferencesPath();
                return Directory.Exists(path);
            }
            catch (Exception ex)
            {
                Logger.WriteException(ex);
                throw;
            }
        }

        /// <summary>
        /// Directory.CreateDirectory also creates missing parent folders and does nothing when the
        /// folder already exists.
        /// </summary>
        public static void CreateDefaultPreferencesPath()
        {
            try
            {
                string path = GetDefaultPreferencesPath();
                if (!ExistsDefaultPreferencesPath())
                {
                    Directory.CreateDirectory(path);
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException(ex);
                throw;
            }
        }

        /// <summary>
        /// Appends with a literal backslash rather than Path.Combine, which gives the preferences
        /// file inside the same folder.
        /// </summary>
        public static string GetDefaultPreferencesFilePath()
        {
            try
            {
                return GetDefaultPreferencesPath() + @"\userxml.preferences";
            }
            catch (Exception ex)
            {
                Logger.WriteException(ex);
                throw;
            }
        }

        /// <summary>
        /// Returns the simple name of the assembly that defines Preferences, without version or
        /// culture.
        /// </summary>
        public static string GetAssemblyName()
        {
            Assembly a = Assembly.GetAssembly(typeof(Preferences));
            return a.GetName().Name;
        }
    }
}
