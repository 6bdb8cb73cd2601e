using System;

namespace Mivolor.Controls.Licensing
{
    /// <summary>
    /// Summary description for LibraryLicense.
    /// </summary>
    public class LibraryLicense
    {
        /// <summary>
        /// Meta data relative path starts after targetPath/bin
        /// </summary>
        public const string METADATA_RELATIVE_PATH = @"\metadata\library_info.bdb"; 

        /// <summary>
        /// The attributes of this license.
        /// </summary>
        private LicenseAttributes _licenseAttributes;
        /// <summary>
        /// Tests if the LibraryLicense initialization was successefull.
        /// </summary>
        public BLerror LicenseResult
        {
            get { return _licenseAttributes.LicenseResult; }
        }

        /// <summary>
        /// Test if the license does not expire
        /// </summary>
        public bool IsNeverExpired
        {
            get
            {
                // An expiration date of exactly 1 January 2001 is the marker for a licence with no
                // expiry.
                DateTime infinityDate = new DateTime(2001,1,1);
                if (_licenseAttributes.ExpirationDate.Ticks == infinityDate.Ticks)
                {
                    return true;
                }
                else
                    return false;
            }
        }

        /// <summary>
        /// Tests if the license is expired
        /// </summary>
        /// <param name="p_CurrentDateTime">The date to test against.</param>
        /// <param name="p_ExpireDate">The expiration date of this LibraryLicense binary.</param>
        public bool IsExpired(DateTime p_CurrentDateTime, out DateTime p_ExpireDate)
        {
            DateTime infinityDate = new DateTime(2001, 1, 1);
            DateTime expirationDate = _licenseAttributes.ExpirationDate;
            // The no-expiry marker is reported back as the expiry date and never counts as
            // expired.
            if (expirationDate.Ticks == infinityDate.Ticks)
            {
                p_ExpireDate = infinityDate;
                return false;
            }
            else
            {
                // A new DateTime from Ticks drops the Kind of the stored date, so the comparison
                // below is on raw ticks only.
                p_ExpireDate = new DateTime(_licenseAttributes.ExpirationDate.Ticks);
                // Expired only when strictly later; a current time equal to the expiry date is
                // still valid.
                if (p_CurrentDateTime > p_ExpireDate)
                    return true;
                else
                    return false;
            }
        }

        public LicenseAttributes LicenseAttribute
        {
            get { return _licenseAttributes; }
        }

        /// <summary>
        /// Tests if the license will expire soon, in 15 days or less
        /// </summary>
        public bool WillLicenseExpireSoon
        {
            get
            {
                bool expiresSoon = false;
                if (!IsNeverExpired)
                {
                    // Days truncates toward zero: 15 days 23 hours gives 15 and counts as soon,
                    // while 12 hours left gives 0 and does not.
                    int daysToExpire = this._licenseAttributes.ExpirationDate.Subtract(System.DateTime.Now).Days;
                    // Zero or negative days are excluded, so an already expired licence is never
                    // reported as expiring soon.
                    if (daysToExpire > 0 && daysToExpire <= 15)
                        expiresSoon = true;
                }
                return expiresSoon;
            }
        }

        public static DateTime oldLicenseExpires = new DateTime(2011, 8, 31);

        public static string LICENSE_EXTENSION = "*.bll";

        private DateTime centuryBegin = new DateTime(2001, 1, 1);


        /// <summary>
        /// Constructor which takes the license attributes.
        /// </summary>
        /// <param name="p_LicenseAttributes">The attributes of the license.</param>        
        public LibraryLicense(LicenseAttributes p_LicenseAttributes)
        {
            try
            {
                // Stored as given; a null value makes LicenseResult and the expiry checks throw
                // when read.
                _licenseAttributes = p_LicenseAttributes;
            }
            catch
            {
            }
        }
    }
}
