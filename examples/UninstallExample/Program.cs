using System;
using System.IO;

// The installer's part: uninstalling removes the settings file unless Backup (or IgnoreDelete)
// keeps it; a kept file gets Backup=False for the next uninstall.
static class Program
{
    static void Uninstall(bool backup)
    {
        IniFile.Create();
        IniFile.backup_.value = backup;
        Console.WriteLine("Backup=" + backup + ": " + File.ReadAllText(IniFile.INI_FILE_NAME).Replace("\n", " "));
        new InstallClass().Uninstall(null);
        Console.WriteLine(File.Exists(IniFile.INI_FILE_NAME)
            ? "  kept, now: " + File.ReadAllText(IniFile.INI_FILE_NAME).Replace("\n", " ")
            : "  deleted " + IniFile.INI_FILE_NAME);
    }

    static void Main()
    {
        Uninstall(false);
        Uninstall(true);
    }
}
