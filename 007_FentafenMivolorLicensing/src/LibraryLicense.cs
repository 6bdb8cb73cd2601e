/*
 * Wraps one LicenseAttributes record and answers expiry questions about it. A fixed sentinel
 * expiration date means "never expires", and IsNeverExpired, WillLicenseExpireSoon and IsExpired
 * all test for it before comparing against a time. The static GetLicenseFiles lists matching files
 * in the preferences folder.
 */
using System;
using System.IO;
using CALTALOR;

namespace Fentafen.Mivolor.Licensing
{

    public class LibraryLicense
    {
        public static DateTime OldLicenseExpirationDate = new DateTime(2011, 8, 31);
        public static string LICENSE_EXTENSION = "*.bll";
        public const string METADATA_RELATIVE_PATH = @"\metadata\library_info.bdb";
        private LicenseAttributes _licenseAttributes;

        /// <summary>
        /// Passes through the result code that the reader stored for this license.
        /// </summary>
        public BLerror LicenseResult
        {
            get
            {
                return _licenseAttributes.LicenseResult;
            }
        }

        /// <summary>
        /// True only when the expiration ticks exactly equal the sentinel built here, the same one
        /// IsExpired uses.
        /// </summary>
        public bool IsNeverExpired
        {
            get
            {
                DateTime d = new DateTime(2001, 1, 1);
                if (_licenseAttributes.ExpirationDate.Ticks == d.Ticks)
                {
                    return true;
                }
                return false;
            }
        }

        public LicenseAttributes LicenseAttribute
        {
            get
            {
                return _licenseAttributes;
            }
        }

        /// <summary>
        /// True when the whole days left are 1 through 15. Expiry 10.5 days away gives Days 10, so
        /// true; 0.9 days away gives 0, so false, as does any date already past.
        /// </summary>
        public Boolean WillLicenseExpireSoon
        {
            get
            {
                Boolean result = false;
                if (!IsNeverExpired)
                {
                    int days = _licenseAttributes.ExpirationDate.Subtract(DateTime.Now).Days;
                    if (days > 0 && days <= 15)
                    {
                        result = true;
                    }
                }

                return result;
            }
        }
        private DateTime centuryBegin = new DateTime(2001, 1, 1);

        public LibraryLicense(LicenseAttributes p_LicenseAttributes)
        {
            try
            {
                _licenseAttributes = p_LicenseAttributes;
            }
            catch (Exception ex)
            {
                Logger.WriteException(ex);
            }
        }

        /// <summary>
        /// For a never-expiring license, the out value is the sentinel and the result is false.
        /// Otherwise the stored date is copied out and the result is true only when the given time
        /// is strictly later, so equal times count as not expired.
        /// </summary>
        public bool IsExpired(DateTime p_CurrentDateTime, out DateTime p_ExpireDate)
        {
            DateTime dateNeverExpires = new DateTime(2001, 1, 1);
            DateTime expirationDateTime = _licenseAttributes.ExpirationDate;
            if (expirationDateTime.Ticks == dateNeverExpires.Ticks)
            {
                p_ExpireDate = dateNeverExpires;
                return false;
            }

            p_ExpireDate = new DateTime(this._licenseAttributes.ExpirationDate.Ticks);

            if (p_CurrentDateTime > p_ExpireDate)
                return true;
            return false;
        }

        /// <summary>
        /// Returns an empty array, without throwing, when the preferences folder does not exist.
        /// Otherwise it matches files by this class's extension pattern, which differs from
        /// License.LICENSE_EXTENSION.
        /// </summary>
        public static string[] GetLicenseFiles()
        {
            string[] result = new string[0];
            if (Directory.Exists(Preferences.GetDefaultPreferencesPath()))
            {
                result = Directory.GetFiles(Preferences.GetDefaultPreferencesPath(), LICENSE_EXTENSION);
            }
            return result;
        }
    }
}
