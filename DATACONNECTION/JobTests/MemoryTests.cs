using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using DATACONNECTION;
using NPOI.HSSF.UserModel;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

// The program as FormMain joins it, run (Application.Run) on a thread of its own in a fresh working
// folder. Plug swaps the splicer at the cable end for a fresh stand-in splicer from a seed. A timer
// on the program's thread answers each modal dialog in turn: a message box by the button named
// (its text, or a dialog's title, is kept in Shown), a file, slider or date dialog by the answer
// typed in and its OK. A Mono message box keeps its text in the field msgbox_text. Lines given
// as extra are added to the seed (a later line changes only the fields it names).
sealed class App
{
    public static readonly string Dir = Path.Combine(Path.GetTempPath(), "dc-i4");
    static App app;
    static int plugs;
    public FormMain Main;
    public readonly List<string> Shown = new List<string>();
    readonly Queue<string> answers = new Queue<string>();
    readonly HashSet<Form> answered = new HashSet<Form>();
    DelUsbAttach normal, first, pcug;
    DelUsbTransfer transfer;

    public static App Plug(string seed, string extra = "")
    {
        if (app == null)
        {
            if (Directory.Exists(Dir)) { Directory.Delete(Dir, true); }
            Directory.CreateDirectory(Path.Combine(Dir, FileIO.PATH));
            File.Copy(Path.Combine(Path.GetDirectoryName(typeof(FsmParam).Assembly.Location), "ParameterDefinition.xml"), Path.Combine(Dir, XMLTag.FILE_NAME));
            app = new App();
            var ready = new ManualResetEvent(false);
            var ui = new Thread(() => app.Run(ready)) { IsBackground = true };
            ui.SetApartmentState(ApartmentState.STA);
            ui.Start();
            ready.WaitOne();
        }
        Directory.SetCurrentDirectory(Dir);
        string copy = Path.Combine(Dir, "seed" + plugs++ + ".txt");
        File.WriteAllText(copy, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seeds", "seed-" + seed + ".txt")) + extra);
        app.On(() =>
        {
            // only this program's handlers (a FormMain built by another test may have added its own)
            FsmUSBComm.AttachUsbOnNormalMode = app.normal; FsmUSBComm.AttachUsbFirst = app.first;
            FsmUSBComm.AttachUsbOnPcugMode = app.pcug; FsmUSBComm.transferUSB = app.transfer;
            Environment.SetEnvironmentVariable("FSM70_SPLICER_SEED", copy);
            FsmUSBComm.UsbServer.InitDriver(app.Main.Handle);
        });
        app.Wait(() => FsmUSBComm.isReady);
        app.On(() => app.Shown.Clear());
        return app;
    }

    void Run(ManualResetEvent ready)
    {
        Directory.SetCurrentDirectory(Dir);
        Main = new FormMain();
        normal = FsmUSBComm.AttachUsbOnNormalMode; first = FsmUSBComm.AttachUsbFirst;
        pcug = FsmUSBComm.AttachUsbOnPcugMode; transfer = FsmUSBComm.transferUSB;
        var timer = new System.Windows.Forms.Timer { Interval = 100 };
        timer.Tick += (s, e) => Answer();
        timer.Start();
        Main.Load += (s, e) => ready.Set();
        Application.Run(Main);
    }

    void Answer()
    {
        foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f.Modal && f.Visible && answered.Add(f)).ToList())
        {
            string a = answers.Count > 0 ? answers.Dequeue() : "OK";
            Shown.Add((string)f.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance)?.GetValue(f) ?? f.Text);
            Button button = All(f).OfType<Button>().FirstOrDefault(b => b.Text == a);
            if (button == null)
            {
                foreach (Control c in All(f))
                {
                    if (c is NumericUpDown) { ((NumericUpDown)c).Value = decimal.Parse(a, CultureInfo.InvariantCulture); }
                    if (c is DateTimePicker) { ((DateTimePicker)c).Value = DateTime.Parse(a, CultureInfo.InvariantCulture); }
                    if (c is ComboBox && ((ComboBox)c).DropDownStyle == ComboBoxStyle.DropDown) { c.Text = a; }
                }
                button = (Button)f.AcceptButton;
            }
            button.PerformClick();
        }
    }

    // Runs on the program's thread (a minute at most: an unanswered dialog fails the test).
    public T On<T>(Func<T> f)
    {
        if (!Main.InvokeRequired) { return f(); }
        IAsyncResult r = Main.BeginInvoke(f);
        Assert.True(r.AsyncWaitHandle.WaitOne(60000));
        return (T)Main.EndInvoke(r);
    }

    public void On(Action a) { On(() => { a(); return 0; }); }

    public void Wait(Func<bool> done)
    {
        for (int i = 0; i < 300 && !On(done); i++) { Thread.Sleep(100); }
        Assert.True(On(done));
        Assert.DoesNotContain(FsmText.ERROR_UNEXPECTED, Shown);
    }

    public static IEnumerable<Control> All(Control c)
    {
        return c.Controls.Cast<Control>().SelectMany(x => new[] { x }.Concat(All(x)));
    }

    public TabPageParameter Page(string id) { return On(() => All(Main).OfType<TabPageParameter>().First(p => p.identifier_ == id)); }
    public DataGridView Grid(Control page) { return On(() => All(page).OfType<DataGridView>().Single()); }

    public Button Button(Control scope, string text) { return On(() => All(scope).OfType<Button>().First(b => b.Text == text)); }

    // Brings the tabs a control is on to the front, as a user does before using it.
    static void Reveal(Control c)
    {
        for (Control p = c; p != null; p = p.Parent) { if (p is TabPage) { ((TabControl)p.Parent).SelectedTab = (TabPage)p; } }
    }

    // Clicks a button by its text and queues the answers to the dialogs it opens.
    public void Click(Control scope, string text, params string[] answer)
    {
        Button b = Button(scope, text);
        Do(b, () => b.PerformClick(), answer);
    }

    void Do(Control c, Action a, string[] answer)
    {
        On(() =>
        {
            foreach (string s in answer) { answers.Enqueue(s); }
            Reveal(c);
            c.Refresh();
            a();
        });
    }

    // A left click on a grid cell (mouse down and up at its centre).
    public void Mouse(DataGridView g, int col, int row, params string[] answer)
    {
        Do(g, () =>
        {
            var r = g.GetCellDisplayRectangle(col, row, false);
            var e = new MouseEventArgs(MouseButtons.Left, 1, r.X + r.Width / 2, r.Y + r.Height / 2, 0);
            foreach (string m in new[] { "OnMouseDown", "OnMouseUp" }) { typeof(Control).GetMethod(m, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(g, new object[] { e }); }
        }, answer);
    }

    // Picks an item of the list that a click on a list cell dropped down.
    public void Choose(DataGridView g, string item, params string[] answer)
    {
        Do(g, () => { var cb = (ComboBox)g.EditingControl; cb.SelectedItem = item; cb.DroppedDown = false; }, answer);
    }

    // Types a text into a cell and ends the edit (Enter).
    public void Type(DataGridView g, int col, int row, string text, params string[] answer)
    {
        Do(g, () => { g.CurrentCell = g[col, row]; g.BeginEdit(true); g.EditingControl.Text = text; g.EndEdit(); }, answer);
    }

    public void Range(TabPageParameter page, string start, string end)
    {
        On(() => { TextBox[] t = All(page).OfType<IndexPanel>().Single().Controls.OfType<TextBox>().ToArray(); t[0].Text = start; t[1].Text = end; });
    }

    // The grid's cells, row by row (row header first).
    public string[][] Cells(DataGridView g)
    {
        return On(() => g.Rows.Cast<DataGridViewRow>().Select(r => new[] { r.HeaderCell.Value + "" }.Concat(r.Cells.Cast<DataGridViewCell>().Select(c => c.Value + "")).ToArray()).ToArray());
    }
}

