using System;
using System.Collections;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using DATACONNECTION;
using NPOI.HSSF.UserModel;
using Xunit;

public class SettingsTests
{
    /// <summary>
    /// Row index of a parameter within a group's collection, found by identifier; -1 if the group
    /// holds no such identifier, which would then fail as a grid index.
    /// </summary>
    static int Row(Hashtable table, string group, string id)
    {
        return Array.FindIndex(((ParameterCollection)table[group]).parameters, p => p.definition.identifier == id);
    }

    // Download of a range, index errors, edits (a list with its reset, a text over its limit and
    // one within, the slider and date dialogs), upload after the confirmation, seen on the next
    // download. The heater upload "#HEAT-1|SLEEVETYPE=FUSE2/3_STFC|MODETITLE1=FUSE-AB|HEATTIME=45"
    // is 62 long, so it goes as #HEAT0-1 (the 62-mod-64 rule).
    [Fact]
    public void PagesDownloadEditAndUpload()
    {
        // Plug clears Shown, so the dialog list asserted below starts with this test's first
        // dialog.
        App app = App.Plug("31S");
        TabPageParameter spl = app.Page("SPL"), heat = app.Page("HEAT"), uty = app.Page("UTY");
        DataGridView sg = app.Grid(spl), hg = app.Grid(heat), ug = app.Grid(uty);
        Hashtable t = FsmParam.parametersTable31S;

        // A non-numeric start is rejected with ERROR_NOT_NUMERIC before anything is sent.
        app.Range(spl, "a", "5");
        app.Click(spl, "Download");
        // 0..200 lies outside the allowed records, so the range dialog titled "Selected No : 1 -
        // 100" appears instead of a download.
        app.Range(spl, "0", "200");
        app.Click(spl, "Download");
        app.Range(spl, "3", "5");
        app.Click(spl, "Download");
        // Columns 3 to 5 give three columns; the transfer flag must also be off, because the grid
        // can fill before the transfer ends.
        app.Wait(() => sg.ColumnCount == 3 && !FsmUSBComm.CheckTransfer());
        Assert.Equal("No.3 No.4 No.5", app.On(() => string.Join(" ", sg.Columns.Cast<DataGridViewColumn>().Select(c => c.HeaderText))));
        Assert.Equal("DS-FAST", app.On(() => sg[0, Row(t, "SPL", "MODETITLE1")].Value));

        app.Range(heat, "1", "2");
        app.Click(heat, "Download");
        app.Click(uty, "Download");
        app.Wait(() => hg.ColumnCount == 2 && ug.ColumnCount == 1 && !FsmUSBComm.CheckTransfer());
        // The mouse click drops the sleeve list; Choose then picks the item, and its "Yes" answers
        // the reset question (MESSAGE_RESET_ALL_PARAMETER).
        app.Mouse(hg, 0, Row(t, "HEAT", "SLEEVETYPE"));
        app.Choose(hg, "FUSE2/3_STFC", "Yes");
        Func<object> title = () => app.On(() => hg[0, Row(t, "HEAT", "MODETITLE1")].Value);
        object before = title();
        // "FUSE-ABC" is 8 characters against a limit of 7, so ERROR_STRING_LENGTH(7) is shown and
        // the cell keeps its earlier value, as the next assertion checks.
        app.Type(hg, 0, Row(t, "HEAT", "MODETITLE1"), "FUSE-ABC");
        Assert.Equal(before, title());
        app.Type(hg, 0, Row(t, "HEAT", "MODETITLE1"), "FUSE-AB");
        // Clicking a numeric cell opens the slider dialog titled "Heat time [s]"; the queued "45"
        // is typed into its NumericUpDown and confirmed with its accept button.
        app.Mouse(hg, 0, Row(t, "HEAT", "HEATTIME"), "45");
        // The date dialog takes "2024-01-05" parsed with the invariant culture; the grid later
        // shows it as 2024/01/05.
        app.Mouse(ug, 0, Row(t, "UTY", "MAINTDATE"), "2024-01-05");
        // Order matters: the two range errors, the reset question, the length error, then the
        // slider and date dialog titles.
        Assert.Equal(new[] { FsmText.ERROR_NOT_NUMERIC, "Selected No : 1 - 100", FsmText.MESSAGE_RESET_ALL_PARAMETER, FsmText.ERROR_STRING_LENGTH(7), "Heat time [s]", "Date" }, app.Shown);

        foreach (TabPageParameter page in new[] { heat, uty })
        {
            // "Yes" answers the overwrite confirmation; without it the upload is declined and the
            // later download would show the old values.
            app.Click(page, "Upload", "Yes");
            app.Wait(() => !FsmUSBComm.CheckTransfer());
            app.Click(page, "Download");
        }
        app.Wait(() => hg.ColumnCount == 2 && ug.ColumnCount == 1 && !FsmUSBComm.CheckTransfer());
        // The re-downloaded values prove the splicer kept every edit, including the 7-character
        // title accepted after the rejected one.
        Assert.Equal("FUSE2/3_STFC FUSE-AB 45 2024/01/05", app.On(() => string.Join(" ", new[] { "SLEEVETYPE", "MODETITLE1", "HEATTIME" }.Select(id => hg[0, Row(t, "HEAT", id)].Value)) + " " + ug[0, Row(t, "UTY", "MAINTDATE")].Value));
    }

