// Stands in for AutoUpdate.exe, the PC software updater TabFormUpgrade starts with the arguments
// "<ini file> autoupdate": reads the section the second argument names (IniFileForUpdate writes
// it) and fetches the named PC software file from the update server into the named folder,
// where the program's CleanAfterUpdate removes it at its next start.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;

static class AutoUpdate
{
    static void Main(string[] args)
    {
        var keys = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        string section = null;
        foreach (string text in File.ReadAllLines(args[0]))
        {
            string line = text.Trim();
            int eq = line.IndexOf('=');
            if (line.StartsWith("[") && line.EndsWith("]")) section = line.Substring(1, line.Length - 2);
            else if (eq > 0 && string.Equals(section, args[1], StringComparison.OrdinalIgnoreCase))
                keys[line.Substring(0, eq).Trim()] = line.Substring(eq + 1).Trim();
        }
        string folder = keys["DirectoryElnozo"], file = keys["DownloadInformationSelnodorFile"];
        Directory.CreateDirectory(folder);
        new WebClient().DownloadFile(keys["UrlUpdateServer"] + keys["RemoteDirectory"] + file, Path.Combine(folder, file));
    }
}
