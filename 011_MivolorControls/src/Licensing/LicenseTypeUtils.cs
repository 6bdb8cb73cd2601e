/*
 * Converts LicenseType values to and from the one-letter codes "D" and "A". The two switches are
 * inverses, so converting DOMAIN or APP_CODE to its code and back returns the same value.
 */
using System;

namespace Mivolor.Controls.Licensing
{
    public static class LicenseTypeUtils
    {
        public const string DOMAIN_CODE = "D";
        public const string APP_CODE = "A";

        public static string LibraryLicenseToString(LicenseType p_LicenseType)
        {
            switch (p_LicenseType)
            {
                case (LicenseType.DOMAIN):
                    return DOMAIN_CODE;
                case (LicenseType.APP_CODE):
                    return APP_CODE;
                default:
                    throw new NotSupportedException(p_LicenseType.ToString());
            }
        }

        public static LicenseType StringToLicenseType(string p_LicenseType)
        {
            switch (p_LicenseType)
            {
                case (DOMAIN_CODE):
                    return LicenseType.DOMAIN;
                case (APP_CODE):
                    return LicenseType.APP_CODE;
                default:
                    // Any other string goes to this default, including null and lowercase codes
                    // such as "d".
                    throw new NotSupportedException(p_LicenseType);
            }
        }
    }
}