    // Save, Load and Excel of one page (the others empty): Save All writes only it, with its range.
    // Upload to a splicer of another model is refused, from the page and from Upload All.
    [Fact]
    public void PageSaveLoadExcelAndOtherModel()
    {
        App app = App.Plug("31S");
        TabPageParameter spl = app.Page("SPL");
        DataGridView sg = app.Grid(spl);
        // The page's parent is the tab control, whose parent holds the All buttons.
        Control all = app.On(() => spl.Parent.Parent);
        string f18 = Path.Combine(App.Dir, "spl.f18"), xls = Path.Combine(App.Dir, "spl.xls");
        // With the heater and utility grids empty, Save All has only the splice page to write.
        app.On(() => { app.Page("HEAT").ClearGrid(); app.Page("UTY").ClearGrid(); });
        app.Range(spl, "3", "5");
        app.Click(spl, "Download");
        app.Wait(() => sg.ColumnCount == 3 && !FsmUSBComm.CheckTransfer());
        string[][] cells = app.Cells(sg);

        app.Click(all, FsmText.BUTTON_SAVE_ALL, f18);
        app.Wait(() => app.Shown.Contains(FsmText.MESSAGE_SUCCESS));
        app.On(() => spl.ClearGrid());
        app.Click(all, FsmText.BUTTON_OPEN_ALL, f18);
        // Two successes: one from the save, one from the open.
        app.Wait(() => app.Shown.Count(m => m == FsmText.MESSAGE_SUCCESS) == 2);
        Assert.Equal(cells, app.Cells(sg));
        // The first column header is still No.3, so the file kept the range and not just the
        // values.
        Assert.Equal("No.3", app.On(() => sg.Columns[0].HeaderText));

        app.Click(all, FsmText.BUTTON_EXCEL, xls);
        using (FileStream s = File.OpenRead(xls))
        {
            var book = new HSSFWorkbook(s);
            Assert.Equal(1, book.NumberOfSheets);
            var sheet = book.GetSheet(FsmText.TAB_CAPTION_SPLICE_MODE);
            // Sheet row 0 holds headers, so grid row i is sheet row i+1; only the row header and
            // the first value column are compared.
            Assert.Equal(cells.Select(r => r[0] + r[1]), cells.Select((r, i) => sheet.GetRow(i + 1).GetCell(0) + "" + sheet.GetRow(i + 1).GetCell(1)));
        }

        // The grids still hold the 31S download while a 41R splicer is now attached.
        app = App.Plug("41R");
        app.Click(spl, "Upload");
        app.Click(all, FsmText.BUTTON_UPLOAD_ALL);
        // Plug cleared Shown, so exactly two refusals: one from the page's Upload, one from Upload
        // All.
        Assert.Equal(new[] { FsmText.ERROR_DIFFERENT_MODEL, FsmText.ERROR_DIFFERENT_MODEL }, app.Shown);
    }

