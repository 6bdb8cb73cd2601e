/*
 * Holds one machine identifier string and stores it as the BDV_GUID value under a per-user
 * registry key. Serialize creates the key if needed and writes the value. Deserialize reads it
 * back and returns null when the key or value is missing or reading fails, and ToGUID parses the
 * stored string. FileCryptoKeyFileExist checks for a file in the preferences folder, not the
 * registry.
 */
using System;
using System.IO;
using CALTALOR;
using Microsoft.Win32;
using System.Security.Principal;
using System.Security.AccessControl;

namespace Fentafen.Mivolor.Licensing
{
    [Serializable]
    public class CryptoKeyFile
    {
        /// <summary>
        /// Name of the file checked by FileCryptoKeyFileExist; Serialize and Deserialize do not use
        /// it.
        /// </summary>
        private static string FILENAME = "bdvinfo.prop";

        private string _BDV_GUID;
        public string BDV_GUID
        {
            get
            {
                return _BDV_GUID;
            }
            set
            {
                _BDV_GUID = value;
            }
        }

        public CryptoKeyFile()
        { }

        public CryptoKeyFile(string p__BDV_GUID)
        {
            this._BDV_GUID = p__BDV_GUID;
        }

        public CryptoKeyFile(Guid p__BDV_GUID)
        {
            this._BDV_GUID = p__BDV_GUID.ToString();
        }

        /// <summary>
        /// A string not in a Guid format makes the constructor throw; the error is logged and
        /// rethrown, so a bad stored value reaches the caller.
        /// </summary>
        public Guid ToGUID()
        {
            try
            {
                return new Guid(this._BDV_GUID);
            }
            catch (Exception ex)
            {
                Logger.WriteException(ex);
                throw;
            }
        }

        /// <summary>
        /// Opens the key writable, creating it under HKEY_CURRENT_USER when it is absent, then
        /// overwrites the value. Any failure is logged and rethrown.
        /// </summary>
        public static void Serialize(CryptoKeyFile p_objectToSerialize)
        {
            try
            {
                RegistryKey myKey = Registry.CurrentUser.OpenSubKey(@"Software\FentafenMIVOLOR\Plugins", true);
                if (myKey == null)
                {
                    myKey = Registry.CurrentUser.CreateSubKey(@"Software\FentafenMIVOLOR\Plugins");
                }
                myKey.SetValue("BDV_GUID", p_objectToSerialize.BDV_GUID);
                myKey.Close();
            }
            catch (Exception ex)
            {
                Logger.WriteException(ex);
                throw;
            }
        }

        public static bool FileCryptoKeyFileExist()
        {
            string filename = Path.Combine(Preferences.GetDefaultPreferencesPath(), FILENAME);
            FileInfo fi = new FileInfo(filename);
            return fi.Exists;
        }

        /// <summary>
        /// A missing key, a missing value and an empty value all give null, and so does any
        /// exception, which is logged rather than thrown. License.InitBDV_GUID treats null as the
        /// signal to create a new identifier.
        /// </summary>
        public static CryptoKeyFile Deserialize()
        {
            try
            {
                CryptoKeyFile value = null;
                RegistryKey myKey = Registry.CurrentUser.OpenSubKey(@"Software\FentafenMIVOLOR\Plugins", false);
                if (myKey == null)
                {
                    return null;
                }
                // With the empty-string default, a missing value and an empty one look the same,
                // and both leave the result null.
                string temp = myKey.GetValue("BDV_GUID", string.Empty).ToString();
                myKey.Close();
                if (temp != string.Empty)
                {
                    value = new CryptoKeyFile(temp);
                }
                return value;
            }
            catch (Exception ex)
            {
                Logger.WriteException(ex);
                return null;
            }
        }
    }
}
