/*
 * Defines the two license types and converts them to and from the one-letter codes D and A; the
 * two switches are inverses of each other. Any other value or string throws NotSupportedException
 * carrying the input.
 */
using System;

namespace Fentafen.Mivolor.Licensing
{
    public enum LicenseType
    {
        DOMAIN = 1,
        APP_CODE = 2
    }

    public static class LicenseTypeUtils
    {
        public const string DOMAIN_CODE = "D";
        public const string APP_CODE = "A";

        public static string LibraryLicenseToString(LicenseType p_LicenseType)
        {
            switch (p_LicenseType)
            {
                case LicenseType.DOMAIN:
                    return DOMAIN_CODE;
                case LicenseType.APP_CODE:
                    return APP_CODE;
                default:
                    throw new NotSupportedException(p_LicenseType.ToString());
            }
        }
        
        /// <summary>
        /// Matching is exact and case-sensitive, so "d" or " D" throws. A null input matches no
        /// case and throws as well.
        /// </summary>
        public static LicenseType StringToLicenseType(string p_LicenseType)
        {
            switch (p_LicenseType)
            {
                case DOMAIN_CODE:
                    return LicenseType.DOMAIN;
                case APP_CODE:
                    return LicenseType.APP_CODE;
                default:
                    throw new NotSupportedException(p_LicenseType);
            }
        }
    }
}
