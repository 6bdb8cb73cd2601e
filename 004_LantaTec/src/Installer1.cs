/*
 * Registers a plug-in with its host application during setup and removes it again on uninstall.
 * Install records the "targetdir" setup parameter in the saved state. Commit reads that parameter
 * from Context, not from the saved state. It writes the install path under a machine-wide registry
 * key and copies the database file into the common application data folder. It then adds a toolbar
 * command entry under each host edition key it finds in the current user's 32-bit registry view.
 * Uninstall deletes the machine key and every command entry whose Description matches, reporting
 * errors in message boxes instead of failing.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Configuration.Install;
using System.IO;
using System.Windows.Forms;

using Microsoft.Win32;

namespace LantaTec
{
    /// <summary>
    /// RunInstaller(true) marks this class as one that installer tools and setup custom actions
    /// discover and run.
    /// </summary>
    [RunInstaller(true)]
    public class Installer1 : Installer
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // Managed components are released only on the explicit Dispose path, not when called
            // from a finalizer.
            if (disposing && components != null)
                components.Dispose();

            base.Dispose(disposing);
        }

        #region Component Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
        }
        #endregion

        /// <summary>
        /// The title string.
        /// </summary>
        private string title = "FentafenMIVOLOR Plug-in for GeoMedia";

        public Installer1()
        {
            // This call is required by the Designer.
            InitializeComponent();
        }

        /// <summary>
        /// The base call runs first so that any nested installers record their state before the
        /// target directory is added.
        /// </summary>
        public override void Install(IDictionary stateSaver)
        {
            base.Install(stateSaver);

            try
            {
                // If Context or the "targetdir" parameter is missing, nothing is saved and no
                // error is raised.
                if (Context != null && Context.Parameters["targetdir"] != null)
                {
                    string targetdir = Context.Parameters["targetdir"];

                    stateSaver.Add("targetdir", targetdir);
                }
            }
            catch (InstallException ie)
            {
                // Any other exception is wrapped in an InstallException carrying only its message,
                // so the installer treats it as an install failure.
                throw ie;
            }
            catch (Exception ex)
            {
                throw new InstallException(ex.Message);
            }
        }

        /// <summary>
        /// This does all the real work of the install, using the target directory passed in Context
        /// parameters at commit time.
        /// </summary>
        public override void Commit(IDictionary savedState)
        {
            base.Commit(savedState);

            try
            {
                if (Context != null && Context.Parameters["targetdir"] != null)
                {
                    string targetdir = Context.Parameters["targetdir"];

                    RegistryKey localMachine = Registry.LocalMachine;
                    string keyName = "Software\\Fentafen\\FentafenMIVOLOR plug-in for Geomedia";
                    // CreateSubKey opens the key if it already exists, so rerunning Commit
                    // overwrites the values rather than failing.
                    RegistryKey pathKey = localMachine.CreateSubKey(keyName);

                    // Surrounding whitespace and all trailing backslashes are removed, so
                    // "C:\Apps\Plug\ " is stored as "C:\Apps\Plug".
                    string trimPath = targetdir.Trim().TrimEnd(new char[] { '\\' });

                    pathKey.SetValue("Path", trimPath);

                    // The untrimmed directory is fine here because Path.Combine does not add a
                    // second separator when the first path already ends with one.
                    string srcFilename = Path.Combine(targetdir, "FentafenMivolorGeomedia.mdb");

                    string commonAppData = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
                    string appDataDir = Path.Combine(commonAppData, "Fentafen\\FentafenMIVOLOR plug-in for Geomedia");

                    // The folder is created, including missing parent folders, only when absent.
                    if (!Directory.Exists(appDataDir))
                        Directory.CreateDirectory(appDataDir);

                    string targetFilename = Path.Combine(appDataDir, "FentafenMivolorGeomedia.mdb");

                    // An existing copy is left untouched, so a reinstall keeps any changes made to
                    // that file.
                    if (!File.Exists(targetFilename))
                        File.Copy(srcFilename, targetFilename);

                    pathKey.SetValue("ResourcePath", targetFilename);

                    // The machine key is flushed and closed before the per-user button
                    // registration starts.
                    pathKey.Flush();
                    pathKey.Close();

                    // The trimmed path is passed on so the bitmap paths combine without doubled
                    // separators.
                    RegisterButton(trimPath);
                }
            }
            catch (InstallException ie)
            {
                throw ie;
            }
            catch (Exception ex)
            {
                throw new InstallException(ex.Message);
            }
        }

        /// <summary>
        /// Each cleanup step has its own try block, so a failure in the first still lets the second
        /// run, and neither failure aborts the uninstall.
        /// </summary>
        public override void Uninstall(IDictionary savedState)
        {
            base.Uninstall(savedState);

            try
            {
                RegistryKey localMachine = Registry.LocalMachine;
                // The parent key is opened writable so its subtree can be deleted; if it is
                // missing, this step is skipped. The copied database file is not removed.
                RegistryKey ViewerKey = localMachine.OpenSubKey("Software\\Fentafen", true);

                if (ViewerKey != null)
                {
                    ViewerKey.DeleteSubKeyTree("FentafenMIVOLOR plug-in for Geomedia");
                    ViewerKey.Close();
                }
            }
            catch (Exception ex1)
            {
                MessageBox.Show("Uninstall will continue although this exception was thrown: " + ex1.Message);
            }

            try
            {
                UnregisterButton();
            }
            catch (Exception ex2)
            {
                MessageBox.Show("Uninstall will continue although this exception was thrown: " + ex2.Message);
            }
        }

        /// <summary>
        /// Adds one command entry under each listed edition whose key exists in the current user's
        /// 32-bit view, and bumps that edition's command counter.
        /// </summary>
        private void RegisterButton(string targetdir)
        {
            string[] arrEdition = {
                                  "Software\\Intergraph\\GeoMedia Professional\\05.02",
                                  "Software\\Intergraph\\GeoMedia\\05.02",
                                  "Software\\Intergraph\\GeoMedia Professional\\06.00",
                                  "Software\\Intergraph\\GeoMedia\\06.00",
                                  "Software\\Intergraph\\GeoMedia Professional\\06.01",
                                  "Software\\Intergraph\\GeoMedia\\06.01",
                                  "Software\\Intergraph\\GeoMedia Professional\\13.00",
                                  "Software\\Intergraph\\GeoMedia\\13.00",
                            };
            // This becomes true once at least one edition key has received the command.
            bool isRegistered = false;

            // This opens the current user's hive in the 32-bit registry view, so the button entries
            // are per-user and land in the 32-bit view even from a 64-bit process. UnregisterButton
            // opens the same view.
            RegistryKey currentUser = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, RegistryView.Registry32);

            if (currentUser == null)
                return;

            foreach (string editionItem in arrEdition)
            {
                // Check Edition, eg: "Software\\Intergraph\\GeoMedia Professional\\06.01"
                RegistryKey keyEdition = currentUser.OpenSubKey(editionItem, true);

                // Editions that are not present for this user are skipped; the edition key itself
                // is never created.
                if (keyEdition != null)
                {
                    // Check the button "UserCommands"
                    RegistryKey keyUserCommands = currentUser.OpenSubKey(editionItem + "\\UserCommands", true);

                    // If the UserCommands key is missing, it is created.
                    if (keyUserCommands == null)
                        keyUserCommands = currentUser.CreateSubKey(editionItem + "\\UserCommands");

                    // Free numbers are found by probing: with 41001 and 41002 already present, the
                    // new entry goes to 41003.
                    int iSubKey = 41001; // Value will increment if subkey already exists

                    bool blnAdded = false;
                    while (blnAdded == false)
                    {
                        RegistryKey keyTest = keyUserCommands.OpenSubKey(iSubKey.ToString(), true);

                        if (keyTest == null)
                        {
                            RegistryKey keyAdded = keyUserCommands.CreateSubKey(iSubKey.ToString());

                            // Integer values are written as DWORDs and text values as strings;
                            // ListenerMask evaluates to 18.
                            keyAdded.SetValue("CommandType", 4);
                            keyAdded.SetValue("Description", "FentafenMIVOLOR Viewer");
                            keyAdded.SetValue("EnableMask", 0x00010000);
                            keyAdded.SetValue("IsModal", 0);
                            // The bitmap paths point into the install directory, so those files
                            // must stay there for the button to show its images.
                            keyAdded.SetValue("LargeColorBitmapPath", Path.Combine(targetdir, "BLOMURBEX_LC.bmp"));
                            keyAdded.SetValue("LargeMonoBitmapPath", Path.Combine(targetdir, "BLOMURBEX_LM.bmp"));
                            keyAdded.SetValue("SmallColorBitmapPath", Path.Combine(targetdir, "BLOMURBEX_SC.bmp"));
                            keyAdded.SetValue("SmallMonoBitmapPath", Path.Combine(targetdir, "BLOMURBEX_SM.bmp"));
                            keyAdded.SetValue("ListenerMask", 2 | 16);
                            keyAdded.SetValue("ProgID", "FentafenMivolorGeomedia.FentafenMivoLor");
                            keyAdded.SetValue("ToolTip", "Open FentafenMIVOLOR Viewer");

                            keyAdded.Close();

                            blnAdded = true;
                            isRegistered = true;
                        }
                        else
                        {
                            iSubKey++; // subkey exists, incrementing
                        }
                    }

                    // Refreshing number af buttons
                    object key = keyUserCommands.GetValue("NumUserCommands");

                    // The counter is bumped by one for the entry just added: a missing counter
                    // becomes 1, and 3 becomes 4.
                    if (key == null)
                    {
                        // Insert new value and set it to 1
                        keyUserCommands.SetValue("NumUserCommands", 1);
                    }
                    else
                    {
                        // Increment existing value
                        int buttonCount = Convert.ToInt32(key);
                        buttonCount++;
                        keyUserCommands.SetValue("NumUserCommands", buttonCount);
                    }

                    keyUserCommands.Close();
                }
            }

            currentUser.Close();


            // When no edition was found, a message is shown, but Commit still succeeds.
            if (!isRegistered)
            {
                MessageBox.Show("Intergraph products not found.", title);
            }
        }

        /// <summary>
        /// Removes, for every listed edition, each command entry whose Description equals the text
        /// RegisterButton writes, regardless of its number.
        /// </summary>
        private void UnregisterButton()
        {
            string[] arrEdition = {
                                  "Software\\Intergraph\\GeoMedia Professional\\05.02",
                                  "Software\\Intergraph\\GeoMedia\\05.02",
                                  "Software\\Intergraph\\GeoMedia Professional\\06.00",
                                  "Software\\Intergraph\\GeoMedia\\06.00",
                                  "Software\\Intergraph\\GeoMedia Professional\\06.01",
                                  "Software\\Intergraph\\GeoMedia\\06.01",
                                  "Software\\Intergraph\\GeoMedia Professional\\13.00",
                                  "Software\\Intergraph\\GeoMedia\\13.00",
                            };

            RegistryKey currentUser = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, RegistryView.Registry32);

            if (currentUser == null)
                return;

            foreach (string editionItem in arrEdition)
            {
                // Check subkey UserCommands
                RegistryKey keyTest = currentUser.OpenSubKey(editionItem + "\\UserCommands", true);

                if (keyTest != null)
                {
                    // Loop commands
                    foreach (string subKey in keyTest.GetSubKeyNames())
                    {
                        // Check subkeyt!
                        RegistryKey tmpKey = keyTest.OpenSubKey(subKey, true);

                        if (tmpKey != null)
                        {
                            object key = tmpKey.GetValue("Description");

                            // Only the Description value is needed, so the subkey is closed before
                            // its tree may be deleted.
                            tmpKey.Close();

                            if (key != null)
                            {
                                string keyValue = Convert.ToString(key);

                                // Check Description for our command and delete it
                                if (keyValue == "FentafenMIVOLOR Viewer")
                                {
                                    // GetSubKeyNames returned an array snapshot, so deleting here
                                    // does not disturb the loop.
                                    keyTest.DeleteSubKeyTree(subKey);
                                }
                            }
                        }
                    }

                    // Refreshing number af buttons
                    object key2 = keyTest.GetValue("NumUserCommands");

                    // The counter is lowered by one when it is positive; a missing or zero counter
                    // is left unchanged.
                    if (key2 != null)
                    {
                        int buttonCount = Convert.ToInt32(key2);

                        if (buttonCount > 0)
                        {
                            buttonCount--;
                            keyTest.SetValue("NumUserCommands", buttonCount);
                        }
                    }

                    keyTest.Close();
                }
            }

            currentUser.Close();
        }
    }
}
