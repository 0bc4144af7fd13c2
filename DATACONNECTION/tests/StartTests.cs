using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using DATACONNECTION;
using Xunit;

public class StartTests
{
    // The start job from a fresh working folder (the output folder): the program started there
    // creates fsmdc.ini and copies the definitions from beside its executable; FormMain built
    // then has the three tabs and the definitions loaded. (Needs the Common Startup registry seed
    // of stubs/windows.)
    [Fact]
    public void StartCreatesIniCopiesDefinitionsAndShowsThreeTabs()
    {
        const string ini = @"C:\Elnozo\31Series\DataConnection\fsmdc.ini";
        Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory);
        File.Delete(ini);
        if (Directory.Exists(FileIO.PATH)) { Directory.Delete(FileIO.PATH, true); }

        // (under the test host the executable's folder is the host's, so the program runs itself)
        using (Process program = Process.Start(new ProcessStartInfo("mono", "DataConnection31.exe") { UseShellExecute = false }))
        {
            long size = new FileInfo("ParameterDefinition.xml").Length;
            for (int i = 0; i < 300 && !(File.Exists(XMLTag.FILE_NAME) && new FileInfo(XMLTag.FILE_NAME).Length == size); i++) { Thread.Sleep(100); }
            program.Kill();
        }
        Assert.True(File.Exists(ini) && File.Exists(XMLTag.FILE_NAME));

        using (FormMain form = new FormMain())
        {
            TabControl tabs = form.Controls.OfType<TabControl>().Single();
            Assert.Equal(new[] { "Memory", "Settings", "Update" }, tabs.TabPages.Cast<TabPage>().Select(tab => tab.Text));
        }
        Assert.NotEqual(0, ((ParameterCollection)FsmParam.parametersTable31S["SPL"]).Count);
    }
}
