/*
 * Hosts the splice, heat and utility parameter tabs, a config tab that is added on demand, and a
 * row of buttons that act on all of them at once, both for a USB-attached device and for settings
 * files. Download-all and upload-all step through the tabs one at a time. Each tab's completion
 * event calls back into this form, and the shared count field picks the next stage. Save, load and
 * the config fetch run on BackgroundWorkers whose completion handlers finish the work on the UI
 * thread. Files hold gzip-compressed ASCII text in which each section sits between a pair of
 * "\0"+name markers.
 */
namespace DATACONNECTION
{
    using System;
    using System.Collections;
    using System.IO;
    using System.ComponentModel;
    using System.Drawing;
    using System.Runtime.InteropServices;
    using System.Text;
    using System.Windows.Forms;
    using C1.Win.C1FlexGrid;

    public class TabFormParameter : Form, ITabPanel, IProgressBar
    {
        /// <summary>
        /// File filter for the combined settings file. The same pattern goes to both the save and
        /// the open dialogs, so Load All lists the files that Save All writes.
        /// </summary>
        public const string EXTENTION_FOR_ALL = "*.f18";
        /// <summary>
        /// Device model text that InfoCheck accepts even when the checked string names a different
        /// model.
        /// </summary>
        public const string MODEL_NAME_UNKNOWN = "UNKNOWN";
        private IContainer components = null;
        private TabControl TabWindow;
        private TabPageParameter FrmSpliceMode;
        private TabPageParameter FrmHeaterMode;
        private TabPageParameter FrmUtility;
        private TabpageConfig FrmConfig;
        private Panel panelMain;
        private BackgroundWorker BackgroundSave;
        private BackgroundWorker BackgroundLoad;
        private BackgroundWorker BackgroundConfigDown;
        private StatusStrip statusStrip1;
        internal ToolStripProgressBar toolStripProgressBar1;
        internal ToolStripStatusLabel toolStripStatusLabel1;
        private string Firmver_;
        private string Model_;
        private string Serial_;
        private string Locale_;
        private string UtilVer_;
        private Panel panelDownloadUpload;
        /// <summary>
        /// Set false at the start of BackgroundSave_DoWork and true only after its last step. The
        /// completion handler uses it to tell a worker that stopped early from one that built the
        /// whole file.
        /// </summary>
        private bool isCompleted;
        /// <summary>
        /// File name, without its directory, of the last loaded settings file. It is static, so
        /// every instance shares it. Null means no file is loaded, and save and Excel export then
        /// build a name from model, serial and date instead.
        /// </summary>
        public static string loadFileName_;
        /// <summary>
        /// Bottom-row buttons in left-to-right order. panelDownloadUpload_Resize lays them out by
        /// index, and ButtonEnableOfParent switches them together.
        /// </summary>
        private Button[] buttons_;
        internal Button btnLoadAll;
        internal Button btnUploadAll;
        internal Button btnSaveAll;
        private TabPage tabPage_;
        internal Button btnDownloadAll;
        /// <summary>
        /// Stage index of the running download-all or upload-all chain. frm_DownloadCompleated and
        /// frm_UploadCompleated read it and advance it each time a tab reports back.
        /// </summary>
        private int count;
        internal Button btnConfig;
        /// <summary>
        /// Path picked in the save, Excel or load click handler. The save and load workers and the
        /// save completion handler read it later, so it must stay unchanged until they finish.
        /// </summary>
        private string saveloadFileName;
        internal Button btnExcelAll;

        public string Locale
        {
            get
            {
                return this.Locale_;
            }
        }

        /// <summary>
        /// These setters, the config download and the file load all write the same identity fields.
        /// Whichever runs last decides what gets saved and what Upload All compares against.
        /// </summary>
        public void SetLocale(string locale)
        {
            this.Locale_ = locale;
        }

        public void SetModel(string model)
        {
            this.Model_ = model;
        }

        public void SetSerial(string serial)
        {
            this.Serial_ = serial;
        }

        public void SetFirmver(string firmver)
        {
            this.Firmver_ = firmver;
        }

        /// <summary>
        /// Tabs registered through CreateLinkForFormParameters and CreateLinkForFormConfig.
        /// ButtonEnableOfParent scans this list for parameter tabs that hold data.
        /// </summary>
        private ArrayList _MyChildren = new ArrayList();

