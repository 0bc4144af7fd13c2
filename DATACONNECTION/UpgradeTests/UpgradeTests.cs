using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Runtime.ExceptionServices;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using DATACONNECTION;
using Microsoft.Win32;
using Xunit;

// The Update tab's jobs through the program's own classes, against the stand-in splicer and a local
// update server: stubs/update-server/make.py writes its files, an HttpListener on a free port of
// 127.0.0.1 serves them, fsmdc.ini in the working folder (the output folder) points at it. A watcher
// thread answers the message boxes (and types the file name into the open-file dialog) and keeps
// their texts. Needs the Common Startup registry seed of stubs/windows.
public class UpgradeTests : IDisposable
{
    const string Ini = @"C:\Elnozo\31Series\DataConnection\fsmdc.ini";
    static readonly string Base = AppDomain.CurrentDomain.BaseDirectory;
    readonly string www = Path.Combine(Base, "www");
    readonly HttpListener server = new HttpListener();
    readonly List<string> requests = new List<string>();
    int delay; // ms before a firmware file is served
    // one watcher for all tests: a box left by one test's forms must not block the next
    static readonly List<string> messages = new List<string>();
    static Func<string, DialogResult> answer;
    static string fileToOpen;

    // and one thread for all forms: the program's static timers stay with the thread that ran them
    static readonly BlockingCollection<Action> ui = new BlockingCollection<Action>();

    static UpgradeTests()
    {
        new Thread(Watch) { IsBackground = true }.Start();
        new Thread(() => { foreach (Action test in ui.GetConsumingEnumerable()) test(); }) { IsBackground = true }.Start();
    }

    /// <summary>As on the thread of Application.Run, downloads and workers report back to the forms'
    /// thread. (Mono's own context for it reports to the first thread that made a control, which
    /// may be another test's.)</summary>
    sealed class UiContext : SynchronizationContext
    {
        readonly Control control = new Control();
        public UiContext() { control.CreateControl(); }
        public override void Post(SendOrPostCallback d, object state) { control.BeginInvoke(d, state); }
        public override void Send(SendOrPostCallback d, object state) { control.Invoke(d, state); }
    }

    static void OnUi(Action test)
    {
        Exception error = null;
        using (ManualResetEvent done = new ManualResetEvent(false))
        {
            ui.Add(() =>
            {
                bool auto = WindowsFormsSynchronizationContext.AutoInstall;
                WindowsFormsSynchronizationContext.AutoInstall = false;
                if (!(SynchronizationContext.Current is UiContext)) SynchronizationContext.SetSynchronizationContext(new UiContext());
                try { test(); } catch (Exception e) { error = e; }
                WindowsFormsSynchronizationContext.AutoInstall = auto;
                done.Set();
            });
            done.WaitOne();
        }
        if (error != null) ExceptionDispatchInfo.Capture(error).Throw();
    }

    public UpgradeTests()
    {
        answer = text => DialogResult.OK; // OK: acknowledged, questions declined
        lock (messages) messages.Clear();
        Directory.SetCurrentDirectory(Base);
        Make();
        TcpListener free = new TcpListener(IPAddress.Loopback, 0);
        free.Start();
        int port = ((IPEndPoint)free.LocalEndpoint).Port;
        free.Stop();
        server.Prefixes.Add("http://127.0.0.1:" + port + "/");
        server.Start();
        new Thread(Serve) { IsBackground = true }.Start();
        Directory.CreateDirectory(FileIO.PATH);
        File.Copy(Path.Combine(Base, "ParameterDefinition.xml"), XMLTag.FILE_NAME, true);
        File.WriteAllText(Ini, "[fsmdc]\nServer=http://127.0.0.1:" + port + "\nUpdateInformation=/UpdateInformation31Series.xml\nCancelDate=9999\n");
        // forms of earlier tests are gone: their handlers leave the program's static delegates
        FsmUSBComm.AttachUsbOnNormalMode = FsmUSBComm.AttachUsbOnPcugMode = FsmUSBComm.AttachUsbFirst = null;
        VersionManager.ShowUpdateInformation = null;
        FormMain.SetStartup = null;
        Environment.SetEnvironmentVariable("FSM70_SPLICER_SEED", null);
    }