public class MemoryTests
{
    // 41R: three ribbon records of 8, 2 and 6 fibers, the first row of each numbered.
    [Theory]
    [InlineData("31S", 3)]
    [InlineData("41R", 16)]
    public void DownloadSaveLoadAndExcel(string seed, int rows)
    {
        App app = App.Plug(seed);
        TabPageParameter page = app.Page("MEM");
        DataGridView grid = app.Grid(page);
        string f18 = Path.Combine(App.Dir, "mem" + seed + ".f18"), xls = Path.Combine(App.Dir, "mem" + seed + ".xls");

        app.Click(page, FsmText.BUTTON_DOWNLOAD_ALL_MEMORY);
        app.Wait(() => grid.RowCount == rows && !FsmUSBComm.CheckTransfer());
        string[][] cells = app.Cells(grid);
        Assert.Equal("No.1", cells[0][0]);

        app.Click(page, "Save", f18);
        app.Wait(() => File.Exists(f18) && !FsmUSBComm.CheckTransfer());
        app.On(() => page.ClearGrid());
        app.Click(page, "Load", f18);
        app.Wait(() => grid.RowCount == rows && !FsmUSBComm.CheckTransfer());
        Assert.Equal(cells, app.Cells(grid));

        app.Click(page, FsmText.BUTTON_EXCEL, xls);
        app.Wait(() => File.Exists(xls) && !FsmUSBComm.CheckTransfer());
        using (FileStream s = File.OpenRead(xls))
        {
            var sheet = new HSSFWorkbook(s).GetSheetAt(0);
            Assert.Equal(cells, cells.Select((r, i) => r.Select((c, j) => sheet.GetRow(i + 1).GetCell(j)?.ToString() ?? "").ToArray()).ToArray());
        }
    }

    [Fact]
    public void NoMemoryIsReported()
    {
        App app = App.Plug("nomem");
        app.Click(app.Page("MEM"), FsmText.BUTTON_DOWNLOAD_ALL_MEMORY);
        Assert.Equal(new[] { FsmText.MESSAGE_MEMORY_NONE }, app.Shown);
    }
}