    // Download All (pages, then the configuration blocks), Save All, Save Excel with a sheet a
    // page, Load All of the file into a fresh start, Upload All, seen on the next Download All.
    [Fact]
    public void AllPages()
    {
        App app = App.Plug("31S");
        TabPageParameter[] pages = { app.Page("SPL"), app.Page("HEAT"), app.Page("UTY") };
        DataGridView[] grids = pages.Select(app.Grid).ToArray();
        Control all = app.On(() => pages[0].Parent.Parent);
        string f18 = Path.Combine(App.Dir, "all.f18"), xls = Path.Combine(App.Dir, "all.xls");
        // Ready means the configuration blocks are loaded, the button is re-enabled, and all three
        // grids are full: 100 splice, 30 heater and 1 utility record.
        Func<bool> done = () => FsmParam.ConfigCheck() && app.Button(all, FsmText.BUTTON_DOWNLOAD_ALL).Enabled && grids[0].ColumnCount == 100 && grids[1].ColumnCount == 30 && grids[2].ColumnCount == 1;
        app.Click(all, FsmText.BUTTON_DOWNLOAD_ALL);
        app.Wait(done);
        // An edit made before saving, so the final download can only match the saved cells if the
        // upload really sent it.
        app.On(() => grids[0][0, Row(FsmParam.parametersTable31S, "SPL", "ARCPOWER")].Value = "150");
        string[][][] cells = grids.Select(app.Cells).ToArray();
        // The configuration bytes are kept to compare with what Open All restores.
        byte[] config = FsmParam.SecretBytBuf.Concat(FsmParam.FluidBytBuf).ToArray();

        app.Click(all, FsmText.BUTTON_SAVE_ALL, f18);
        app.Wait(() => app.Shown.Contains(FsmText.MESSAGE_SUCCESS));
        app.Click(all, FsmText.BUTTON_EXCEL, xls);
        using (FileStream s = File.OpenRead(xls))
        {
            var book = new HSSFWorkbook(s);
            Assert.Equal(new[] { FsmText.TAB_CAPTION_SPLICE_MODE, FsmText.TAB_CAPTION_HEAT_MODE, FsmText.TAB_CAPTION_UTILITY }, Enumerable.Range(0, book.NumberOfSheets).Select(book.GetSheetName));
        }

        app = App.Plug("31S");
        // Emptying the grids and configuration means anything seen after Open All came from the
        // file.
        app.On(() => { foreach (TabPageParameter p in pages) { p.ClearGrid(); } FsmParam.ResetConfig(); });
        app.Click(all, FsmText.BUTTON_OPEN_ALL, f18);
        app.Wait(() => app.Shown.Contains(FsmText.MESSAGE_SUCCESS));
        Assert.Equal(cells, grids.Select(app.Cells));
        Assert.Equal(config, FsmParam.SecretBytBuf.Concat(FsmParam.FluidBytBuf));

        app.Click(all, FsmText.BUTTON_UPLOAD_ALL, "Yes");
        app.Wait(() => !FsmUSBComm.CheckTransfer() && app.Button(all, FsmText.BUTTON_DOWNLOAD_ALL).Enabled);
        app.On(() => { foreach (TabPageParameter p in pages) { p.ClearGrid(); } });
        app.Click(all, FsmText.BUTTON_DOWNLOAD_ALL);
        app.Wait(done);
        // The ARCPOWER of 150 reappears only if Upload All wrote it to the new splicer.
        Assert.Equal(cells, grids.Select(app.Cells));
    }

