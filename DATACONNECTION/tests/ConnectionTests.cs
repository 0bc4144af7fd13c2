using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using DATACONNECTION;
using Xunit;

public class ConnectionTests
{
    static FormMain form;
    static string Status() { return form.Controls.OfType<StatusStrip>().Single().Items[0].Text; }

    // FormMain shown in the output folder (holding the definitions) with no splicer; the handlers
    // an earlier FormMain left on FsmUSBComm are dropped first.
    static void Show()
    {
        Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory);
        Directory.CreateDirectory(FileIO.PATH);
        File.Copy("ParameterDefinition.xml", XMLTag.FILE_NAME, true);
        FsmUSBComm.AttachUsbFirst = FsmUSBComm.AttachUsbOnNormalMode = FsmUSBComm.AttachUsbOnPcugMode = null;
        (form = new FormMain()).Show();
    }

    // The splicer unplugged, then the stand-in of the seed plugged in (the driver started again).
    static void Plug(string seed)
    {
        FsmUSBComm.Uninitialize();
        Environment.SetEnvironmentVariable("FSM70_SPLICER_SEED", seed);
        FsmUSBComm.UsbServer.InitDriver(form.Handle);
        Environment.SetEnvironmentVariable("FSM70_SPLICER_SEED", null);
    }

    // Pumps the form's messages (attach events come by Control.Invoke, the probes by timers).
    static void Wait(Func<bool> done)
    {
        for (int i = 0; i < 300 && !done(); i++) { Application.DoEvents(); Thread.Sleep(50); }
    }

    // GetInformation: a good reply fills model, firmware and serial (false); a splicer that doesn't
    // know one of the fields asked for answers NAK, which gives true (the attach keeps retrying);
    // one that refuses the FPL name leaves it empty.
    [Fact]
    public void GetInformationReadsTheFieldsAndFailsOnNak()
    {
        Show();
        Plug("seeds/seed-41R.txt");
        File.WriteAllText("seeds/seed-nak.txt", File.ReadAllText("seeds/seed-41R.txt").Replace("|LICENSEDAREA=WORLD", ""));
        Wait(() => FsmUSBComm.isReady);
        Assert.False(FsmParam.GetInformation());
        Assert.Equal(new[] { "41R", "01.000", "41R00067890", "ELN-41R" }, new[] { FsmParam.modelName, FsmParam.firmVersion, FsmParam.serialNum, FsmParam.modelNameFPL });

        Plug("seeds/seed-nak.txt");
        Wait(() => Status() == FsmText.LABEL_GETTING_INFORMATION);
        Assert.True(FsmParam.GetInformation());

        File.WriteAllText("seeds/seed-nofpl.txt", File.ReadAllText("seeds/seed-41R.txt").Replace("DETAIL-7-0", "#"));
        Plug("seeds/seed-nofpl.txt");
        Wait(() => Status() == FsmText.LABEL_GETTING_INFORMATION);
        Assert.False(FsmParam.GetInformation());
        Assert.Equal("", FsmParam.modelNameFPL);
        form.Close();
    }

    [Fact]
    public void AttachShowsSplicerDetachDisconnectsUpgradeModeAndImproperModel()
    {
        Show();
        Assert.Equal(FsmText.LABEL_DESCONNECT, Status());
        Plug("seeds/seed-31S.txt");
        File.WriteAllText("seeds/seed-upgrade.txt", File.ReadAllText("seeds/seed-31S.txt") + "MODE UPGRADE\n");
        Wait(() => Status().StartsWith(FsmText.LABEL_CONNECT + " "));
        Assert.Equal(FsmText.LABEL_CONNECT + "      " + FsmText.FormatSplicerInforomation("ELN-31S", "01.000", "31S00012345"), Status());

        FsmUSBComm.Uninitialize();
        Assert.Equal(FsmText.LABEL_DESCONNECT, Status());

        Plug("seeds/seed-upgrade.txt");
        Wait(() => Status() == FsmText.LABEL_CONNECT_UPGRADE_MODE);
        Assert.Equal(FsmText.LABEL_CONNECT_UPGRADE_MODE, Status());

        // The improper-model box is closed by a timer of the form's thread, noting its text (Mono's
        // message box keeps it in msgbox_text).
        string message = null;
        System.Windows.Forms.Timer closer = new System.Windows.Forms.Timer { Interval = 200, Enabled = true };
        closer.Tick += (s, e) =>
        {
            Form box = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Modal);
            if (box != null) { message = (string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box); box.Close(); }
        };
        Plug("seeds/seed-other.txt");
        Wait(() => message != null);
        closer.Dispose();
        Assert.Equal(FsmText.LABEL_IMPROPER_MODEL, message);
        form.Close();
    }
}