    public void Dispose() { server.Close(); }

    void Make(string args = "")
    {
        Directory.CreateDirectory(www);
        string make = Path.Combine(Base, "../../../../../stubs/update-server/make.py");
        using (Process p = Process.Start(new ProcessStartInfo("python3", "\"" + make + "\" --out \"" + www + "\" " + args) { UseShellExecute = false }))
            p.WaitForExit();
    }

    void Serve()
    {
        try
        {
            for (;;)
            {
                HttpListenerContext c = server.GetContext();
                string path = Path.Combine(www, c.Request.Url.AbsolutePath.TrimStart('/'));
                lock (requests) requests.Add(c.Request.Url.AbsolutePath);
                if (path.EndsWith(".selnodor")) Thread.Sleep(delay);
                if (File.Exists(path)) { byte[] body = File.ReadAllBytes(path); c.Response.OutputStream.Write(body, 0, body.Length); }
                else c.Response.StatusCode = 404;
                c.Response.Close();
            }
        }
        catch (Exception) { } // stopped
    }

    static void Watch()
    {
        HashSet<Form> seen = new HashSet<Form>();
        for (;;)
        {
            Thread.Sleep(50);
            Form[] forms;
            try { forms = Application.OpenForms.Cast<Form>().ToArray(); } catch (InvalidOperationException) { continue; }
            foreach (Form f in forms.Where(f => !seen.Contains(f)))
            {
                string text = Field(f, "msgbox_text") as string;
                object dialog = Field(f, "owner");
                if (text != null)
                {
                    DialogResult result = answer(text);
                    if (result == DialogResult.None) continue;
                    lock (messages) messages.Add(text);
                    f.BeginInvoke((Action)(() => f.DialogResult = result));
                }
                else if (dialog is OpenFileDialog)
                {
                    ComboBox name = (ComboBox)Field(dialog, "fileNameComboBox");
                    f.BeginInvoke((Action)(() => { name.Text = fileToOpen; ((Button)Field(dialog, "openSaveButton")).PerformClick(); }));
                }
                else continue;
                seen.Add(f);
            }
        }
    }

    static object Field(object o, string name)
    {
        for (Type t = o.GetType(); t != null; t = t.BaseType)
        {
            FieldInfo f = t.GetField(name, BindingFlags.NonPublic | BindingFlags.Instance);
            if (f != null) return f.GetValue(o);
        }
        return null;
    }

    static bool Said(string text) { lock (messages) return messages.Contains(text); }

    static void Until(Func<bool> ok, int seconds = 60)
    {
        for (DateTime end = DateTime.Now.AddSeconds(seconds); !ok(); Thread.Sleep(20))
        {
            Assert.True(DateTime.Now < end, "timed out");
            Application.DoEvents();
        }
    }

    static string Text(Control root, string name) { return root.Controls.Find(name, true)[0].Text; }

    static void Click(Control root, string name)
    {
        Button button = (Button)root.Controls.Find(name, true)[0];
        Until(() => button.Enabled);
        button.PerformClick();
    }

    /// <summary>The program started as the user starts it, with the Update tab in front; with a seed
    /// (the 31S one plus extra lines, under its own name so the stand-in starts afresh) the splicer
    /// is plugged in and the start waits until it is ready. Tests close it as the user does, which
    /// lets the splicer go.</summary>
    static FormMain Start(string name = null, string extra = "")
    {
        if (name != null)
        {
            string seed = Path.Combine(Base, "seed-" + name + ".txt");
            File.WriteAllText(seed, File.ReadAllText(Path.Combine(Base, "seeds", "seed-31S.txt")) + extra);
            Environment.SetEnvironmentVariable("FSM70_SPLICER_SEED", seed);
        }
        FormMain main = new FormMain();
        main.Show();
        main.Controls.OfType<TabControl>().Single().SelectedIndex = 2;
        Pump(1500); // the update check of the start is over
        if (name != null) Until(() => FsmUSBComm.isReady);
        return main;
    }

    static TabFormUpgrade UpdateTab()
    {
        TabFormUpgrade form = new TabFormUpgrade(tab => { }, () => { });
        form.Show();
        Pump(1500);
        return form;
    }

