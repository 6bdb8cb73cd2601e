/*
 * A plain record of one license's parsed values; the setters are internal, so only this assembly,
 * for example LicenseFileReader, fills them.
 */
using System;
using CALTALOR;

namespace Fentafen.Mivolor.Licensing
{
    public class LicenseAttributes
    {
        public DateTime ExpirationDate { get; internal set; }
        public string LibraryName { get; internal set; }
        public LicenseType LicenseType { get; internal set; }
        public BLerror LicenseResult { get; internal set; }
    }
}
