// Stands in for CreateShortcut.exe, which TabFormUpgrade starts for the "check version at logon"
// box with the arguments: Startup folder, shortcut name, target program, "true" to create or
// "false" to delete. Folder and name are joined as the program joins them when it looks for the
// shortcut; the file holds the target's path.
using System.IO;

static class CreateShortcut
{
    static void Main(string[] args)
    {
        string path = args[0] + args[1];
        if (args[3] == "true") File.WriteAllText(path, args[2]);
        else File.Delete(path);
    }
}