    // Upload All stops at a page whose upload is refused (its range reaches before the downloaded
    // records): the heater page after it is not sent. After an uploaded page it goes on.
    [Fact]
    public void UploadAllStopsAtARefusedPageAndGoesOnAfterAnUploadedOne()
    {
        App app = App.Plug("31S");
        TabPageParameter spl = app.Page("SPL"), heat = app.Page("HEAT");
        DataGridView sg = app.Grid(spl), hg = app.Grid(heat);
        Control all = app.On(() => spl.Parent.Parent);
        app.On(() => app.Page("UTY").ClearGrid());
        app.Range(spl, "3", "5");
        app.Click(spl, "Download");
        app.Range(heat, "1", "1");
        app.Click(heat, "Download");
        app.Wait(() => sg.ColumnCount == 3 && hg.ColumnCount == 1 && !FsmUSBComm.CheckTransfer());
        // Only the grid changes here; heater record 1 on the splicer keeps its seed value of 35.
        app.On(() => hg[0, Row(FsmParam.parametersTable31S, "HEAT", "HEATTIME")].Value = "45");
        // The panel now says 1..5 while the grid holds No.3-5, so the splice upload is refused.
        app.Range(spl, "1", "5");
        app.Click(all, FsmText.BUTTON_UPLOAD_ALL, "Yes");
        app.Wait(() => !FsmUSBComm.CheckTransfer() && app.Button(all, FsmText.BUTTON_DOWNLOAD_ALL).Enabled);
        // The confirmation, then the range error; the heater page is not uploaded.
        Assert.Equal(new[] { FsmText.MESSAGE_OVERWRITE_SPLICER_SETTINGS, FsmText.ERROR_INDEX_RANGE_ERROR }, app.Shown);
        // Reads the heater time straight from the splicer to prove the heater page was not sent.
        Assert.Equal("%HEAT-1|HEATTIME=35", app.On(() => FsmUSBComm.SendTextAndReceiveText("%HEAT-1|HEATTIME")));

        // Restoring 3..5 lets the splice page upload, and Upload All then carries on to the heater
        // page.
        app.Range(spl, "3", "5");
        app.Click(all, FsmText.BUTTON_UPLOAD_ALL, "Yes");
        app.Wait(() => !FsmUSBComm.CheckTransfer() && app.Button(all, FsmText.BUTTON_DOWNLOAD_ALL).Enabled);
        Assert.Equal("%HEAT-1|HEATTIME=45", app.On(() => FsmUSBComm.SendTextAndReceiveText("%HEAT-1|HEATTIME")));
    }

    // Load All of files written elsewhere: a utility page saved with its index panel off (its
    // record named "Value", SN=EN=0) loads; a cut configuration block is an unreadable file.
    [Fact]
    public void LoadAllOfAPageWithoutIndexAndOfACutConfiguration()
    {
        App app = App.Plug("31S");
        DataGridView ug = app.Grid(app.Page("UTY"));
        Control all = app.On(() => app.Page("UTY").Parent.Parent);
        // Writes an .f18 file by hand: an Information section with model, firmware and serial,
        // followed by the given sections, all gzip-compressed.
        Func<string, string, string> write = (name, sections) =>
        {
            string f18 = Path.Combine(App.Dir, name + ".f18");
            byte[] text = Encoding.ASCII.GetBytes("\0InformationModel=31S|FirmVer=01.000|Serial=31S00012345|UtilVer=0.0.0.0|Locale=WORLD\0Information" + sections);
            using (GZipStream zip = new GZipStream(File.Create(f18), CompressionMode.Compress)) { zip.Write(text, 0, text.Length); }
            return f18;
        };
        // SN=0 and EN=0 with a record named "Value" stand for a page saved without its index
        // panel.
        app.Click(all, FsmText.BUTTON_OPEN_ALL, write("noindex", "\0UTY\0InfoModel=31S|HeaterType=NONE|SN=0|EN=0\0Info\0ValueValue\0=|OPENINGTITLE1=HELLO|OPENINGTITLE2=|SPLICEMEMORYCOMMENT=|PASSWORD=0000|LANGUAGE=ENGLISH|POWERSAVE=10|MAINTDATE=20240101\0Value\0UTY"));
        app.Wait(() => app.Shown.Contains(FsmText.MESSAGE_SUCCESS));
        Assert.Equal("HELLO", app.On(() => ug[0, Row(FsmParam.parametersTable31S, "UTY", "OPENINGTITLE1")].Value));
        // The Secret and Fluid blocks are shorter than a full configuration, so loading them fails
        // with ERROR_FILE_OPEN.
        app.Click(all, FsmText.BUTTON_OPEN_ALL, write("cut", "\0Secret\0Info\0Info\0Value0A0B\0Value\0Secret\0Fluid\0Info\0Info\0Value0C\0Value\0Fluid"));
        // Waiting for Open All to be re-enabled ensures the failed load has finished before the
        // next test.
        app.Wait(() => app.Shown.Contains(FsmText.ERROR_FILE_OPEN) && app.Button(all, FsmText.BUTTON_OPEN_ALL).Enabled);
    }

