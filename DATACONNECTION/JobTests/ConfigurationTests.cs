using System.IO;
using System.Linq;
using System.Windows.Forms;
using DATACONNECTION;
using Xunit;

public class ConfigurationTests
{
    // The secret tab, reached behind FormPassword (which refuses every entry) through ShowSecret:
    // a keyword that is not 40 characters is an input error, one of 40 goes to the splicer, which
    // refuses it; any command shows its reply, or [NAK]; after Download All the configuration code
    // goes back once model and serial match, and not to a splicer of another model.
    [Fact]
    public void SecretTab()
    {
        App app = App.Plug("31S");
        Control all = app.On(() => app.Page("SPL").Parent.Parent);
        TabPage tab = app.On(() =>
        {
            if (!App.All(app.Main).Any(c => c.Text == FsmText.TAB_CAPTION_CONFIG_CODE)) { FormMain.ShowSecret(); }
            return App.All(app.Main).OfType<TabPage>().Single(c => c.Text == FsmText.TAB_CAPTION_CONFIG_CODE);
        });
        TextBox keywordBox = app.On(() => App.All(tab).OfType<TextBox>().First());
        foreach (string keyword in new[] { "ABC", new string('K', 40) })
        {
            app.On(() => keywordBox.Text = keyword);
            app.Click(tab, "Unlock Password");
        }
        Assert.Equal(new[] { FsmText.ERROR_INPUT, FsmText.ERROR_SPLICER_NOT_READY }, app.Shown);
        string[] replies = new[] { "=INF|SERNUM", "?NOSUCH" }.Select(command =>
        {
            // (the tab keeps its command boxes in static fields)
            app.On(() => TabpageConfig.textSend.Text = command);
            app.Click(tab, "Send Command");
            return app.On(() => TabpageConfig.textReceive.Text);
        }).ToArray();
        Assert.Equal(new[] { "=INF|SERNUM=31S00012345", "[NAK]" }, replies);

        app.Click(all, FsmText.BUTTON_DOWNLOAD_ALL);
        app.Wait(() => app.Button(tab, "Send Configuration Code").Enabled);
        app.On(() => { FsmParam.SecretBytBuf[0] ^= 0xFF; FsmParam.FluidBytBuf[0] ^= 0xFF; });
        byte[] sent = FsmParam.SecretBytBuf.Concat(FsmParam.FluidBytBuf).ToArray();
        app.Click(tab, "Send Configuration Code");
        app.Wait(() => app.Button(tab, "Send Configuration Code").Enabled);
        Assert.Equal(sent, app.On(() => FsmUSBComm.SendTextAndReceiveFlexibleBinary("?GETCONFIGURATIONSECRET", 5000).Concat(FsmUSBComm.SendTextAndReceiveFlexibleBinary("?GETCONFIGURATIONFLUID", 5000)).ToArray()));

        string f18 = Path.Combine(App.Dir, "config.f18");
        app.Click(all, FsmText.BUTTON_SAVE_ALL, f18);
        app.Wait(() => app.Shown.Contains(FsmText.MESSAGE_SUCCESS));
        app = App.Plug("41R");
        app.Click(all, FsmText.BUTTON_OPEN_ALL, f18);
        app.Wait(() => app.Button(tab, "Send Configuration Code").Enabled);
        app.Click(tab, "Send Configuration Code");
        Assert.Equal(new[] { FsmText.TITLE_OPEN_FILE, FsmText.MESSAGE_SUCCESS, FsmText.LABEL_IMPROPER_MODEL }, app.Shown);
    }
}