    static void Pump(int ms)
    {
        DateTime end = DateTime.Now.AddMilliseconds(ms);
        Until(() => DateTime.Now > end);
    }

    [Fact]
    public void CheckUpdateShowsTheLatestFirmwareOrTheNetworkError() => OnUi(() =>
    {
        using (TabFormUpgrade form = UpdateTab())
        {
            Make("--firmware 01.200 --date 2025/07/01");
            Click(form, "btnCheckUpdate");
            Until(() => Text(form, "lblVersion") == "01.200");
            Pump(500); // the check's worker has finished
            Assert.Equal("2025/07/01", Text(form, "lblDate"));
            Assert.Equal(new FileInfo(Path.Combine(www, "31SR-01.200.selnodor")).Length + " bytes", Text(form, "lblSize"));

            server.Stop();
            Click(form, "btnCheckUpdate");
            Until(() => Said(FsmText.ERROR_NETWORK_CONNECTION));
            Pump(500);
            Assert.Equal(FsmText.LABEL_RECEIVE_ERROR, Text(form, "lblDate"));
        }
    });

    [Fact]
    public void DownloadAndUpgradeWritesTheNewFirmwareThroughUpgradeMode() => OnUi(() =>
    {
        using (FormMain main = Start("download"))
        {
            answer = text => text == FsmText.MESSAGE_BEFORE_FIRMWARE_UPGRADE ? DialogResult.Yes : DialogResult.OK;
            Click(main, "btnDownloadAndUpgrade");
            Until(() => Said(FsmText.MESSAGE_UPDATE_SUCCEED_AND_RESTART) && FsmUSBComm.isReady && FsmParam.firmVersion == "01.100");
            Assert.Contains("/31SR-01.100.selnodor", requests);
            Assert.False(FsmUSBComm.isUpgradeMode);

            Click(main, "btnDownloadAndUpgrade");
            Until(() => Said(FsmText.MESSAGE_COMPARE_VERSION("01.100", "01.100")));
            main.Close();
        }
    });

    // Offered at the start and accepted, the firmware download runs as part of the upgrade: the
    // buttons stay off and the busy flag stays set while it is fetched.
    [Fact]
    public void FirmwareOfferedAtStartDownloadsAsAnUpgrade() => OnUi(() =>
    {
        File.WriteAllText(Ini, File.ReadAllText(Ini).Replace("CancelDate=9999", "CancelDate=0"));
        delay = 2000;
        answer = text => text == FsmText.MESSAGE_NEW_FIRMWARE_FOUND_AND_ASK ? (FsmUSBComm.isReady ? DialogResult.Yes : DialogResult.None)
            : text == FsmText.MESSAGE_BEFORE_FIRMWARE_UPGRADE ? DialogResult.Yes : DialogResult.OK;
        using (FormMain main = Start("offer"))
        {
            Until(() => { lock (requests) return requests.Contains("/31SR-01.100.selnodor"); });
            Assert.True(CurrentConfig.isDoingUpgrade);
            Assert.False(main.Controls.Find("btnDownloadAndUpgrade", true)[0].Enabled);
            Until(() => Said(FsmText.MESSAGE_UPDATE_SUCCEED_AND_RESTART) && FsmUSBComm.isReady && FsmParam.firmVersion == "01.100");
            main.Close();
        }
    });

    [Fact]
    public void FiveBadBlocksInARowFailTheUpgrade() => OnUi(() =>
    {
        Make("--firmware 01.200");
        using (FormMain main = Start("bad-blocks", "BADBLOCK 0 A0000\n"))
        {
            answer = text => text == FsmText.MESSAGE_BEFORE_FIRMWARE_UPGRADE ? DialogResult.Yes : DialogResult.OK;
            fileToOpen = Path.Combine(www, "31SR-01.200.selnodor");
            Click(main, "btnUpgradeFromFile");
            Until(() => Said(FsmText.ERROR_FAILED_UPGRADING_FIRMWARE) || Said(FsmText.MESSAGE_UPDATE_SUCCEED_AND_RESTART));
            Assert.True(Said(FsmText.ERROR_FAILED_UPGRADING_FIRMWARE));
            main.Close();
        }
    });

