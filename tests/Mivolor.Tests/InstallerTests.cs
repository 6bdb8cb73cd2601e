/*
 * Runs the installer class through Install, Commit and Uninstall against the real registry and
 * file system, and checks what each step leaves behind. NewInstaller gives every call a fresh
 * instance whose InstallContext carries the targetdir parameter, so state passes between steps
 * only through the shared dictionary. The first test creates the host's edition key, installs,
 * commits and checks the machine key, the copied database and the one user command, then
 * uninstalls with the same state. The second test leaves the edition key out and expects Commit to
 * raise a modal message and register no commands.
 */
using System;
using System.Collections;
using System.Configuration.Install;
using System.IO;
using Microsoft.Win32;
using Xunit;

namespace Mivolor.Tests
{
    /// <summary>
    /// LantaTec.Installer1 run as the installer host does (examples/InstallerHost): a context holding
    /// targetdir=DIR, then Install, Commit and Uninstall. The test command keeps Mono's
    /// registry in a temporary folder.
    /// </summary>
    [Collection("Registry")]
    public class InstallerTests
    {
        const string PluginKey = "Software\\Fentafen\\FentafenMIVOLOR plug-in for Geomedia";
        const string Edition = "Software\\Intergraph\\GeoMedia\\06.01";

        static LantaTec.Installer1 NewInstaller(string dir)
        {
            // A new InstallContext starts with an empty parameter set, so targetdir is the only
            // parameter the installer sees.
            var installer = new LantaTec.Installer1 { Context = new InstallContext() };
            installer.Context.Parameters["targetdir"] = dir;
            return installer;
        }

        /// <summary>
        /// Where Commit is expected to copy the database, under the machine-wide application data
        /// folder; both tests delete it afterwards.
        /// </summary>
        static string CopiedDatabase()
        {
            string common = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
            return Path.Combine(Path.Combine(common, "Fentafen\\FentafenMIVOLOR plug-in for Geomedia"), "FentafenMivolorGeomedia.mdb");
        }

        [Fact]
        public void CommitRegistersAndUninstallRemoves()
        {
            // The GUID suffix gives every run its own target folder, so leftovers from an earlier
            // run cannot satisfy the checks.
            string dir = Path.Combine(Path.GetTempPath(), "LantaTec-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            // Commit is expected to copy this file; its content "db" identifies the copy when it
            // is read back.
            File.WriteAllText(Path.Combine(dir, "FentafenMivolorGeomedia.mdb"), "db");
            // The edition key must exist before Commit for the user commands to be written; the
            // second test leaves it out.
            Registry.CurrentUser.CreateSubKey(Edition).Close();
            // Removing any earlier copy means the content check after Commit proves that this run
            // did the copying.
            File.Delete(CopiedDatabase());
            try
            {
                IDictionary state = new Hashtable();
                // The target is passed with a trailing backslash; Install stores it unchanged in
                // state, while the registered Path value comes back without it.
                var installer = NewInstaller(dir + "\\");
                installer.Install(state);
                Assert.Equal(dir + "\\", state["targetdir"]);
                installer.Commit(state);

                using (RegistryKey key = Registry.LocalMachine.OpenSubKey(PluginKey))
                {
                    Assert.Equal(dir, key.GetValue("Path"));
                    Assert.Equal(CopiedDatabase(), key.GetValue("ResourcePath"));
                }
                Assert.Equal("db", File.ReadAllText(CopiedDatabase()));
                using (RegistryKey commands = Registry.CurrentUser.OpenSubKey(Edition + "\\UserCommands"))
                {
                    // Exactly one command is registered, and its bitmap path is built from the
                    // install directory.
                    Assert.Equal(1, commands.GetValue("NumUserCommands"));
                    using (RegistryKey button = commands.OpenSubKey("41001"))
                    {
                        Assert.Equal("FentafenMIVOLOR Viewer", button.GetValue("Description"));
                        Assert.Equal("FentafenMivolorGeomedia.FentafenMivoLor", button.GetValue("ProgID"));
                        Assert.Equal(18, button.GetValue("ListenerMask"));
                        Assert.Equal(Path.Combine(dir, "BLOMURBEX_LC.bmp"), button.GetValue("LargeColorBitmapPath"));
                    }
                }

                // A second instance, given the folder without a trailing backslash, does the
                // uninstall, so removal has to work from the saved state and its own context
                // alone.
                NewInstaller(dir).Uninstall(state);

                Assert.Null(Registry.LocalMachine.OpenSubKey(PluginKey));
                using (RegistryKey commands = Registry.CurrentUser.OpenSubKey(Edition + "\\UserCommands"))
                {
                    // The UserCommands key itself remains, but it is emptied and its count is
                    // reset to 0.
                    Assert.Empty(commands.GetSubKeyNames());
                    Assert.Equal(0, commands.GetValue("NumUserCommands"));
                }
            }
            finally
            {
                // Passing false makes DeleteSubKeyTree tolerate a missing key, so this cleanup
                // still works when the test failed before creating anything.
                Registry.CurrentUser.DeleteSubKeyTree("Software\\Intergraph", false);
                File.Delete(CopiedDatabase());
                Directory.Delete(dir, true);
            }
        }

        [Fact]
        public void CommitWithoutGeoMediaShowsItsMessage()
        {
            string dir = Path.Combine(Path.GetTempPath(), "lantatec-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            File.WriteAllText(Path.Combine(dir, "FentafenMivolorGeomedia.mdb"), "db");
            try
            {
                var installer = NewInstaller(dir);
                // The answerer is disposed right after Commit, so only messages raised during
                // Commit are checked.
                using (var answerer = new ModalAnswerer())
                {
                    installer.Commit(new Hashtable());
                    Assert.Contains(answerer.Answered, a => a.StartsWith("FentafenMIVOLOR Plug-in for GeoMedia|"));
                }
                // With no edition key, Commit creates no UserCommands key under it.
                Assert.Null(Registry.CurrentUser.OpenSubKey(Edition + "\\UserCommands"));
                // Uninstall with an empty state must still complete after a Commit that registered
                // nothing.
                NewInstaller(dir).Uninstall(new Hashtable());
            }
            finally
            {
                File.Delete(CopiedDatabase());
                Directory.Delete(dir, true);
            }
        }
    }
}
