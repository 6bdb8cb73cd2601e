/*
 * Writes timestamped lines to a text log in the preferences folder through one shared static
 * StreamWriter. OpenFile must run first: it opens or appends to the file and writes a startup
 * banner. Until it runs, and after any write error, sw is null and entries are silently dropped.
 * CloseFile writes a closing banner, and when the file exceeds 4 MB it moves the file to the
 * old-log name, replacing the earlier one. WriteStartupLog gathers machine details from the
 * registry and WMI into a single entry.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Management;
using System.Reflection;
using CALTALOR;

namespace Fentafen.Mivolor.Licensing
{
    public class Logger
    {
        public static string LogLevel = "None";

        /// <summary>
        /// Levels are printed as the first four letters in upper case, for example Information as
        /// INFO and Full as FULL. Every name has at least four letters, so the Substring call in
        /// WriteEntry cannot run past the end.
        /// </summary>
        public enum LogLevels
        {
          None = 0,
          Test = 1,
          Warning = 2,
          Information = 3,
          Error = 4,
          Full = 5,
          Debug = 6
        }

        /// <summary>
        /// The shared writer; null means logging is off. OpenFile, WriteEntry and CloseFile all
        /// replace, close or clear it.
        /// </summary>
        private static StreamWriter sw = null;

        /// <summary>
        /// Every section appends to one builder. The first exception stops collection and its
        /// message is appended. The finally block always writes what was gathered, plus the end
        /// banner, as a single Information entry, which appears only if OpenFile has run.
        /// </summary>
        public static void WriteStartupLog()
        {
            var sb = new System.Text.StringBuilder();
            try
            {
                sb.AppendLine("\r\n *** SYSTEM CAPABILITIES *************************************************");

                #region Get Installed Frameworks

                sb.AppendLine("\r\n == INSTALED FRAMEWORKS ==");
                // Scans each subkey of this list and keeps those whose default value contains
                // ".NET Framework", adding the Version value when one exists.
                string root = "SOFTWARE\\Microsoft\\Active Setup\\Installed Components";

                Microsoft.Win32.RegistryKey rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(root);
                // If the root key is missing, OpenSubKey returns null and this loop throws, so the
                // catch records the message and the remaining sections are skipped.
                foreach (string subkeyName in rk.GetSubKeyNames())
                {
                    Microsoft.Win32.RegistryKey subkey = rk.OpenSubKey(subkeyName);
                    string name = (string)subkey.GetValue(null);
                    if (name != null && name.IndexOf(".NET Framework") >= 0)
                    {
                        string version = (string)subkey.GetValue("Version");
                        sb.AppendLine(name + (version != null ? " (" + version + ")" : ""));
                    }
                }
                #endregion

                #region CPU Informacion

                sb.AppendLine("\r\n == PROCESSOR INFORMATION ==");
                ManagementObjectSearcher corecollection = new ManagementObjectSearcher("Select * from Win32_ComputerSystem");

                foreach (ManagementBaseObject mo2 in corecollection.Get())
                {
                    sb.AppendLine("Number Of Processors - " + mo2["NumberOfProcessors"]);
                    sb.AppendLine("Number Of Logical Processors - " + mo2["NumberOfLogicalProcessors"]);
                }
                sb.AppendLine("PROCESSOR_ARCHITECTURE" + Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE").ToString());

                ManagementClass mcproc = new ManagementClass("Win32_Processor");
                ManagementObjectCollection mcprocCol = mcproc.GetInstances();
                // Each processor's properties are read with ToString, so a processor reporting a
                // null value sends control to the catch and ends collection.
                foreach (ManagementObject proc in mcprocCol)
                {
                    sb.Append("ID: " + proc.Properties["ProcessorId"].Value.ToString() + ", ");
                    sb.Append("DeviceID: " + proc.Properties["DeviceID"].Value.ToString() + ", ");
                    sb.Append("Socket: " + proc.Properties["SocketDesignation"].Value.ToString() + ", ");
                    sb.Append("Manufacturer: " + proc.Properties["Manufacturer"].Value.ToString());
                    // Disposes each processor object once its properties have been read.
                    proc.Dispose();
                }
                #endregion

                #region Video Card Information

                sb.AppendLine("\r\n\r\n == VIDEO CARD INFORMATION ==");
                var video = new ManagementObjectSearcher("SELECT * FROM Win32_DisplayConfiguration");
                foreach (ManagementObject videocard in video.Get())
                {
                    // Every display configuration property is written, with NULL for empty values,
                    // so how long this section is depends on what the system reports.
                    foreach (PropertyData data in videocard.Properties)
                    {
                        if (data.Value != null)
                            sb.Append(data.Name + ": " + data.Value.ToString() + ", ");
                        else
                            sb.Append(data.Name + ": NULL, ");
                    }
                }
                #endregion

                #region Get Other Information

                // GetExecutingAssembly returns the assembly this code is in, so the version line
                // shows this licensing library's version.
                Version v = Assembly.GetExecutingAssembly().GetName().Version;

                sb.AppendLine("\r\n\r\n == SYSTEM INFORMATION ==");
                sb.AppendLine("Machine ID: " + QUAVENIA.GetMachineID() + ", Machine Name: " + Environment.MachineName + ", User Name: " + Environment.UserName);
                sb.AppendLine("OS Version: " + Environment.OSVersion.ToString() + ", OS: " + GetOSVersion());
                sb.AppendLine("FentafenDESKTOP Version: " + v.Major + "." + v.Minor + "." + v.Build + " (Rev. " + v.Revision + ")");
                sb.AppendLine("QUAVENIA Version: " + NatQUAVENIA.GetCurrentVersion());
                sb.AppendLine("Domain name: " + QUAVENIA.GetDomainName());
                sb.AppendLine("DebugMode: " + System.Diagnostics.Debugger.IsAttached.ToString());

                var wmi = new ManagementObjectSearcher("SELECT * FROM Win32_PhysicalMemory");
                ManagementObjectCollection results = wmi.Get();
                // Appends the Capacity of each installed memory module, which WMI reports in
                // bytes.
                foreach (ManagementObject result in results)
                {
                    sb.Append("Memory Bank: " + result["Capacity"].ToString() + ", ");
                }
                #endregion
            }
            catch (Exception ex)
            {
                sb.AppendLine("\r\n\r\nException getting system capabilities: " + ex.Message);
            }
            finally
            {
                sb.AppendLine("\r\n\r\n *** END SYSTEM CAPABILITIES **********************************************\r\n \r\n ");
                WriteEntry(sb.ToString());
            }
        }

        /// <summary>
        /// Returns quietly when no file name can be built. It appends if the log exists and
        /// otherwise creates it; CreateNew throws if the file appears in between, and the catch
        /// then closes and clears the writer. The startup banner is flushed at once.
        /// </summary>
        public static void OpenFile()
        {
            FileStream fs = null;
            try
            {
                string filename = GetFilename();
                if (filename == string.Empty)
                    return;

                if (File.Exists(filename))
                    fs = new FileStream(filename, FileMode.Append);
                else
                    fs = new FileStream(filename, FileMode.CreateNew);
                lock (sw ?? new object())
                {
                    sw = new StreamWriter(fs);
                    sw.WriteLine("\r\n\r\n\r\n========================== APPLICATION STARTUP ===========================");
                    sw.Flush();
                }
            }
            catch
            {
                lock (sw ?? new object())
                {
                    if (sw != null)
                        sw.Close();
                    sw = null;
                }
            }
        }

        /// <summary>
        /// The closing banner is written only when a writer is open, and errors there are ignored.
        /// The size check below runs either way, so a large log is moved even if logging was never
        /// opened.
        /// </summary>
        public static void CloseFile()
        {
            lock (sw ?? new object())
            {
                if (sw != null)
                {
                    try
                    {
                        sw.WriteLine("========================== APPLICATION FINISHED ===========================\r\n\r\n\r\n");
                        sw.Flush();
                        sw.Close();
                    }
                    catch
                    {
                    }
                }
            }

            // If logfile is larger than 4 MB, create a new
            try
            {
                FileInfo fi = new FileInfo(GetFilename());
                // 1024 * 1024 * 4 is 4,194,304 bytes; only a file strictly larger than that is
                // moved.
                if (fi.Exists && fi.Length > (1024 * 1024 * 4)) // Logfile is larger than 4 MB
                {
                    // Keeps one earlier generation. The old file is deleted before the current one
                    // takes its name, since MoveTo fails when the destination exists.
                    FileInfo fiOld = new FileInfo(GetOldFilename());
                    if (fiOld.Exists)
                        fiOld.Delete();
                    fi.MoveTo(GetOldFilename());
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Logs at Information level.
        /// </summary>
        public static void WriteEntry(string entry)
        {
            WriteEntry(entry, LogLevels.Information);
        }

        public static void WriteEntry(string entry, LogLevels level)
        {
            try
            {
                // Each line holds the time in the "u" universal sortable format, the four-letter
                // level, and the managed thread id right-aligned in three characters, then the
                // text. Thread 7 at Error gives ERRO followed by "Th:  7".
                string loggingEntry = string.Format("{0} {1} Th:{2,3} {3}", DateTime.Now.ToString("u"),
                    level.ToString().ToUpper().Substring(0, 4), System.Threading.Thread.CurrentThread.ManagedThreadId, entry);

                lock (sw ?? new object())
                {
                    if (sw != null)
                    {
                        sw.WriteLine(loggingEntry);
                        sw.Flush();
                    }
                }
            }
            catch
            {
                // After any write failure the writer is closed and cleared, so every later entry
                // is dropped until OpenFile runs again.
                lock (sw ?? new object())
                {
                    if (sw != null)
                       sw.Close();
                    sw = null;
                }
            }
        }

        /// <summary>
        /// The only place the level filters anything: None drops the whole batch, and every other
        /// level writes each entry through WriteEntry.
        /// </summary>
        public static void WriteEntries(string[] entries, LogLevels level)
        {
            if (level == LogLevels.None)
                return;
            foreach (string entry in entries)
                WriteEntry(entry, level);
        }

        /// <summary>
        /// Exception.ToString includes the type, message, inner exceptions and stack trace; it is
        /// logged at Error level.
        /// </summary>
        public static void WriteException(Exception ex)
        {
            WriteEntry(ex.ToString(), LogLevels.Error);
        }

        /// <summary>
        /// NOERROR is not logged; any other value is written by its enum name at Error level.
        /// </summary>
        public static void WriteQUAVENIAError(string description, BLerror error)
        {
            if (error != BLerror.NOERROR)
            {
                WriteEntry("QUAVENIA error: " + description + ". Error: " + error.ToString(), LogLevels.Error);
            }
        }

        /// <summary>
        /// Gives an empty string when the preferences path cannot be built, and OpenFile then skips
        /// logging.
        /// </summary>
        public static string GetFilename()
        {
            try
            {
                return Path.Combine(Preferences.GetDefaultPreferencesPath(), "log.txt");
            }
            catch
            {
                return string.Empty;
            }
        }

        public static string GetOldFilename()
        {
            try
            {
                return Path.Combine(Preferences.GetDefaultPreferencesPath(), "log_old.txt");
            }
            catch
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Fatal and error map to Error, info to Debug, progress to Information and warning to
        /// Warning; anything else becomes Error.
        /// </summary>
        private static LogLevels ToLogLevel(BEventViewer.BLeventtype eventType)
        {
            switch (eventType)
            {
                case BEventViewer.BLeventtype.BLET_FATAL:
                    return LogLevels.Error;
                case BEventViewer.BLeventtype.BLET_INFO:
                    return LogLevels.Debug;
                case BEventViewer.BLeventtype.BLET_ERROR:
                    return LogLevels.Error;
                case BEventViewer.BLeventtype.BLET_PROGRESS:
                    return LogLevels.Information;
                case BEventViewer.BLeventtype.BLET_WARNING:
                    return LogLevels.Warning;
                default:
                    return LogLevels.Error;
            }
        }

        /// <summary>
        /// Maps the platform and version numbers to a display name and keeps "Unknown" for
        /// combinations not listed. Win32NT 6.1 gives "Windows 7", while a major version above 6
        /// matches no case and stays "Unknown".
        /// </summary>
        public static string GetOSVersion()
        {
            string OSVer = "Unknown";
            try
            {
                switch (Environment.OSVersion.Platform)
                {
                    case PlatformID.Win32S:
                        OSVer = "Windows 3.1";
                        break;
                    case PlatformID.Win32Windows:
                        switch (Environment.OSVersion.Version.Minor)
                        {
                            case 0:
                                OSVer = "Windows 95";
                                break;
                            case 10:
                                if (Environment.OSVersion.Version.Revision.ToString() == "2222A")
                                    OSVer = "Windows 98 Second Edition";
                                else
                                    OSVer = "Windows 98";
                                break;
                            case 90:
                                OSVer = "Windows ME";
                                break;
                        }
                        break;
                    case PlatformID.Win32NT:
                        switch (Environment.OSVersion.Version.Major)
                        {
                            case 3:
                                OSVer = "Windows NT 3.51";
                                break;
                            case 4:
                                OSVer = "Windows NT 4.0";
                                break;
                            case 5:
                                switch (Environment.OSVersion.Version.Minor)
                                {
                                    case 0:
                                        OSVer = "Windows 2000";
                                        break;
                                    case 1:
                                        OSVer = "Windows XP";
                                        break;
                                    case 2:
                                        OSVer = "Windows 2003";
                                        break;
                                }
                                break;
                            case 6:
                                switch (Environment.OSVersion.Version.Minor)
                                {
                                    case 0:
                                        OSVer = "Windows Vista";
                                        break;
                                    case 1:
                                        OSVer = "Windows 7";
                                        break;
                                    case 2:
                                        OSVer = "Windows 2008";
                                        break;
                                }
                                break;
                        }
                        break;
                    case PlatformID.WinCE:
                        OSVer = "Windows CE";
                        break;
                    case PlatformID.Unix:
                        OSVer = "Unix";
                        break;
                }
                return OSVer;
            }
            catch (Exception)
            {
                return OSVer;
            }

        }
    }
}
