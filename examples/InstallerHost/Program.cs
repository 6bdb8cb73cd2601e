using System;
using System.Collections;
using System.Configuration.Install;

/// <summary>
/// Does the installer host's part for LantaTec.Installer1: Mono's installutil never sets
/// Installer.Context, so this builds the context with targetdir=DIR and calls the real class.
/// Usage: InstallerHost.exe DIR (Install, then Commit) or InstallerHost.exe /u DIR (Uninstall).
/// </summary>
static class Program
{
    static void Main(string[] args)
    {
        bool uninstall = args.Length > 1 && args[0] == "/u";
        string dir = args[args.Length - 1];
        var installer = new LantaTec.Installer1();
        // The parameter is set, not parsed from "targetdir=DIR": Mono's InstallContext lowercases
        // the values it parses, and the host hands DIR on as given.
        installer.Context = new InstallContext();
        installer.Context.Parameters["targetdir"] = dir;
        IDictionary state = new Hashtable();

        if (uninstall)
        {
            installer.Uninstall(state);
        }
        else
        {
            installer.Install(state);
            installer.Commit(state);
        }
        Console.WriteLine((uninstall ? "Uninstalled " : "Installed ") + dir);
    }
}