        public TabFormParameter()
        {
            // Must run first, because it creates panelMain, the buttons and the status strip that
            // the rest of the constructor configures.
            this.InitializeComponent();
            this.Text = FsmText.TAB_CAPTION_SETTING;
            // InitializeComponent also hooks TabFormParameterSetting_Load, so both handlers run on
            // Load and each one lays out the panels.
            this.Load += TabFormParameter_Load;

            //Create TabPages
            this.TabWindow = new TabControl();
            // Fixed size mode makes the ItemSize set in panelMain_Resize apply to every tab
            // header.
            this.TabWindow.SizeMode = TabSizeMode.Fixed;
            this.TabWindow.SelectedIndexChanged += TabWindow_SelectedIndexChanged;
            this.panelMain.Controls.Add(this.TabWindow);

            //Create Download,Upload Every Page Button
            btnDownloadAll.Text = FsmText.BUTTON_DOWNLOAD_ALL;
            btnUploadAll.Text = FsmText.BUTTON_UPLOAD_ALL;
            btnSaveAll.Text = FsmText.BUTTON_SAVE_ALL;
            btnLoadAll.Text = FsmText.BUTTON_OPEN_ALL;
            btnExcelAll.Text = FsmText.BUTTON_EXCEL;

            // Index order sets the on-screen order: panelDownloadUpload_Resize puts index 0
            // leftmost and index 4 rightmost.
            this.buttons_ = new Button[5];
            this.buttons_[0] = btnUploadAll;
            this.buttons_[1] = btnDownloadAll;
            this.buttons_[2] = btnLoadAll;
            this.buttons_[3] = btnSaveAll;
            this.buttons_[4] = btnExcelAll;
            
            foreach (Button b in this.buttons_)
            {
                b.Font = FsmText.FONT_BUTTON_DEFAULT;
            }

            // These two handlers override the positions set in InitializeComponent whenever the
            // panels resize.
            this.panelMain.Resize += panelMain_Resize;
            this.panelDownloadUpload.Resize += panelDownloadUpload_Resize;

            //Create Events
            btnDownloadAll.Click += this.buttonDownloadAll_Click;
            btnUploadAll.Click += this.buttonUploadAll_Click;
            btnSaveAll.Click += this.buttonSave_Click;
            btnLoadAll.Click += this.buttonLoad_Click;
            btnExcelAll.Click += btnExcelAll_Click;
            btnConfig.Click += btnConfig_Click;
            // A device attach clears the loaded file name and re-evaluates which buttons may be
            // enabled.
            FsmUSBComm.AttachUsbOnNormalMode += AttachOnNormalMode;

            //Create TabPage
            this.FrmSpliceMode = new TabPageParameter(FsmText.TAB_CAPTION_SPLICE_MODE, "SPL", this);
            this.FrmSpliceMode.enableParentButtons += new DelEnableButtons(this.ButtonEnableOfParent);
            this.AddTabPage(this.FrmSpliceMode);

            this.FrmHeaterMode = new TabPageParameter(FsmText.TAB_CAPTION_HEAT_MODE, "HEAT", this);
            this.FrmHeaterMode.enableParentButtons += new DelEnableButtons(this.ButtonEnableOfParent);
            this.AddTabPage(this.FrmHeaterMode);

            this.FrmUtility = new TabPageParameter(FsmText.TAB_CAPTION_UTILITY, "UTY", this);
			this.FrmUtility.enableParentButtons += new DelEnableButtons(this.ButtonEnableOfParent);
            this.AddTabPage(this.FrmUtility);

            // The config tab is built now but only joins TabWindow and _MyChildren when
            // ShowConfigTab runs on FormMain.ShowSecret.
            this.FrmConfig = new TabpageConfig(this);

            FormMain.ShowSecret += this.ShowConfigTab;
            //Background download/upload
            this.BackgroundSave = new System.ComponentModel.BackgroundWorker();
            // All three workers share Background_ProgressChanged, and each has its own DoWork and
            // completion handler.
            this.BackgroundSave.DoWork += new System.ComponentModel.DoWorkEventHandler(this.BackgroundSave_DoWork);
            this.BackgroundSave.ProgressChanged += new System.ComponentModel.ProgressChangedEventHandler(this.Background_ProgressChanged);
            this.BackgroundSave.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(this.BackgroundSave_RunWorkerCompleted);

            this.BackgroundLoad = new System.ComponentModel.BackgroundWorker();
            this.BackgroundLoad.DoWork += new System.ComponentModel.DoWorkEventHandler(this.BackgroundLoad_DoWork);
            this.BackgroundLoad.ProgressChanged += new System.ComponentModel.ProgressChangedEventHandler(this.Background_ProgressChanged);
            this.BackgroundLoad.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(this.BackgroundLoad_RunWorkerCompleted);

            this.BackgroundConfigDown = new System.ComponentModel.BackgroundWorker();
            this.BackgroundConfigDown.DoWork += new System.ComponentModel.DoWorkEventHandler(this.BackgroundConfigDown_DoWork);
            this.BackgroundConfigDown.ProgressChanged += new System.ComponentModel.ProgressChangedEventHandler(this.Background_ProgressChanged);
            this.BackgroundConfigDown.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(this.BackgroundConfigDown_RunWorkerCompleted);

            //progress
            this.toolStripProgressBar1.Minimum = 0;
            // This is only the starting range; ProgressBarStart may replace it for a given
            // operation.
            this.toolStripProgressBar1.Maximum = 100;

            // The form starts with no loaded file, so the first save proposes a generated name.
            loadFileName_ = null;
        }

        /// <summary>
        /// Laying out again on a tab change keeps the tab area and the button row sized to the
        /// panel.
        /// </summary>
        void TabWindow_SelectedIndexChanged(object sender, EventArgs e)
        {
            panelMain_Resize(null, null);
        }

        void TabFormParameter_Load(object sender, EventArgs e)
        {
            panelMain_Resize(null, null);
        }

        /// <summary>
        /// Linking before adding means the tab's completion events are hooked, and it counts in
        /// _MyChildren, as soon as it is shown.
        /// </summary>
        private void AddTabPage(TabPageParameter tabPage)
        {
            CreateLinkForFormParameters(tabPage);
            TabWindow.TabPages.Add(tabPage);
        }

        private void AddConfigTabPage(TabpageConfig configTab)
        {
            CreateLinkForFormConfig(configTab, FsmText.TAB_CAPTION_CONFIG_CODE);
            TabWindow.TabPages.Add(configTab);
        }

        /// <summary>
        /// Appends the config tab after the three parameter tabs, then lays out again so its header
        /// gets the fixed item size.
        /// </summary>
        public void ShowConfigTab()
        {
            AddConfigTabPage(FrmConfig);
            panelMain_Resize(null, null);
        }

        /// <summary>
        /// Worked numbers for the designer size 814x444: TabWindow goes to (0,28) at 814x344, so
        /// its bottom is at 372. The button row then goes to (-4,378) at 814x36, just under the
        /// tabs.
        /// </summary>
        void panelMain_Resize(object sender, EventArgs e)
        {
            this.TabWindow.Location = new Point(0, 28);
            this.TabWindow.Size = this.panelMain.Size + new Size(0, -100);
            this.panelDownloadUpload.Visible = true;
            this.panelDownloadUpload.Location = new System.Drawing.Point(TabWindow.Left - 4, TabWindow.Bottom + 6);
            this.panelDownloadUpload.Size = new System.Drawing.Size(TabWindow.Width, 36);
            this.TabWindow.ItemSize = new System.Drawing.Size(200, 28);
        }

        /// <summary>
        /// Every button is 180 wide and 2 less than the row in height, right-aligned at a pitch of
        /// 184. With five buttons, the x of button i is Right minus 184 times (5 - i). The Excel
        /// button (i=4) sits at Right-184 and the upload button (i=0) at Right-920.
        /// </summary>
        void panelDownloadUpload_Resize(object sender, EventArgs e)
        {
            Size size = new System.Drawing.Size(180, this.panelDownloadUpload.Height);
            for (int i = 0; i < this.buttons_.Length; i++)
            {
                this.buttons_[i].Size = size + new System.Drawing.Size(0, -2);
                this.buttons_[i].Location = new System.Drawing.Point(this.panelDownloadUpload.Right - (size.Width + 4) * (this.buttons_.Length - i), 1);
            }
        }

        void btnConfig_Click(object sender, System.EventArgs e)
        {
            // Only a Tag of exactly "Configuration" starts the config download. The save path
            // sets it back, so the clicks take turns.
            if ((String)this.btnConfig.Tag == "Configuration")
            {
                this.btnConfig.Text = "Save";
                this.btnConfig.Tag = "Save";
                // Runs the same config fetch that ends a download-all chain. Its completion
                // handler ends the transfer and restores the buttons.
                BackgroundConfigDown.RunWorkerAsync();
            }
            else
            {
                this.btnConfig.Text = "Configuration";
                this.btnConfig.Tag = "Configuration";
                buttonSave_Click(null, null);
            }
        }