    [Fact]
    public void UpgradeFromFileRefusesDamagedAndOlderFilesAndWritesANewerOne() => OnUi(() =>
    {
        Make("--firmware 00.900");
        Make("--firmware 01.200");
        File.WriteAllBytes(Path.Combine(www, "damaged.selnodor"), File.ReadAllBytes(Path.Combine(www, "31SR-01.200.selnodor")).Take(100).ToArray());
        using (FormMain main = Start("file"))
        {
            answer = text => text == FsmText.MESSAGE_BEFORE_FIRMWARE_UPGRADE ? DialogResult.Yes : DialogResult.OK;
            foreach (string[] file in new[] {
                new[] { "damaged", FsmText.ERROR_FILE_EXTRACT },
                new[] { "31SR-00.900", FsmText.MESSAGE_COMPARE_VERSION("00.900", "01.000") },
                new[] { "31SR-01.200", FsmText.MESSAGE_UPDATE_SUCCEED_AND_RESTART } })
            {
                fileToOpen = Path.Combine(www, file[0] + ".selnodor");
                Click(main, "btnUpgradeFromFile");
                Until(() => Said(file[1]));
            }
            Until(() => FsmUSBComm.isReady && !FsmUSBComm.isUpgradeMode && FsmParam.firmVersion == "01.200");
            main.Close();
        }
    });

    [Fact]
    public void SplicerAttachedInUpgradeModeShowsThatStatusWithModelAndVersion() => OnUi(() =>
    {
        using (FormMain main = Start("upgrade-mode", "FLASH 3AFFE0 01.000\nMODE UPGRADE\n"))
        {
            ToolStripItem status = main.Controls.OfType<StatusStrip>().SelectMany(s => s.Items.Cast<ToolStripItem>()).First(i => i.Name == "lblConnectionStatus");
            Until(() => status.Text == FsmText.LABEL_CONNECT_UPGRADE_MODE);
            Assert.True(FsmUSBComm.isUpgradeMode);
            Assert.Equal("SELNODOR-GS-006", VersionManager.modelName);
            Assert.Equal("01.000", VersionManager.currentFirmwareVersion);
            Pcug pcug = new Pcug();
            Assert.False(pcug.GetModelAndVersion());
            Assert.Equal("SELNODOR-GS-006", pcug.currentFirmware.modelName);
            Assert.Equal("01.000", pcug.currentFirmware.version);
            Assert.True(FsmParam.Is31S());
            main.Close();
        }
    });

