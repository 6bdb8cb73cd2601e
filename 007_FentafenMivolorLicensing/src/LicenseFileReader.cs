/*
 * Builds LicenseAttributes records from attribute callbacks. String callbacks fill the current
 * record, started on demand, for expiration-date, library-name and library-type. An int "result"
 * callback closes the record: it stores the result, appends a copy to LicenceAttributesList and
 * clears the current record, so the next callback starts a new one. A text line of the string
 * values read for the current record is kept for GetLog.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using CALTALOR;
namespace Fentafen.Mivolor.Licensing
{
    public class LicenseFileReader : BAttributesReceiver
    {
        /// <summary>
        /// The record being filled; it is null between records.
        /// </summary>
        private LicenseAttributes _current;
        private System.Text.StringBuilder ReadValuesForLog = new System.Text.StringBuilder();


        private List<LicenseAttributes> _licenceAttributesList;
        public List<LicenseAttributes> LicenceAttributesList
        {
            get
            {
                return _licenceAttributesList;
            }
        }


        public String GetLog() {
            return ReadValuesForLog.ToString();
        }

        public LicenseFileReader()
        {
            _licenceAttributesList = new List<LicenseAttributes>();
        }

        /// <summary>
        /// Only single-element arrays are used, and names other than the three handled ones are
        /// only logged. A parse failure, such as a date not in yyyy/MM/dd form or an unknown type
        /// code, is swallowed, and that field keeps its default.
        /// </summary>
        public override void SetAttribute(string varname, string[] value)
        {
            try
            {
                if (value.Length == 1)
                {
                    if (_current == null)
                    {
                        _current = new LicenseAttributes();
                        // The log text is reset whenever a new record starts, so GetLog returns
                        // only the latest record's values.
                        ReadValuesForLog = new System.Text.StringBuilder();
                        ReadValuesForLog.Append("Read License Attibutes:");
                    }

                    try
                    {
                        ReadValuesForLog.AppendFormat(" {0}:{1}", varname, value[0]);
                    }
                    catch { };

                    switch (varname)
                    {
                        case "expiration-date":
                            _current.ExpirationDate = DateTime.ParseExact(value[0], "yyyy/MM/dd", CultureInfo.InvariantCulture);
                            break;
                        case "library-name":
                            _current.LibraryName = value[0];
                            break;
                        case "library-type":
                            _current.LicenseType = LicenseTypeUtils.StringToLicenseType(value[0]);
                            break;
                    }
                }
            }
            catch { };
        }

        /// <summary>
        /// Double, byte and bool attributes are ignored.
        /// </summary>
        public override void SetAttribute(string varname, double[] value)
        {
        }

        /// <summary>
        /// Only "result" is handled, and its first element is cast to BLerror. A result with no
        /// string attributes before it still yields a record with default fields.
        /// </summary>
        public override void SetAttribute(string varname, int[] value)
        {
            if (varname == "result")
            {
                if (_current == null)
                {
                    _current = new LicenseAttributes();
                }

                _current.LicenseResult = (BLerror)value[0];

                // A field-by-field copy is stored, so the list entries do not share an object with
                // _current.
                if (!_licenceAttributesList.Contains(_current))
                {
                    LicenseAttributes la = new LicenseAttributes();

                    la.ExpirationDate = _current.ExpirationDate;
                    la.LibraryName = _current.LibraryName;
                    la.LicenseType = _current.LicenseType;
                    la.LicenseResult = _current.LicenseResult;
                    _licenceAttributesList.Add(la);
                }
                // Clearing the record here makes the next string callback start a fresh one.
                _current = null;
            }

        }

        public override void SetAttribute(string varname, byte[] value)
        {
        }

        public override void SetAttribute(string varname, bool[] value)
        {
        }
    }
}
