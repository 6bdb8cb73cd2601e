/*
 * Gives each test its own empty folder in the temp path, named with a fresh GUID so no two calls
 * share files, and runs GDAL's command-line tools there.
 */
using System;
using System.Diagnostics;
using System.IO;

namespace Mivolor.Tests
{
    /// <summary>Temporary folders and GDAL's command-line tools (gdal-bin) for the tests' data.</summary>
    static class TestData
    {
        public static string NewFolder()
        {
            string dir = Path.Combine(Path.GetTempPath(), "mivolor-tests-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        /// <summary>Runs a gdal-bin tool and fails when it does.</summary>
        public static void Gdal(string tool, string arguments)
        {
            var start = new ProcessStartInfo(tool, arguments) { UseShellExecute = false, RedirectStandardError = true, RedirectStandardOutput = true };
            using (Process p = Process.Start(start))
            {
                // Standard output is read and dropped; only the error text is kept, for the
                // exception.
                p.StandardOutput.ReadToEnd();
                string error = p.StandardError.ReadToEnd();
                p.WaitForExit();
                // A nonzero exit code fails the calling test with the command line and the tool's
                // error text.
                if (p.ExitCode != 0)
                    throw new InvalidOperationException(tool + " " + arguments + ": " + error);
            }
        }
    }
}