    // Started as the real program (beside it lies CreateShortcut.exe): with "check version at logon"
    // on, the start makes the startup shortcut; the StartupCheck start checks the server and, with
    // nothing newer than the last offer (CancelDate), closes by itself.
    [Fact]
    public void StartupCheckStartMakesTheLogonShortcutChecksAndCloses()
    {
        string shortcut;
        using (RegistryKey key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders"))
            shortcut = key.GetValue("Common Startup") + @"\Data Connection For 31 Series.lnk";
        File.Delete(shortcut);
        ProcessStartInfo start = new ProcessStartInfo("mono", "DataConnection31.exe StartupCheck") { UseShellExecute = false };
        start.EnvironmentVariables.Remove("FSM70_SPLICER_SEED");
        using (Process program = Process.Start(start))
        {
            bool closed = program.WaitForExit(30000);
            if (!closed) program.Kill();
            Assert.True(closed);
        }
        Assert.Contains("/UpdateInformation31Series.xml", requests);
        Assert.Equal(Path.Combine(Base, "DataConnection31.exe"), File.ReadAllText(shortcut));
    }

    [Fact]
    public void NewerPcSoftwareWritesTheUpdateSectionAndTheNextStartCleansUp() => OnUi(() =>
    {
        Make("--pc 9.0.0.0");
        answer = text => text == FsmText.MESSAGE_UPDATE_ITSSELF ? DialogResult.Yes : DialogResult.OK;
        using (TabFormUpgrade form = UpdateTab())
        {
            Click(form, "btnCheckUpdate");
            // AutoUpdate.exe is looked for beside the test host, so here the hand-off ends in its cancel message
            Until(() => Said(FsmText.MESSAGE_UPDATE_CANCELED));
        }
        string ini = File.ReadAllText(Ini);
        Assert.Contains("[autoupdate]", ini);
        Assert.Contains("DownloadInformationSelnodorFile=DataConnection31.exe.selnodor", ini);
        Assert.Contains("NewVersion=9000", ini);

        string[] leftovers = new[] { "DataConnection31.exe.selnodor", "Downloader.exe" }.Select(f => Path.Combine(FileIO.PATH + @"\", f)).ToArray(); // where AutoUpdate.exe puts them
        Directory.CreateDirectory(Path.GetDirectoryName(leftovers[0]));
        foreach (string f in leftovers) File.WriteAllText(f, "");
        Start().Close();
        Assert.DoesNotContain(leftovers, File.Exists);
        Assert.DoesNotContain("[autoupdate]", File.ReadAllText(Ini));
    });

    [Fact]
    public void ClosingIsRefusedWhileAnUpgradeRuns() => OnUi(() =>
    {
        using (FormMain main = Start("close"))
        {
            answer = text =>
            {
                if (text != FsmText.MESSAGE_BEFORE_FIRMWARE_UPGRADE) return DialogResult.OK;
                // the user closes the window half a second into the upgrade (under Mono a window behind a
                // message box does not take the close)
                new Thread(() => { Thread.Sleep(500); main.BeginInvoke((Action)main.Close); }).Start();
                return DialogResult.Yes;
            };
            Click(main, "btnDownloadAndUpgrade");
            Until(() => Said(FsmText.MESSAGE_UPDATE_SUCCEED_AND_RESTART) && FsmUSBComm.isReady && FsmParam.firmVersion == "01.100");
            Assert.True(Said(FsmText.MESSAGE_UPGRADING));
            Assert.False(main.IsDisposed);
            main.Close();
        }
    });

    [Fact]
    public void UnexpectedExceptionWritesAnEncryptedLogAndSaysSo() => OnUi(() =>
    {
        using (FormMain main = Start())
        {
            bool thrown = false;
            main.Paint += (s, e) => { if (!thrown) { thrown = true; throw new InvalidOperationException("painted wrong"); } };
            main.Invalidate();
            Until(() => Said(FsmText.ERROR_UNEXPECTED));
            main.Close();
        }
        string prefix = CurrentConfig.workDir_ + @"\ErrorLog\";
        string log = Directory.GetFiles(Base).Where(f => Path.GetFileName(f).StartsWith(prefix)).OrderBy(File.GetLastWriteTime).Last();
        string hex = File.ReadAllText(log);
        byte[] encrypted = Enumerable.Range(0, hex.Length / 2).Select(i => Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray();
        string report = Encoding.Unicode.GetString(Usb30.RC4.Encrypt(Encoding.ASCII.GetBytes("F12883A0"), encrypted));
        Assert.StartsWith("[ErrorLog]", report);
        Assert.Contains("Message: painted wrong", report);
    });

    // The manual is looked for beside the executable (here the test host's, where none lies): the
    // menu item then does nothing.
    [Fact]
    public void InstructionWithoutAManualDoesNothing() => OnUi(() =>
    {
        using (FormMain main = Start())
        {
            main.Controls.OfType<MenuStrip>().Single().Items.Cast<ToolStripMenuItem>().Single().DropDownItems[0].PerformClick();
            for (int i = 0; i < 10; i++) { Application.DoEvents(); Thread.Sleep(50); }
            lock (messages) Assert.Empty(messages);
            main.Close();
        }
    });

    static string Xml(string entries) { return "<UpdateInformation xmlns=\"elnozo\">" + entries + "</UpdateInformation>"; }

    [Fact]
    public void UpdateInformationIsParsedAndVersionsCompared()
    {
        string shown = null;
        VersionManager.ShowUpdateInformation = (version, date, size) => shown = version + "|" + date + "|" + size;
        string url = IniFile.SelnodorServerName.value + "/";
        File.WriteAllText(Path.Combine(www, "a.xml"), Xml("<Update model=\"31SR\" date=\"2025/07/01\"><version>01.100</version><file-size>9 bytes</file-size></Update>"
            + "<Update model=\"XX\"/><Update model=\"DC31\" date=\"2025/07/02\"><version>9.0</version></Update>"));
        Assert.False(VersionManager.GetUpdateInformation(url + "a.xml"));
        Assert.Equal("01.100|2025/07/01|9 bytes", shown);
        Assert.True(VersionManager.isNewerPcSoftwareFound);
        VersionManager.SetCurrentFirmwareVersion("");
        Assert.False(VersionManager.isNewerFirmwareFound); // not read from the splicer yet: nothing offered
        VersionManager.SetCurrentFirmwareVersion("01.099");
        Assert.True(VersionManager.isNewerFirmwareFound);
        VersionManager.SetCurrentFirmwareVersion("01.100");
        Assert.False(VersionManager.isNewerFirmwareFound);
        Assert.True(VersionManager.isLatestFirmware);

        // an entry without a version is not taken; one without a model spoils the whole read, as does no file
        File.WriteAllText(Path.Combine(www, "b.xml"), Xml("<Update model=\"31SR\" date=\"2025/07/01\"/>"));
        Assert.False(VersionManager.GetUpdateInformation(url + "b.xml"));
        Assert.False(VersionManager.isCheckedLatest);
        Assert.False(VersionManager.isNewerPcSoftwareFound);
        File.WriteAllText(Path.Combine(www, "c.xml"), Xml("<Update date=\"2025/07/01\"><version>01.100</version></Update>"));
        Assert.True(VersionManager.GetUpdateInformation(url + "c.xml"));
        Assert.Equal("|" + FsmText.LABEL_RECEIVE_ERROR + "|", shown);
        Assert.True(VersionManager.GetUpdateInformation(url + "none.xml"));
    }

    static byte[] Pack(byte[] raw)
    {
        MemoryStream packed = new MemoryStream();
        using (GZipStream zip = new GZipStream(packed, CompressionMode.Compress)) zip.Write(raw, 0, raw.Length);
        byte[] file = packed.ToArray();
        file[0] = file[1] = 0; // the reader writes the gzip magic back
        return file;
    }

    /// <summary>A firmware file's content: section count, 32 spare bytes, one table entry (data
    /// offset, size, flash address, 32-byte name), then the data.</summary>
    static byte[] Image(int count, int dataAt, int size)
    {
        List<byte> image = new List<byte>(BitConverter.GetBytes(count));
        image.AddRange(new byte[32]);
        foreach (int n in new[] { dataAt, size, 0x3AF000 }) image.AddRange(BitConverter.GetBytes(n));
        image.AddRange(Encoding.ASCII.GetBytes("02.000".PadRight(32, '\0')));
        image.AddRange(Enumerable.Range(0, size).Select(i => (byte)(i + 1)));
        return image.ToArray();
    }

    [Fact]
    public void FirmwareFileSectionsMustLieInsideTheFile() => OnUi(() =>
    {
        TabFormUpgrade form = new TabFormUpgrade(tab => { }, () => { });
        MethodInfo extract = typeof(TabFormUpgrade).GetMethod("ExtractAndLoadData", BindingFlags.NonPublic | BindingFlags.Instance);
        Func<byte[], bool> load = file => (bool)extract.Invoke(form, new object[] { file, true });

        Assert.False(load(Pack(Image(1, 80, 16))));
        Assert.Equal(Enumerable.Range(1, 16).Select(i => (byte)i), Pcug.WriteROMData.Take(16));
        Assert.Equal(0xFF, Pcug.WriteROMData[16]);
        Assert.Equal(16, Pcug.WriteROMDataLength);
        Assert.Equal(0x3AF000u, Pcug.offsetAdd[0]);
        Assert.Equal("02.000", ((Pcug)Field(form, "pcug_")).newFirmwareVersion);

        Assert.True(load(Pack(Image(9, 80, 16))));  // more sections than the table holds
        Assert.True(load(Pack(Image(1, 90, 16))));  // data running past the end
        Assert.True(load(Pack(Image(2, 80, 16))));  // table cut short
        Assert.True(load(Pack(new byte[20])));      // no table
        Assert.True(load(new byte[] { 0, 0, 1, 2, 3 })); // no gzip
    });
}