        #region "Public Param override"
        public bool IsShown { get; set; }
        public Panel mainPanel { get { return panelMain; } }
        public TabPage tabPage { set { tabPage_ = value; } }
        public Control[] MyChildren
        {
            get
            {
                // ArrayList.ToArray with a Type builds an array of that element type, so the cast
                // to Control[] succeeds. Each call returns a new array.
                return (Control[])_MyChildren.ToArray(typeof(System.Windows.Forms.Control));
            }
        }

        /// <summary>
        /// Minimum and maximum are set before Value so the start value lies inside the new range; a
        /// ProgressBar throws on a value outside it.
        /// </summary>
        public void ProgressBarStart(int startValue, int endValue, String state)
        {
            toolStripProgressBar1.Minimum = startValue;
            toolStripProgressBar1.Maximum = endValue;
            toolStripProgressBar1.Enabled = true;
            toolStripProgressBar1.Value = startValue;
            toolStripStatusLabel1.Text = state;
        }

        /// <summary>
        /// The setter calls Refresh at once so the bar repaints even while the UI thread is busy in
        /// a long call.
        /// </summary>
        public int ProgressBarValue
        {
            get
            {
                return this.toolStripProgressBar1.Value;
            }
            set
            {
                this.toolStripProgressBar1.Value = value;
                this.Refresh();
            }
        }

        public void ProgressBarUpdate(int value)
        {
            toolStripProgressBar1.Value = value;
            this.Refresh();
        }

        /// <summary>
        /// Disables and zeroes the bar and shows the completion text. Any exception from these
        /// steps is caught and dropped.
        /// </summary>
        public void ProgressBarEnd()
        {
            try
            {
                toolStripProgressBar1.Enabled = false;
                toolStripProgressBar1.Value = 0;
                toolStripStatusLabel1.Text = " " + FsmText.STATUS_COMPLETE;
            }
            catch { }
        }

        /// <summary>
        /// Passes one switch on to the three parameter tabs, the config tab and this form's own
        /// buttons. Every chain stage and completion handler goes through here.
        /// </summary>
        public void ButtonEnable(bool sw)
        {
            if (sw)
            {
                this.FrmSpliceMode.enableButtonsFromParent();
                this.FrmHeaterMode.enableButtonsFromParent();
                this.FrmUtility.enableButtonsFromParent();
            }
            else
            {
                this.FrmSpliceMode.disableButtonsFromParent();
                this.FrmHeaterMode.disableButtonsFromParent();
                this.FrmUtility.disableButtonsFromParent();
            }
            FrmConfig.ButtonEnable(sw);
            ButtonEnableOfParent(sw);
        }

        /// <summary>
        /// All buttons get sw first; when enabling, two rules then switch some off again. Example:
        /// a device is attached but no tab has DataCompleted, which leaves only Download All and
        /// Load All on. With no device but data present, Load, Save and Excel stay on.
        /// </summary>
        public void ButtonEnableOfParent(bool sw)
        {
            foreach (Button b in this.buttons_)
            {
                b.Enabled = sw;
            }
            if (sw)
            {
                bool anyDataCompleted = false;
                foreach (Control control in this._MyChildren)
                {
                    // The match is on the exact type, so neither the config tab nor any subclass
                    // of TabPageParameter is counted.
                    if (control.GetType() == typeof(TabPageParameter))
                    {
                        anyDataCompleted |= ((TabPageParameter)control).DataCompleted;
                    }
                }
                if (!anyDataCompleted)
                {
                    this.btnSaveAll.Enabled = false;
                    this.btnExcelAll.Enabled = false;
                    this.btnUploadAll.Enabled = false;
                }
                if (!FsmUSBComm.isAttached)
                {
                    this.btnDownloadAll.Enabled = false;
                    this.btnUploadAll.Enabled = false;
                }
            }
        }

        /// <summary>
        /// A true argument drops the loaded file name so the next save proposes a name from the new
        /// device. The buttons are recomputed either way.
        /// </summary>
        public void AttachOnNormalMode(bool sw)
        {
            if (sw)
            {
                loadFileName_ = null;
            }
            ButtonEnableOfParent(true);
        }

        #endregion

        /// <summary>
        /// Param Thread to Form Link
        /// </summary>
        /// <param name="tabPage"></param>
        private void CreateLinkForFormParameters(TabPageParameter tabPage)
        {
            // These events drive the download and upload chains: each tab raises them when its own
            // transfer ends, and the bool argument is handled as a failure flag.
            tabPage.DownloadCompleated += new TabPageParameter.CompleatedThread(this.frm_DownloadCompleated);
            tabPage.UploadCompleated += new TabPageParameter.CompleatedThread(this.frm_UploadCompleated);
            // Registering the tab here is what lets ButtonEnableOfParent see its DataCompleted.
            this._MyChildren.Add(tabPage);
        }
        /// <summary>
        /// Config Thread to Form Link
        /// </summary>
        /// <param name="tabPage"></param>
        private void CreateLinkForFormConfig(TabpageConfig tabPage, string title)
        {
            tabPage.Text = title;
            this._MyChildren.Add(tabPage);
        }

        /// <summary>
        /// Form Load pEvent
        /// </summary>
        private void TabFormParameterSetting_Load(object sender, EventArgs e)
        {
            panelMain_Resize(null, null);
            // If a device is already attached when the form loads, it is handled as a fresh
            // attach.
            if (FsmUSBComm.isAttached)
            {
                AttachOnNormalMode(true);
            }
        }

        /// <summary>
        /// Background ProgressChanged Event
        /// </summary>
        private void Background_ProgressChanged(object sender, System.ComponentModel.ProgressChangedEventArgs e)
        {
            // Runs on the UI thread for all three workers. Values must stay within the bar's
            // current Minimum to Maximum range.
            this.toolStripProgressBar1.Value = e.ProgressPercentage;
        }

        private void buttonDownloadAll_Click(object sender, EventArgs e)
        {
            // Download is refused unless FsmParam.Is31S returns true. Nothing has been started at
            // that point, so returning leaves no state to undo.
            if (!FsmParam.Is31S())
            {
                FsmText.ShowErrorMessage(FsmText.ERROR_DIFFERENT_MODEL, "Data Connection");
                return;
            }
            FsmUSBComm.StartTransfer();

            //download process
            ButtonEnable(false);
            count = 0;
            // Stage 0 is started by calling the completion handler directly with no failure.
            this.frm_DownloadCompleated(false);
        }

