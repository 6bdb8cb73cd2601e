/*
 * Exercises the licensing helpers: licence files, the machine GUID with the Crypto round trip, the
 * log and its rotation, and the update file's XML form. Because xUnit builds a new instance for
 * each test, the constructor gives every test its own preferences folder by pointing
 * XDG_CONFIG_HOME at a fresh temporary directory before creating the default preferences path.
 * Dispose restores the earlier variable and then deletes the folder, including any licence and log
 * files written into it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Serialization;
using CALTALOR;
using Fentafen.Mivolor.Licensing;
using Xunit;

namespace Mivolor.Tests
{
    /// <summary>
    /// Part 007 on the SDK stand-in. Each test gets its own preferences folder (ApplicationData
    /// follows XDG_CONFIG_HOME under Mono); the test command keeps Mono's registry in a temporary folder.
    /// </summary>
    [Collection("Registry")]
    public class LicensingTests : IDisposable
    {
        readonly string _config = Path.Combine(Path.GetTempPath(), "licensing-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// Captured before the constructor overrides the variable, so Dispose can restore it; a
        /// null value removes the variable again.
        /// </summary>
        readonly string _oldConfig = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME");

        public LicensingTests()
        {
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _config);
            // This must run after the variable is set, so the preferences folder is created under
            // _config, which Dispose later deletes.
            Preferences.CreateDefaultPreferencesPath();
        }

        public void Dispose()
        {
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _oldConfig);
            Directory.Delete(_config, true);
        }

        [Fact]
        public void LicenceFileIsRefusedAndExpired()
        {
            string prefs = Preferences.GetDefaultPreferencesPath();
            string path = Path.Combine(prefs, "city.bll");
            // Three lines, one of them blank, and the parsed file below holds two licences, so the
            // blank line yields no entry.
            File.WriteAllLines(path, new[] { "city;D;2099/12/31", "", "county;A;2099/12/31" });
            File.WriteAllText(Path.Combine(prefs, "old.bfslic"), "old");
            // Each lister picks up only its own extension: the .bll file on one side and the
            // .bfslic file on the other.
            Assert.Equal(new[] { path }, LibraryLicense.GetLicenseFiles());
            Assert.Equal(new[] { Path.Combine(prefs, "old.bfslic") }, License.getLicenseFiles());

            QUAVENIA.ClearAllLicenses();
            LicenseFile file = new LicenseFile(path);
            Assert.Equal(2, file.LibraryLicenses.Count);
            foreach (LibraryLicense licence in file.LibraryLicenses)
            {
                DateTime expires;
                Assert.NotEqual(BLerror.ERR_NO_ERROR, licence.LicenseResult);
                Assert.False(licence.IsNeverExpired);
                // IsExpired must report true even though IsNeverExpired is false for both entries.
                Assert.True(licence.IsExpired(DateTime.Now, out expires));
            }
            // A missing file leaves the list null, which the licence manager's loop meets.
            Assert.Null(new LicenseFile(Path.Combine(prefs, "missing.bll")).LibraryLicenses);
        }

        [Fact]
        public void PasswordRoundTripsUnderTheStoredUserGuid()
        {
            Guid guid = License.GetMachineGUID();
            // The GUID kept in the key file is the machine GUID, so Encrypt and Decrypt agree on
            // the same key across runs.
            Assert.Equal(guid, CryptoKeyFile.Deserialize().ToGUID());
            Crypto crypto = new Crypto(guid.ToString());
            string secret = crypto.Encrypt("pässword");
            Assert.NotEqual("pässword", secret);
            Assert.Equal("pässword", crypto.Decrypt(secret));
            // Input that is not base64 makes Decrypt return an empty string instead of throwing.
            Assert.Equal(string.Empty, crypto.Decrypt("not base64!"));
        }

        [Fact]
        public void LogIsWrittenAndRotatedPastFourMegabytes()
        {
            string log = Logger.GetFilename(), old = Logger.GetOldFilename();
            Logger.OpenFile();
            Logger.WriteEntry("first entry", Logger.LogLevels.Warning);
            // An entry carrying NOERROR is dropped, so "no error" never reaches the file, while
            // the not-found error is written with its prefix.
            Logger.WriteQUAVENIAError("no error", BLerror.NOERROR);
            Logger.WriteQUAVENIAError("tile", BLerror.BL_ERROR_NOT_FOUND);
            Logger.CloseFile();
            string text = File.ReadAllText(log);
            Assert.Contains("WARN", text);
            Assert.Contains("first entry", text);
            Assert.Contains("QUAVENIA error: tile", text);
            Assert.DoesNotContain("no error", text);
            Assert.False(File.Exists(old));

            // Appending 4 × 1024 × 1024 bytes pushes the log past its limit; after the next open,
            // write and close, the current file is gone and the new entry is in the old file.
            File.AppendAllText(log, new string('x', 4 * 1024 * 1024));
            Logger.OpenFile();
            Logger.WriteEntry("second entry");
            Logger.CloseFile();
            Assert.False(File.Exists(log));
            Assert.Contains("second entry", File.ReadAllText(old));
        }

        [Fact]
        public void UpdateFileIsReadFromXml()
        {
            XmlSerializer serializer = new XmlSerializer(typeof(UpdateFile));
            StringWriter xml = new StringWriter();
            // The constructor takes Version objects, but the deserialized properties come back as
            // strings such as "2.1".
            serializer.Serialize(xml, new UpdateFile(new Version(2, 1), new List<Version> { new Version(2, 0), new Version(2, 1) }, "setup.msi", "news.txt"));

            UpdateFile read = (UpdateFile)serializer.Deserialize(new StringReader(xml.ToString()));
            Assert.Equal("2.1", read.Version);
            Assert.Equal(new[] { "2.0", "2.1" }, read.VersionsActives.ToArray());
            Assert.Equal("setup.msi", read.InstallerPath);
            Assert.Equal("news.txt", read.WhatsNew);
        }
    }
}
