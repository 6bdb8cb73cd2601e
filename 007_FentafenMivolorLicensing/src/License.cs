/*
 * Supplies a per-user machine identifier, plus helpers for finding license files and library
 * metadata. The static constructor runs InitBDV_GUID once, before the class is first used. That
 * call loads the identifier from the registry through CryptoKeyFile or, if none is stored,
 * generates and saves a new one, then the constructor logs it. GetMachineGUID returns that cached
 * value, and GetNewGUID wraps the Windows UuidCreate call and turns its status codes into
 * exceptions.
 */
using System.IO;
using System;
using System.Runtime.InteropServices;

namespace Fentafen.Mivolor.Licensing
{

    public class License
    {
        // File name: library_info.bdb
        public const string METADATA_RELATIVE_PATH = @"\metadata\library_info.bdb";
        public static string LICENSE_EXTENSION = "*.bfslic";


        // Generates a sequential GUID
        [DllImport("rpcrt4.dll", SetLastError = true)]
        private static extern int UuidCreateSequential(out Guid guid);

        // Generates a GUID based on the UUID/GUID spec
        [DllImport("rpcrt4.dll", SetLastError = true)]
        private static extern int UuidCreate(out Guid guid);
        
        // Some constants returned by the above methods
        private const int RPC_S_OK = 0;
        private const int RPC_S_OUT_OF_MEMORY = 14;
        private const int RPC_S_UUID_NO_ADDRESS = 1739;
        private const int RPC_S_UUID_LOCAL_ONLY = 1824;
        public static Guid BDV_GUID;

        /// <summary>
        /// If InitBDV_GUID throws here, the runtime wraps the error in a
        /// TypeInitializationException and the class stays unusable for the rest of the process.
        /// </summary>
        static License()
        {
            License.BDV_GUID = InitBDV_GUID();
            Logger.WriteEntry("BDV GUID: " + License.BDV_GUID);
        }


        /// <summary>
        /// Returns the new GUID only for RPC_S_OK. Every other status, including the local-only
        /// code, throws with the code named in the message.
        /// </summary>
        private static Guid GetNewGUID()
        {
            Guid guid;
            int hr = UuidCreate(out guid);

            switch (hr)
            {
                case RPC_S_OK:
                    return guid;

                case RPC_S_OUT_OF_MEMORY:
                    throw new Exception("UuidCreate returned RPC_S_OUT_OF_MEMORY");

                case RPC_S_UUID_NO_ADDRESS:
                    throw new Exception("UuidCreate returned RPC_S_UUID_NO_ADDRESS");

                case RPC_S_UUID_LOCAL_ONLY:
                    throw new Exception("UuidCreate returned RPC_S_UUID_LOCAL_ONLY");

                default:
                    throw new Exception("UuidCreate returned an un expected value = " + hr.ToString());
            }
        }

        /// <summary>
        /// Reads the value cached by the static constructor; nothing is read again or regenerated
        /// here.
        /// </summary>
        public static Guid GetMachineGUID()
        {
            try
            {
                return License.BDV_GUID;
            }
            catch (Exception ex)
            {
                Logger.WriteException(ex);
                throw;
            }
        }

        /// <summary>
        /// On the first run for a user with no stored value, this creates a random Guid, writes it
        /// and returns it. Later runs return the stored one, so the identifier stays the same
        /// across restarts. Registry and parse errors are logged and rethrown.
        /// </summary>
        public static Guid InitBDV_GUID()
        {
            try
            {
                CryptoKeyFile cryptoKeyFile = CryptoKeyFile.Deserialize();
                if (cryptoKeyFile != null)
                {
                    return cryptoKeyFile.ToGUID();
                }
                else
                {
                    cryptoKeyFile = new CryptoKeyFile(Guid.NewGuid());
                    CryptoKeyFile.Serialize(cryptoKeyFile);
                    return cryptoKeyFile.ToGUID();
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException(ex);
                throw;
            }
        }

        /// <summary>
        /// Same as LibraryLicense.GetLicenseFiles, but uses this class's extension pattern.
        /// </summary>
        public static string[] getLicenseFiles()
        {
            string[] result = new string[0];
            if (Directory.Exists(Preferences.GetDefaultPreferencesPath()))
            {
                result = Directory.GetFiles(Preferences.GetDefaultPreferencesPath(), LICENSE_EXTENSION);
            }
            return result;
        }

        /// <summary>
        /// Joins by plain concatenation because the relative path already starts with a backslash,
        /// so the folder argument should not end with a separator.
        /// </summary>
        public static bool CheckIfLibraryHaveMetadata(string p_Path)
        {

            FileInfo fi = new FileInfo(p_Path + METADATA_RELATIVE_PATH);
            if (fi.Exists)
            {
                return true;
            }

            return false;
        }
    }
}