        /// <summary>
        /// Trace: the click calls this with count 0, which starts the splice tab and makes count 1.
        /// The splice tab's event starts the heater tab (count 2), then the utility tab (count 3),
        /// then the config worker (count 4). A call with count 4 or more matches no case; it only
        /// disables the buttons and bumps count. On failure the chain stops, count returns to 0 and
        /// the transfer ends here. On success the config worker's completion handler ends it.
        /// </summary>
        private void frm_DownloadCompleated(bool failed)
        {
            if (failed)
            {
                count = 0;
                FsmUSBComm.EndTransfer();
                ButtonEnable(true);
                ProgressBarEnd();
                return;
            }
            // The buttons are disabled before every stage, so the row stays locked for the whole
            // chain.
            ButtonEnable(false);
            switch (count)
            {
                case 0:
                    FrmSpliceMode.ClickDownload(true);
                    break;
                case 1:
                    FrmHeaterMode.ClickDownload(true);
                    break;
                case 2:
                    FrmUtility.ClickDownload(true);
                    break;
                case 3:
                    BackgroundConfigDown.RunWorkerAsync();
                    break;
            }
            count++;
        }

        private void buttonUploadAll_Click(object sender, EventArgs e)
        {
            // Model_ comes from the last file load, config download or SetModel. Uploading is
            // refused if the attached device reports a different model.
            if (FsmParam.modelName != this.Model_)
            {
                FsmText.ShowErrorMessage(FsmText.ERROR_DIFFERENT_MODEL, "Data Connection");
                return;
            }
            if (!FsmText.ShowQuestionMessage(FsmText.MESSAGE_OVERWRITE_SPLICER_SETTINGS, "Data Connection"))
            {
                return;
            }
            FsmUSBComm.StartTransfer();

            //upload process
            count = 0;
            // Enters stage 0 through frm_UploadCompleated, which also disables the buttons.
            this.frm_UploadCompleated(false);
        }

        /// <summary>
        /// count++ selects the stage and advances it in one step. The upload has no config stage:
        /// after the utility tab reports, case 3 resets count, ends the transfer and re-enables the
        /// buttons. A true argument (a tab's upload failed) goes to case 3 at once.
        /// </summary>
        private void frm_UploadCompleated(bool failed)
        {
            if (failed) { count = 3; }
            ButtonEnable(false);
            switch (count++)
            {
                case 0:
                    FrmSpliceMode.ClickUpload(true);
                    break;
                case 1:
                    FrmHeaterMode.ClickUpload(true);
                    break;
                case 2:
                    FrmUtility.ClickUpload(true);
                    break;
                case 3:
                    count = 0;
                    FsmUSBComm.EndTransfer();
                    ButtonEnable(true);
                    break;
            }
        }

        /// <summary>
        /// Config Download
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void BackgroundConfigDown_DoWork(Object sender, DoWorkEventArgs e)
        {
            // This local count hides the field, so the config fetch does not disturb the
            // download-all stage counter. With step 12 the bar shows 0, 12 and 24 after the three
            // steps, then 100.
            int count = 0;
            int step = 12;
            // Must be true before the ReportProgress call at the end, which throws otherwise.
            BackgroundConfigDown.WorkerReportsProgress = true;
            // DoWork runs off the UI thread, so progress and control updates go through Invoke.
            this.Invoke(new Action<int, int, String>(ProgressBarStart), 0, 100, "[ " + FrmUtility.Text + " ] " + FsmText.STATUS_RECEIVING);

            // A true result from GetInformation is handled as failure. Any non-null e.Result tells
            // the completion handler that the fetch failed; success leaves it null.
            if (FsmParam.GetInformation())
            {
                e.Result = true;
                return;
            }
            // The device identity read here replaces any identity taken from a loaded file, so a
            // later save records this device.
            Model_ = FsmParam.modelName;
            Firmver_ = FsmParam.firmVersion;
            Serial_ = FsmParam.serialNum;
            Locale_ = FsmParam.locale;
            // Config state is reset before the two fetches, and SetBytBuf resets it again if
            // either fetch fails.
            FsmParam.ResetConfig();

            // Each reply must be exactly the expected size. The secret buffer is fetched before
            // the fluid buffer.
            if (!SetBytBuf("?GETCONFIGURATIONSECRET", ref FsmParam.SecretBytBuf, FsmConst.DATA_SIZE_SECRET))
            {
                e.Result = true;
                return;
            }
            this.Invoke(new Action<int>(ProgressBarUpdate), (count++) * step);

            if (!SetBytBuf("?GETCONFIGURATIONFLUID", ref FsmParam.FluidBytBuf, FsmConst.DATA_SIZE_FLUID))
            {
                e.Result = true;
                return;
            }
            this.Invoke(new Action<int>(ProgressBarUpdate), (count++) * step);
            
            // Passes the device's model and serial to the config tab once both buffers are in
            // place.
            FrmConfig.GetOpenDataForSending(FsmParam.modelName, FsmParam.serialNum);

            this.Invoke(new Action<int>(ProgressBarUpdate), (count++) * step);
            
            // Reports 100 so the bar ends full before the completion handler resets it.
            BackgroundConfigDown.ReportProgress(100);
        }
        /// <summary>
        /// Sends cmd with 5000 as the receive timeout argument. It returns false when the reply is
        /// null or its length differs from size, and then resets config state and disables the
        /// config tab's button on the UI thread. On success the ref field gets a new array of size
        /// bytes copied from the reply, so the caller's static buffer is replaced rather than
        /// filled in place.
        /// </summary>
        private bool SetBytBuf(string cmd, ref byte[] buffer, int size)
        {
            bool failed = false;
            byte[] data;
            if ((data = FsmUSBComm.SendTextAndReceiveFlexibleBinary(cmd, 5000)) == null)
            {
                failed = true;
            }
            else
            {
                if (data.Length != size)
                {
                    failed = true;
                }
            }
            if (failed)
            {
                FsmParam.ResetConfig();
                this.Invoke((DelTouchControl)(() => { FrmConfig.btnConfig.Enabled = false; }));
                return false;
            }
            buffer = new byte[size];
            Array.Copy(data, buffer, size);
            return true;
        }


