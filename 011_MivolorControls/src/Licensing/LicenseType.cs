namespace Mivolor.Controls.Licensing
{
    /// <summary>
    /// Represents the license to use the framework
    /// </summary>
    public enum LicenseType
    {
        /// <summary>
        /// The license key is being validated against the domain name
        /// </summary>
        DOMAIN = 1,
        /// <summary>
        /// The license key is being validated against the app code string
        /// </summary>
        APP_CODE = 2
    }
}
