/*
 * Loads the licenses from one file into a list of LibraryLicense. The constructor passes the path
 * and a LicenseFileReader to QUAVENIA.AddLicenseFile. It then reads the file line by line and
 * pairs each non-empty line, in order, with the next entry in the reader's attribute list. Errors
 * are logged and swallowed, so after a failure LibraryLicenses may be null or only partly filled.
 */
using System;
using CALTALOR;

namespace Fentafen.Mivolor.Licensing
{
    public class LicenseFile
    {
        private string _FilePath;

        /// <summary>
        /// Stays null when the path does not exist or when AddLicenseFile throws, because the list
        /// is created only after that call.
        /// </summary>
        public System.Collections.Generic.List<LibraryLicense> LibraryLicenses;

        public LicenseFile(string p_path)
        {
            try
            {
                LicenseFileReader attributesReader = new LicenseFileReader();
                _FilePath = p_path;
                if (System.IO.File.Exists(p_path))
                {
                    System.IO.StreamReader lineReader = null;
                    try
                    {
                        // The reader's list is read only after this call returns, and it grows
                        // only through the reader's SetAttribute callbacks.
                        QUAVENIA.AddLicenseFile(p_path, attributesReader);
                        LibraryLicenses = new System.Collections.Generic.List<LibraryLicense>();
                        lineReader = new System.IO.StreamReader(p_path);
                        string line;
                        int i = 0;
                        // The index advances only on non-empty lines, so blank lines do not shift
                        // the pairing between lines and attribute entries.
                        while ((line = lineReader.ReadLine()) != null)
                        {
                            if (line != string.Empty)
                            {
                                LibraryLicense p = new LibraryLicense(attributesReader.LicenceAttributesList[i]);
                                LibraryLicenses.Add(p);
                                i++;
                                // Writes the reader's collected attribute text to the log at
                                // Information level once for each license line.
                                Logger.WriteEntry(attributesReader.GetLog(), Logger.LogLevels.Information);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.WriteException(ex);
                    }
                    finally
                    {
                        // Runs from the finally block, so the file is closed even when pairing
                        // throws partway through.
                        if (lineReader != null)
                        {
                            lineReader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException(ex);
            }
        }

        public string GetFilePath()
        {
            return _FilePath;
        }

        public string GetFileNameWithoutExtension()
        {
            return System.IO.Path.GetFileNameWithoutExtension(_FilePath);
        }
    }
}
