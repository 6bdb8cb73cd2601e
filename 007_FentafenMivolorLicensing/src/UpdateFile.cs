/*
 * A serializable description of an update: its version, a list of versions marked active, the
 * installer path and the what's-new text. Everything is kept as strings in public fields so they
 * serialize directly.
 */
using CALTALOR;
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace Fentafen.Mivolor.Licensing
{
    [Serializable]
    public class UpdateFile
    {
        public string Version;
        public string InstallerPath;
        public string WhatsNew;

        public List<string> VersionsActives = new List<string>();

        public UpdateFile()
        { }

        /// <summary>
        /// Each Version is stored through ToString, so major 2, minor 1, build 0 becomes "2.1.0".
        /// The what's-new argument is a file path and is kept in WhatsNew exactly as given.
        /// </summary>
        public UpdateFile(Version p_Version, List<Version> p_VersionsActives, string p_InstallerPath, string p_WhatsNewFilePath)
        {
            this.Version = p_Version.ToString();
            foreach (Version v in p_VersionsActives)
            {
                this.VersionsActives.Add(v.ToString());
            }
            this.InstallerPath = p_InstallerPath;
            this.WhatsNew = p_WhatsNewFilePath;
        }
    }
}