        /// <summary>
        /// Forwards a progress value to the config worker. ReportProgress throws unless
        /// WorkerReportsProgress is set on that worker.
        /// </summary>
        private void DelConfigDownProgressChanged(int i)
        {
            BackgroundConfigDown.ReportProgress(i);
        }
        /// <summary>
        /// Error is tested first because reading Result when Error is set throws, and the || stops
        /// before it. A DoWork that threw, or a non-null Result, shows the not-ready error. Both
        /// paths end the transfer, restore the buttons and reset the bar; only success enables the
        /// config tab's button.
        /// </summary>
        private void BackgroundConfigDown_RunWorkerCompleted(Object sender, RunWorkerCompletedEventArgs e)
        {
            if (e.Error != null || e.Result != null)
            {
                FsmText.ShowErrorMessage(FsmText.ERROR_SPLICER_NOT_READY, "Data Connection");
                FsmUSBComm.EndTransfer();
                ButtonEnable(true);
                ProgressBarEnd();
                return;
            }
            FrmConfig.btnConfig.Enabled = true;  

            FsmUSBComm.EndTransfer();
            ButtonEnable(true);
            ProgressBarEnd();
        }

        /// <summary>
        /// File Save 
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void buttonSave_Click(Object sender, EventArgs e)
        {
            // The default name joins modelNameFPL, the serial, SETTINGS and the date as yyyy_MM_dd
            // with underscores. After a load, the loaded file's name is offered instead.
            DateTime dt = DateTime.Now;

            if (TabFormParameter.loadFileName_ == null)
                saveloadFileName = FileIO.SaveFile(EXTENTION_FOR_ALL, SavedConfiguration.DirectorySetting, FsmParam.modelNameFPL + "_" + Serial_ + "_SETTINGS_" + dt.ToString("yyyy_MM_dd"));
            else 
                saveloadFileName = FileIO.SaveFile(EXTENTION_FOR_ALL, SavedConfiguration.DirectorySetting, loadFileName_);

            if (saveloadFileName == null)
            {
                return;
            }

            // The chosen directory is stored before the overwrite question, so even a cancelled
            // overwrite changes the dialog's next start folder.
            SavedConfiguration.DirectorySetting = Path.GetDirectoryName(saveloadFileName);
            if (File.Exists(saveloadFileName))
            {
                if (FsmText.ShowOverwriteDialog("\"" + saveloadFileName + "\"") == DialogResult.Cancel)
                {
                    return;
                }
            }
            // The file is written later in BackgroundSave_RunWorkerCompleted, which reads the
            // saveloadFileName set above.
            BackgroundSave.RunWorkerAsync();
        }
        /// <summary>
        /// Builds one ASCII string. First comes an Information section of pipe-joined Key=Value
        /// pairs between two \0Information markers, then the text of each tab that holds data. If
        /// ConfigCheck passes, Secret and Fluid sections follow; each wraps a \0Info pair and its
        /// buffer as hex between \0Value markers. Load splits on each marker and keeps only the
        /// middle piece, so each marker must appear exactly twice.
        /// </summary>
        private void BackgroundSave_DoWork(Object sender, DoWorkEventArgs e)
        {
            isCompleted = false;
            String str = "";
            String hex;
            // The program's own product version is written as UtilVer and handed back to the tabs
            // when the file is loaded.
            String Verstr = System.Windows.Forms.Application.ProductVersion;

            str += "\0Information";
            str += "Model=" + Model_
                 + "|" + "FirmVer=" + Firmver_
                 + "|" + "Serial=" + Serial_
                 + "|" + "UtilVer=" + Verstr
                 + "|" + "Locale=" + Locale_;
            str += "\0Information";

            BackgroundSave.WorkerReportsProgress = true;
            // Tabs without completed data are left out, and loading such a file clears that tab's
            // grid.
            if (this.FrmSpliceMode.DataCompleted)
            {
                // roundIndex is called on the splice and heat tabs before conversion, but not on
                // the utility tab.
                this.FrmSpliceMode.roundIndex();
                str += this.FrmSpliceMode.ConvertValuesToString();
            }
            if (this.FrmHeaterMode.DataCompleted)
            {
                this.FrmHeaterMode.roundIndex();
                str += this.FrmHeaterMode.ConvertValuesToString();
            }
            if (this.FrmUtility.DataCompleted)
            {
                str += this.FrmUtility.ConvertValuesToString();
            }
            if (FsmParam.ConfigCheck())
            {
                // Hex of every byte with no separators: bytes 0x0A and 0xFF become 0A-FF from
                // BitConverter and 0AFF after the Replace. That is two characters per byte, which
                // is how ConfigDataSet reads them back.
                hex = BitConverter.ToString(FsmParam.SecretBytBuf);
                hex = hex.Replace("-", "");
                str += "\0Secret\0Info\0Info";
                str += "\0Value";
                str += hex;
                str += "\0Value";
                str += "\0Secret";
                hex = BitConverter.ToString(FsmParam.FluidBytBuf);
                hex = hex.Replace("-", "");
                str += "\0Fluid\0Info\0Info";
                str += "\0Value";
                str += hex;
                str += "\0Value";
                str += "\0Fluid";
            }
            

            // ASCII encoding turns any character outside 0-127 into '?', so text from the tabs
            // must be plain ASCII to survive a round trip.
            e.Result = System.Text.Encoding.ASCII.GetBytes(str);

            BackgroundSave.ReportProgress(100);
            isCompleted = true;
        }

        private void DelSaveProgressChanged(int i)
        {
            BackgroundSave.ReportProgress(i);
        }

        /// <summary>
        /// isCompleted being false means DoWork stopped before the end, and the error path restores
        /// the UI. A true return from GZipCompress is treated as failure and leaves before writing.
        /// Otherwise the compressed bytes go to the path chosen in buttonSave_Click.
        /// </summary>
        private void BackgroundSave_RunWorkerCompleted(Object sender, RunWorkerCompletedEventArgs e)
        {
            if (!isCompleted)
            {
                FsmText.ShowErrorMessage(FsmText.MESSAGE_FAILURE, "Data Connection");
                ButtonEnable(true);
                FsmUSBComm.EndTransfer();
                ProgressBarEnd();
                return;
            }

            byte[] bytData = (byte[])e.Result;
            byte[] bytCompressed = new byte[0];
            if (Compress.GZipCompress(bytData, ref bytCompressed))
            {
                return;
            }
            Compress.WriteFileStream(saveloadFileName, bytCompressed);
            ButtonEnable(true);
            FsmUSBComm.EndTransfer();
            ProgressBarEnd();
            FsmText.ShowInformationMessage(FsmText.MESSAGE_SUCCESS, "Data Connection");
        }