    // 41R: the fiber count joins FIBERTYPE on download (not for BLANK) and leaves it, all digits,
    // on upload.
    [Fact]
    public void FiberCountOf41R()
    {
        App app = App.Plug("41R");
        TabPageParameter spl = app.Page("SPL");
        DataGridView sg = app.Grid(spl);
        // The 41R table is used, because its rows can differ from those of the 31S.
        int row = Row(FsmParam.parametersTable41R, "SPL", "FIBERTYPE");
        Func<string> types = () => app.On(() => string.Join(" ", Enumerable.Range(0, 3).Select(c => sg[c, row].Value)));
        app.Range(spl, "1", "3");
        // The second pass downloads what the first upload sent, so it shows the same text only if
        // the upload took the count off FIBERTYPE.
        for (int i = 0; i < 2; i++)
        {
            app.Click(spl, "Download");
            app.Wait(() => sg.ColumnCount == 3 && !FsmUSBComm.CheckTransfer());
            Assert.Equal("SM12 SM4 BLANK", types());
            app.Click(spl, "Upload", "Yes");
            app.Wait(() => !FsmUSBComm.CheckTransfer());
        }
    }

    // A row's values on a 31S, column by column.
    static string Values(DataGridView g, string group, string id)
    {
        // Joins one row's cells across every column, in column order, separated by spaces.
        return string.Join(" ", Enumerable.Range(0, g.ColumnCount).Select(c => g[c, Row(FsmParam.parametersTable31S, group, id)].Value));
    }

    // A reset of No.1 swaps the list cells of its own column only (Mono's cell indexer inserts):
    // each downloaded row holds one cell a column, and No.2-8 keep their alignment.
    [Fact]
    public void ResetLeavesTheOtherColumns()
    {
        // Extra seed lines: records 2 to 8 get SM with ALIGN=0, then records 3 to 5 are changed to
        // ALIGN=1 alone.
        App app = App.Plug("31S", "SPL-2..8 FIBERTYPE=SM|MODETITLE1=SM-AUTO|ALIGN=0\nSPL-3..5 ALIGN=1\n");
        TabPageParameter spl = app.Page("SPL");
        DataGridView sg = app.Grid(spl);
        app.Range(spl, "1", "8");
        app.Click(spl, "Download");
        app.Wait(() => sg.ColumnCount == 8 && !FsmUSBComm.CheckTransfer());
        // Every row holds exactly eight cells, one for each column; an inserted cell would show up
        // here as nine.
        Assert.All(app.On(() => sg.Rows.Cast<DataGridViewRow>().Select(r => r.Cells.Count).ToArray()), n => Assert.Equal(8, n));
        // Only column 0 (No.1) is changed; "Yes" accepts the reset of its other parameters.
        app.Mouse(sg, 0, Row(FsmParam.parametersTable31S, "SPL", "FIBERTYPE"));
        app.Choose(sg, "MM", "Yes");
        app.Click(spl, "Upload", "Yes");
        app.Wait(() => !FsmUSBComm.CheckTransfer());
        app.Click(spl, "Download");
        app.Wait(() => sg.ColumnCount == 8 && !FsmUSBComm.CheckTransfer());
        // No.1 after its reset shows CORE, No.2 and No.6-8 keep ALIGN=0 (CORE) and No.3-5 keep
        // ALIGN=1 (CLAD).
        Assert.Equal("CORE CORE CLAD CLAD CLAD CORE CORE CORE", app.On(() => Values(sg, "SPL", "ALIGN")));
    }