        /// <summary>
        /// Save Excel
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnExcelAll_Click(object sender, EventArgs e)
        {
            // Uses the same default naming as buttonSave_Click, with the .xls filter.
            DateTime dt = DateTime.Now;
            if (TabFormParameter.loadFileName_ == null)
                saveloadFileName = FileIO.SaveFile("*.xls", SavedConfiguration.DirectorySetting, FsmParam.modelNameFPL + "_" + Serial_ + "_SETTINGS_" + dt.ToString("yyyy_MM_dd"));
            else 
                saveloadFileName = FileIO.SaveFile("*.xls", SavedConfiguration.DirectorySetting, loadFileName_);
            
            if (saveloadFileName == null)
                return;
            if (File.Exists(saveloadFileName))
            {
                // On OK the existing file is deleted before any tab writes; any other answer
                // cancels the export.
                if (FsmText.ShowOverwriteDialog(saveloadFileName) == DialogResult.OK)
                {
                    File.Delete(saveloadFileName);
                }
                else
                {
                    return;
                }
            }

            SavedConfiguration.DirectorySetting = Path.GetDirectoryName(saveloadFileName);
           
            // The export runs on the UI thread with the buttons off for its duration. Every tab
            // with data writes to the same path under its own caption.
            ButtonEnable(false);
            if (this.FrmSpliceMode.DataCompleted)
            {
                this.FrmSpliceMode.SaveDataToExcel(saveloadFileName, FsmText.TAB_CAPTION_SPLICE_MODE);
            }
            if (this.FrmHeaterMode.DataCompleted)
            {
                this.FrmHeaterMode.SaveDataToExcel(saveloadFileName, FsmText.TAB_CAPTION_HEAT_MODE);
            }
            if (this.FrmUtility.DataCompleted)
            {
                this.FrmUtility.SaveDataToExcel(saveloadFileName, FsmText.TAB_CAPTION_UTILITY);
            }
            ButtonEnable(true);
            ProgressBarEnd();
        }

        /// <summary>
        /// File Load
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void buttonLoad_Click(Object sender, EventArgs e)
        {
            saveloadFileName = FileIO.OpenFile(EXTENTION_FOR_ALL, SavedConfiguration.DirectorySetting);
            if (saveloadFileName == null)
            {
                return;
            }
            // Only the file-name part is kept in loadFileName_, to be proposed by the next save or
            // export.
            loadFileName_ = Path.GetFileName(saveloadFileName);
            SavedConfiguration.DirectorySetting = Path.GetDirectoryName(saveloadFileName);
            BackgroundLoad.RunWorkerAsync();
        }

        /// <summary>
        /// doWork Load
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void BackgroundLoad_DoWork(Object sender, DoWorkEventArgs e)
        {
            string str = "";
            BackgroundLoad.WorkerReportsProgress = true;
            // Result starts at 1, so any early return, from a decompress failure or a parse
            // exception, reports a file-open error.
            e.Result = 1;

            byte[] bytCompressed = Compress.ReadFileStream(saveloadFileName);
            // A 10,240,000-byte decompression target, passed by ref. A true return from
            // GZipDecompress means failure.
            byte[] bytData = new byte[10240000];
            if (Compress.GZipDecompress(bytCompressed, ref bytData))
            {
                return;
            }
            str = System.Text.Encoding.ASCII.GetString(bytData);

            string[] ss;
            string strInfo = null;
            string strSplice = null;
            string strHeat = null;
            string strUtility = null;
            string strSecret = null;
            string strFluid = null;
            

            try
            {
                // Each section is found by splitting on its marker and requiring exactly three
                // pieces; the middle piece is the content. Example:
                // \0InformationModel=A|Serial=5\0Information... splits into an empty string,
                // Model=A|Serial=5 and the rest. Without a match strInfo stays null, the Split
                // below throws, and the catch returns with Result 1.
                ss = str.Split(new string[] { "\0" + "Information" }, StringSplitOptions.None);
                if (ss.Length == 3) strInfo = ss[1];
                string[] ssInfo;
                ssInfo = strInfo.Split('|');
                int j = 0;

                // Each pipe piece is checked against every key, and Replace removes the key text,
                // so Model=A yields A. Keys missing from the file leave the existing field values
                // in place.
                foreach (string si in ssInfo)
                {
                    if (si.IndexOf("Model=") >= 0)
                    {
                        Model_ = si.Replace("Model=", "");
                        j++;
                    }
                    if (si.IndexOf("FirmVer=") >= 0)
                    {
                        Firmver_ = si.Replace("FirmVer=", "");
                        j++;
                    }
                    if (si.IndexOf("Serial=") >= 0)
                    {
                        Serial_ = si.Replace("Serial=", "");
                        j++;
                    }
                    if (si.IndexOf("UtilVer=") >= 0)
                    {
                        UtilVer_ = si.Replace("UtilVer=", "");
                        j++;
                    }
                    if (si.IndexOf("Locale=") >= 0)
                    {
                        Locale_ = si.Replace("Locale=", "");
                        j++;
                    }
                }
                // The config tab receives the file's model and serial before the tab sections are
                // parsed.
                FrmConfig.GetOpenDataForSending(Model_, Serial_);
                // The tab, Secret and Fluid sections are optional; a missing one leaves its string
                // null.
                ss = str.Split(new string[] { "\0" + FrmSpliceMode.identifier_ }, StringSplitOptions.None);
                if (ss.Length == 3) strSplice = ss[1];
                ss = str.Split(new string[] { "\0" + FrmHeaterMode.identifier_ }, StringSplitOptions.None);
                if (ss.Length == 3) strHeat = ss[1];
                ss = str.Split(new string[] { "\0" + FrmUtility.identifier_ }, StringSplitOptions.None);
                if (ss.Length == 3) strUtility = ss[1];
                ss = str.Split(new string[] { "\0" + "Secret" }, StringSplitOptions.None);
                if (ss.Length == 3) strSecret = ss[1];
                ss = str.Split(new string[] { "\0" + "Fluid" }, StringSplitOptions.None);
                if (ss.Length == 3) strFluid = ss[1];

            }
            catch
            {
                return;
            }

            // Tabs with a section get its text plus the file's UtilVer. Tabs without one have
            // their grid cleared on the UI thread through Invoke.
            if (strSplice != null)
            {
                FrmSpliceMode.SetStringSetting(strSplice, UtilVer_, "splice");
            }
            else
            {
                this.Invoke((DelTouchControl)(() => { FrmSpliceMode.ClearGrid(); }));
            }
            if (strHeat != null)
            {
                FrmHeaterMode.SetStringSetting(strHeat, UtilVer_, "Heat");
            }
            else
            {
                this.Invoke((DelTouchControl)(() => { FrmHeaterMode.ClearGrid(); }));
            }
            if (strUtility != null)
            {
                FrmUtility.SetStringSetting(strUtility, UtilVer_, "Utility");
            }
            else
            {
                this.Invoke((DelTouchControl)(() => { FrmUtility.ClearGrid(); }));
            }
            if (strInfo == null)
            {
                return;
            }

            // Config state is reset, and restored only when both Secret and Fluid are present.
            // Otherwise the load still succeeds with the config cleared.
            FsmParam.ResetConfig();
            if (strSecret != null && strFluid != null)
            {
                // A malformed hex section throws inside ConfigDataSet, outside the try block. The
                // worker then ends with Error set, which the completion handler counts as result
                // 1.
                if (!ConfigDataSet(strSecret, ref FsmParam.SecretBytBuf, FsmConst.DATA_SIZE_SECRET))
                {
                    e.Result = -1;
                    return;
                }
                if (!ConfigDataSet(strFluid, ref FsmParam.FluidBytBuf, FsmConst.DATA_SIZE_FLUID))
                {
                    e.Result = -1;
                    return;
                }
            }
            // Result 0 marks success for the completion handler.
            e.Result = 0;
            BackgroundLoad.ReportProgress(100);
        }

        private void BackgroundLoad_RunWorkerCompleted(Object sender, RunWorkerCompletedEventArgs e)
        {
            // USER_AGENT users always get ERROR_FILE_OPEN. Other users see MESSAGE_FAILURE only
            // for a config data error (-1). A worker that threw has no Result and counts as 1.
            int result = e.Error != null ? 1 : (int)e.Result;
            if (result != 0)
            {
                ButtonEnable(true);
                FsmUSBComm.EndTransfer();
                ProgressBarEnd();
                // FsmParam.ResetConfig runs on every failure, including one that happened before
                // any config data was read.
                FsmParam.ResetConfig();

                if (CurrentConfig.userType_ == CurrentConfig.EnUserType.USER_AGENT)
                {
                    FsmText.ShowErrorMessage(FsmText.ERROR_FILE_OPEN, "Data Connection");
                }
                else
                {
                    if (result == 1)
                    {
                        FsmText.ShowErrorMessage(FsmText.ERROR_FILE_OPEN, "Data Connection");
                    }
                    else
                    {
                        FsmText.ShowErrorMessage(FsmText.MESSAGE_FAILURE, "Data Connection");
                    }
                }
            }
            else
            {
                FsmText.ShowInformationMessage(FsmText.MESSAGE_SUCCESS, "Data Connection");
                // The config tab's button is enabled only when ConfigCheck accepts the loaded
                // buffers.
                if (FsmParam.ConfigCheck())
                {
                    FrmConfig.btnConfig.Enabled = true;
                }

                ButtonEnable(true);
                FsmUSBComm.EndTransfer();
                ProgressBarEnd();
            }
        }
        /// <summary>
        /// Returns true for a mismatch or a failure. That covers unreadable device info, or a null
        /// model or serial. It also covers str lacking Model=&lt;device model&gt; unless the model
        /// is UNKNOWN, and str lacking Serial=&lt;device serial&gt; unless the serial is blank or
        /// all spaces. IndexOf matches substrings, so Model=A also matches inside Model=AB.
        /// Example: device A with an all-space serial and str Model=A|Serial=9 returns false.
        /// </summary>
        private bool InfoCheck(string str)
        {
            if (FsmParam.GetInformation())
            {
                return true;
            }
            string ModelName = FsmParam.modelName;
            string SerialNum = FsmParam.serialNum;
            if (SerialNum == null || ModelName == null) return true;
            if (str.IndexOf("Model=" + ModelName) < 0)
            {
                if (ModelName != MODEL_NAME_UNKNOWN)
                {
                    return true;
                }
            }
            if (str.IndexOf("Serial=" + SerialNum) < 0)
            {
                if (!SerialNum.Replace(" ", "").Equals(""))
                {
                    return true;
                }
            }
            return false;
        }
        /// <summary>
        /// True when every character is a space. An empty string also gives true, because the loop
        /// never runs.
        /// </summary>
        private bool CheckSpace(string s)
        {
            for (int i = 0; i < s.Length; i++)
            {
                if (s.Substring(i, 1) != " ")
                    return false;
            }
            return true;
        }
        /// <summary>
        /// Takes the middle piece around \0Info and around \0Value, then reads size bytes as two
        /// hex digits each, so 0AFF gives 10 and 255. A hex string shorter than 2*size, or a
        /// missing \0Value marker, throws instead of returning false.
        /// </summary>
        private bool ConfigDataSet(string strData, ref byte[] buffer, int size)
        {
            byte[] bytData = new byte[size];
            string[] ss = strData.Split(new string[] { "\0" + "Info" }, StringSplitOptions.None);
            string strInfo = ss[1];
            ss = strData.Split(new string[] { "\0" + "Value" }, StringSplitOptions.None);
            string strValue = ss[1];

            for (int i = 0; i < bytData.Length; i++)
            {
                bytData[i] = (byte)Convert.ToInt32(strValue.Substring(2 * i, 2), 16);
            }
            buffer = new byte[size];
            Array.Copy(bytData, buffer, size);
            return true;
        }
        /// <summary>
        /// Returns true, and resets config state, only when every byte is zero; the first non-zero
        /// byte stops the scan with false. An empty array returns false.
        /// </summary>
        private bool ZeroCheck(byte[] b)
        {
            for (int i = 0; i < b.Length; i++)
            {
                if (b[i] != 0)
                {
                    break;
                }
                if (i == b.Length - 1)
                {
                    FsmParam.ResetConfig();
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// A close by the user only hides the form, keeping the tabs and loaded data for the next
        /// show. Closes for any other reason go ahead.
        /// </summary>
        private void TabFormParameterSetting_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (e.CloseReason == CloseReason.UserClosing)
            {
                e.Cancel = true;
                this.Hide();
            }
        }


        /// <summary>
        /// Disposes the designer components before the base form.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && this.components != null)
                this.components.Dispose();
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer layout. Upload, Save, Download and Excel start disabled and Load starts
        /// enabled, until ButtonEnableOfParent runs. btnConfig starts hidden and disabled, with Tag
        /// Configuration, the state btnConfig_Click tests. panelDownloadUpload_Resize replaces the
        /// button sizes and positions set here.
        /// </summary>
        private void InitializeComponent()
        {
            this.panelMain = new System.Windows.Forms.Panel();
            this.btnConfig = new System.Windows.Forms.Button();
            this.statusStrip1 = new System.Windows.Forms.StatusStrip();
            this.toolStripProgressBar1 = new System.Windows.Forms.ToolStripProgressBar();
            this.toolStripStatusLabel1 = new System.Windows.Forms.ToolStripStatusLabel();
            this.panelDownloadUpload = new System.Windows.Forms.Panel();
            this.btnLoadAll = new System.Windows.Forms.Button();
            this.btnUploadAll = new System.Windows.Forms.Button();
            this.btnSaveAll = new System.Windows.Forms.Button();
            this.btnDownloadAll = new System.Windows.Forms.Button();
            this.btnExcelAll = new System.Windows.Forms.Button();
            this.panelMain.SuspendLayout();
            this.statusStrip1.SuspendLayout();
            this.panelDownloadUpload.SuspendLayout();
            this.SuspendLayout();
            // 
            // panelMain
            // 
            this.panelMain.Controls.Add(this.btnConfig);
            this.panelMain.Controls.Add(this.statusStrip1);
            this.panelMain.Controls.Add(this.panelDownloadUpload);
            this.panelMain.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panelMain.Location = new System.Drawing.Point(0, 0);
            this.panelMain.Name = "panelMain";
            this.panelMain.Size = new System.Drawing.Size(814, 444);
            this.panelMain.TabIndex = 12;
            // 
            // btnConfig
            // 
            this.btnConfig.Enabled = false;
            this.btnConfig.Font = new System.Drawing.Font("Arial Unicode MS", 9F);
            this.btnConfig.Location = new System.Drawing.Point(702, 10);
            this.btnConfig.Name = "btnConfig";
            this.btnConfig.Size = new System.Drawing.Size(100, 31);
            this.btnConfig.TabIndex = 13;
            this.btnConfig.Tag = "Configuration";
            this.btnConfig.Text = "Configuration";
            this.btnConfig.UseVisualStyleBackColor = true;
            this.btnConfig.Visible = false;
            // 
            // statusStrip1
            // 
            this.statusStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.toolStripProgressBar1,
            this.toolStripStatusLabel1});
            this.statusStrip1.Location = new System.Drawing.Point(0, 422);
            this.statusStrip1.Name = "statusStrip1";
            this.statusStrip1.Size = new System.Drawing.Size(814, 22);
            this.statusStrip1.TabIndex = 12;
            this.statusStrip1.Text = "statusStrip1";
            // 
            // toolStripProgressBar1
            // 
            this.toolStripProgressBar1.Name = "toolStripProgressBar1";
            this.toolStripProgressBar1.Size = new System.Drawing.Size(100, 16);
            // 
            // toolStripStatusLabel1
            // 
            this.toolStripStatusLabel1.Name = "toolStripStatusLabel1";
            this.toolStripStatusLabel1.Size = new System.Drawing.Size(0, 17);
            // 
            // panelDownloadUpload
            // 
            this.panelDownloadUpload.Controls.Add(this.btnExcelAll);
            this.panelDownloadUpload.Controls.Add(this.btnLoadAll);
            this.panelDownloadUpload.Controls.Add(this.btnUploadAll);
            this.panelDownloadUpload.Controls.Add(this.btnSaveAll);
            this.panelDownloadUpload.Controls.Add(this.btnDownloadAll);
            this.panelDownloadUpload.Location = new System.Drawing.Point(12, 6);
            this.panelDownloadUpload.Name = "panelDownloadUpload";
            this.panelDownloadUpload.Size = new System.Drawing.Size(661, 75);
            this.panelDownloadUpload.TabIndex = 10;
            // 
            // btnLoadAll
            // 
            this.btnLoadAll.Font = new System.Drawing.Font("Arial Unicode MS", 9F);
            this.btnLoadAll.Location = new System.Drawing.Point(396, 3);
            this.btnLoadAll.Name = "btnLoadAll";
            this.btnLoadAll.Size = new System.Drawing.Size(85, 31);
            this.btnLoadAll.TabIndex = 11;
            this.btnLoadAll.Text = "Load All";
            this.btnLoadAll.UseVisualStyleBackColor = true;
            // 
            // btnUploadAll
            // 
            this.btnUploadAll.Enabled = false;
            this.btnUploadAll.Font = new System.Drawing.Font("Arial Unicode MS", 9F);
            this.btnUploadAll.Location = new System.Drawing.Point(145, 3);
            this.btnUploadAll.Name = "btnUploadAll";
            this.btnUploadAll.Size = new System.Drawing.Size(121, 32);
            this.btnUploadAll.TabIndex = 4;
            this.btnUploadAll.Text = "Upload All";
            this.btnUploadAll.UseVisualStyleBackColor = true;
            // 
            // btnSaveAll
            // 
            this.btnSaveAll.Enabled = false;
            this.btnSaveAll.Font = new System.Drawing.Font("Arial Unicode MS", 9F);
            this.btnSaveAll.Location = new System.Drawing.Point(303, 3);
            this.btnSaveAll.Name = "btnSaveAll";
            this.btnSaveAll.Size = new System.Drawing.Size(87, 31);
            this.btnSaveAll.TabIndex = 11;
            this.btnSaveAll.Text = "Save All";
            this.btnSaveAll.UseVisualStyleBackColor = true;
            // 
            // btnDownloadAll
            // 
            this.btnDownloadAll.Enabled = false;
            this.btnDownloadAll.Font = new System.Drawing.Font("Arial Unicode MS", 9F);
            this.btnDownloadAll.Location = new System.Drawing.Point(3, 3);
            this.btnDownloadAll.Name = "btnDownloadAll";
            this.btnDownloadAll.Size = new System.Drawing.Size(124, 32);
            this.btnDownloadAll.TabIndex = 3;
            this.btnDownloadAll.Text = "Download All";
            this.btnDownloadAll.UseVisualStyleBackColor = true;
            // 
            // btnExcelAll
            // 
            this.btnExcelAll.Enabled = false;
            this.btnExcelAll.Font = new System.Drawing.Font("Arial Unicode MS", 9F);
            this.btnExcelAll.Location = new System.Drawing.Point(502, 6);
            this.btnExcelAll.Name = "btnExcel";
            this.btnExcelAll.Size = new System.Drawing.Size(87, 31);
            this.btnExcelAll.TabIndex = 12;
            this.btnExcelAll.Text = "Save Excel";
            this.btnExcelAll.UseVisualStyleBackColor = true;
            // 
            // TabFormParameter
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(814, 444);
            this.Controls.Add(this.panelMain);
            this.Name = "TabFormParameter";
            this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            this.Text = "Settings";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.TabFormParameterSetting_FormClosing);
            this.Load += new System.EventHandler(this.TabFormParameterSetting_Load);
            this.panelMain.ResumeLayout(false);
            this.panelMain.PerformLayout();
            this.statusStrip1.ResumeLayout(false);
            this.statusStrip1.PerformLayout();
            this.panelDownloadUpload.ResumeLayout(false);
            this.ResumeLayout(false);

        }
    }
}