    /// <summary>
    /// Seed lines that give heater records 3 and 4 their own sleeve types, leaving record 2 as the
    /// seed sets it.
    /// </summary>
    const string Sleeves = "HEAT-3 SLEEVETYPE=40MMR|MODETITLE1=40mm RIBBON\nHEAT-4 SLEEVETYPE=15MMB|MODETITLE1=15mm\n";

    // Heater upload of No.2-4 sends each record's own sleeve type.
    [Fact]
    public void HeaterUploadOfALaterRange()
    {
        App app = App.Plug("31S", Sleeves);
        TabPageParameter heat = app.Page("HEAT");
        DataGridView hg = app.Grid(heat);
        app.Range(heat, "2", "4");
        app.Click(heat, "Download");
        app.Wait(() => hg.ColumnCount == 3 && !FsmUSBComm.CheckTransfer());
        app.Click(heat, "Upload", "Yes");
        app.Wait(() => !FsmUSBComm.CheckTransfer());
        app.Click(heat, "Download");
        app.Wait(() => hg.ColumnCount == 3 && !FsmUSBComm.CheckTransfer());
        // No.2 keeps the seed's 40MMS, while No.3 and No.4 come back with their own types, not
        // with one record's type repeated.
        Assert.Equal("40MMS 40MMR 15MMB", app.On(() => Values(hg, "HEAT", "SLEEVETYPE")));
    }

    // Save All of No.3-4 out of a download of No.1-5 names and holds those two, and loads back.
    [Fact]
    public void SaveAllOfPartOfTheRange()
    {
        App app = App.Plug("31S", Sleeves);
        TabPageParameter heat = app.Page("HEAT");
        DataGridView hg = app.Grid(heat);
        Control all = app.On(() => heat.Parent.Parent);
        string f18 = Path.Combine(App.Dir, "part.f18");
        app.Range(heat, "1", "5");
        app.Click(heat, "Download");
        app.Wait(() => hg.ColumnCount == 5 && !FsmUSBComm.CheckTransfer());
        // The range is narrowed after the download without a new download; Save All takes the
        // range from the panel.
        app.Range(heat, "3", "4");
        app.Click(all, FsmText.BUTTON_SAVE_ALL, f18);
        app.Wait(() => app.Shown.Contains(FsmText.MESSAGE_SUCCESS));
        app.On(() => heat.ClearGrid());
        app.Click(all, FsmText.BUTTON_OPEN_ALL, f18);
        app.Wait(() => app.Shown.Count(m => m == FsmText.MESSAGE_SUCCESS) == 2);
        // After loading, the grid holds only No.3 and No.4, each with its own sleeve type.
        Assert.Equal("No.3 No.4 40MMR 15MMB", app.On(() => string.Join(" ", hg.Columns.Cast<DataGridViewColumn>().Select(c => c.HeaderText)) + " " + Values(hg, "HEAT", "SLEEVETYPE")));
    }

    [Fact]
    public void SetValuesTakesTheIdentifiersOfTheGroup()
    {
        // A collection for model 31S whose replies may start with any of the three group prefixes.
        ParameterCollection c = new ParameterCollection("31S", new[] { "UTY", "%UTY", "#UTY" });
        XmlDocument d = new XmlDocument();
        d.LoadXml("<G><Parameter Index='0' Identifier='A' Type='STR' Name='a'/><Parameter Index='1' Identifier='B' Type='STR' Name='b'/></G>");
        c.ParseXML(d.DocumentElement);
        // The key a sets the first parameter to "x=y", trimmed and split only at its first =; the
        // reply also holds C, which names no parameter, and a bare B without =, and the call
        // returns false.
        Assert.False(c.SetValues("%UTY|a= x=y |C=1|B"));
        // B gets no value because its entry carries no =.
        Assert.Equal(new[] { "x=y", null }, c.parameters.Select(p => p.value));
        // An empty reply returns true and sets every value back to null, clearing the "x=y" set
        // before.
        Assert.True(c.SetValues(""));
        Assert.Equal(new string[] { null, null }, c.parameters.Select(p => p.value));
    }
}
