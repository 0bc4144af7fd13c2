/*
 * Hosts the update tab. It checks a remote server for newer firmware and PC software, gets a
 * compressed firmware package by download or from a file, unpacks it into Pcug's static ROM buffer
 * and drives the device write and restart. One upgradeState_ value, changed only through
 * RenewStatus, sets the status text and which buttons are enabled. The USB attach handlers mark
 * that state invalid, so the next RenewStatus call in a running workflow returns true and the
 * workflow stops. Both upgrade paths end in StartUpgrade, which switches the device to upgrade
 * mode before StartUpgradeSplicer writes the ROM.
 */
using System;
using System.IO;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Microsoft.Win32;

using Usb30Library;

namespace DATACONNECTION {
    public partial class TabFormUpgrade : Form, ITabPanel {
        /// <summary>
        /// Workflow states shown in the status bar. STATE_VOID is only ever passed to RenewStatus
        /// to mean "keep the current state and just refresh the UI"; it is never stored, because
        /// RenewStatus skips the assignment for it. The field's default value is the first member,
        /// STATE_IDLE.
        /// </summary>
        private enum EnUpgradeState
        {
            STATE_IDLE,             // アイドル
            STATE_CHECKING,         // 確認中
            STATE_DOWNLOADING1,     // ダウンロード中(最終バージョン確認)
            STATE_DOWNLOADING2,     // ダウンロード中(アップグレード)
            STATE_LOADING_FILE,     // ファイル読み出し中
            STATE_WRITING_ROM,      // ROM書き込み中
            STATE_CHANGING_UPGRADE_MODE,    // アップグレードモード移行中
            STATE_WAIT_USER_INPUT,  // ユーザーのキーワード入力応答待ち
            STATE_UPDATE_PC_SOFTWARE,   // PCアプリケーションのアップデート中
            /// <summary>
            /// Set by the USB attach handlers while a job runs. The next RenewStatus call turns it
            /// back into idle and returns true, which tells the caller to abort.
            /// </summary>
            STATE_INVALID_DISCONNECTION,// 進行中の状態の外で不正な切断
            STATE_VOID              // アイドルの代わりに予約された値
        }

        private struct FileHeader
        {
            uint offsetOfData;
            uint sizeOfData;
            string kindOfData;
            string VersionOfData;
        }

        /// <summary>
        /// Registry key under HKLM that CreateOrDeleteShortcut reads to find the "Common Startup"
        /// folder.
        /// </summary>
        private const string STARTUP_REGISTRY_PATH = @"SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders";
        /// <summary>
        /// Starts with a backslash so that plain concatenation with the startup folder path gives
        /// the full shortcut path.
        /// </summary>
        private const string SHORTCUT_NAME = @"\Data Connection For 31 Series.lnk";

        private const string SELNODOR_FILE_EXTENTION = ".selnodor";
        /// <summary>
        /// OpenFileDialog filter syntax: the display text, then "|", then the semicolon-separated
        /// patterns. Upper and lower case extensions are listed separately.
        /// </summary>
        private const string SELNODOR_FILE_FILTER = "selnodor Files (*.selnodor;*.SELNODOR)|*.selnodor;*.SELNODOR";
        private const string FJM_FILE_EXTENTION = ".fjm";
        private const string FJM_FILE_FILTER = "fjm Files (*.fjm;*.FJM)|*.fjm;*.FJM";

        private const string EXEC_CREATE_SHORTCUT = "CreateShortcut.exe";
        private const string EXEC_AUTO_UPDATE = "AutoUpdate.exe";
        /// <summary>
        /// File name only, without the directory, of the running executable.
        /// </summary>
        private string EXEC_PC_APPLICATION { get { return Path.GetFileName(Application.ExecutablePath); } }

        /// <summary>
        /// Written to the updater's ini as updateState, so the launched updater can tell how it was
        /// started.
        /// </summary>
        public const string STATE_AUTO_UPDATE = "AutoUpdate";
        private const string OPTION_RUNAS = "RunAs";

        private const int INTERVAL_CHECK_VERSION_TIMER = 2000;
        /// <summary>
        /// True only when the OS major version is exactly 6. Other majors get no elevation verb in
        /// StartAutoUpdate and CreateOrDeleteShortcut.
        /// </summary>
        private bool isWindows6_x { get { return Environment.OSVersion.Version.Major.Equals(6); } }


        /// <summary>
        /// Polls until VersionManager reports that the device's current version has been read, then
        /// stops itself and may offer a firmware download.
        /// </summary>
        Timer tmrCheckSpicerVersion = new Timer();
        
        /// <summary>
        /// Changed only inside RenewStatus. The USB handlers also change it, but through
        /// RenewStatus.
        /// </summary>
        private EnUpgradeState upgradeState_;
        private TabPage tabPage_;
        /// <summary>
        /// Both delegates are assigned from the constructor arguments. CloseMainForm is used to
        /// shut the application after a startup-only check or before a software update.
        /// </summary>
        public DelSelectTab SelectTabPage;
        public DelCloseMainForm CloseMainForm;

        /// <summary>
        /// Gives "?" followed by a 12-digit timestamp, two-digit year through seconds with a
        /// 12-hour "hh". Appending it as a query string makes each request URL differ between
        /// calls.
        /// </summary>
        private string urlDummy { get { return DateTime.Now.ToString("?yyMMddhhmmss"); } }
        /// <summary>
        /// Runs GetUpdateInformationAsync off the UI thread when the check button is pressed.
        /// RunWorkerCompleted then calls AfterGettingUpdateInformation on the UI thread.
        /// </summary>
        private BackgroundWorker asyncInformationChecker;
        /// <summary>
        /// One client serves both the timer-started download and the button-started download. Both
        /// completions arrive in webClient_DownloadDataCompleted.
        /// </summary>
        private System.Net.WebClient webClient;
        private Pcug pcug_;
        /// <summary>
        /// One-shot timer used at boot. It fires one second after the synchronous information fetch
        /// and then stops itself.
        /// </summary>
        private Timer updateTimer_ = new Timer();
        /// <summary>
        /// Set through FormMain.SetStartup. When true, AfterGettingUpdateInformation closes the
        /// main form if no download was started.
        /// </summary>
        private bool isStartUp_;

        /// <summary>
        /// Exposes the whole tab content so the host can place the panel.
        /// </summary>
        public Panel mainPanel { get { return pnlMain; } }
        public TabPage tabPage { set { tabPage_ = value; } }

        private bool isStartUp { get { return isStartUp_; } }

        public void SetStartUp() { isStartUp_ = true; }

        private string urlUpdateServer_;
        private string urlUpdateServer { get { return urlUpdateServer_; } }
        private string locationUpdateInformation_;
        /// <summary>
        /// Server, plus relative location, plus the timestamp query. The same value is written to
        /// the updater's ini.
        /// </summary>
        public string urlUpdateInformation { get { return urlUpdateServer + locationUpdateInformation_ + urlDummy; } }

        /// <summary>
        /// True while version information is being fetched. RenewStatus then disables all four
        /// controls, whatever the state.
        /// </summary>
        private bool isGettingInformation_;

        /// <summary>
        /// Replaces the designer's text and fonts with values from FsmText. Japanese text pushes
        /// the information heading down 5 pixels.
        /// </summary>
        private void ConfigureFormText() {
            lblUpgradeOverInternet.Text = FsmText.LABEL_UPGRADE_OVER_INTERNET;
            lblUpdateFromFile.Text = FsmText.LABEL_UPGRADE_FROM_FILE;
            lblNoticeUpgrade.Text = FsmText.LABEL_NOTICE_UPGRADE;

            lblFirmwareInformation.Text = FsmText.LABEL_FIRMWARE_INFORMAITON;

            lblFirmwareVersion.Text = FsmText.LABEL_LATEST_VERSION;
            lblFirmwareDate.Text = FsmText.LABEL_DATE;
            lblFirmwareSize.Text = FsmText.LABEL_SIZE;

            cbxStartupCheck.Text = FsmText.LABEL_CHECK_VERSION_AT_LOGON;

            btnDownloadAndUpgrade.Text = FsmText.BUTTON_DOWNLOAD_AND_UPGRADE;
            btnUpgradeFromFile.Text = FsmText.BUTTON_UPGRADE_FROM_FILE;
            btnCheckUpdate.Text = FsmText.BUTTON_CHECK_UPDATE;

            lblUpgradeOverInternet.Font = FsmText.FONT_LABEL_LARGE;
            lblUpdateFromFile.Font = FsmText.FONT_LABEL_LARGE;
            lblNoticeUpgrade.Font = FsmText.FONT_LABEL_UPGRADE;

            lblFirmwareInformation.Font = FsmText.FONT_LABEL_MIDDLE;

            lblFirmwareVersion.Font = FsmText.FONT_LABEL_INFORMATION;
            lblFirmwareDate.Font = FsmText.FONT_LABEL_INFORMATION;
            lblFirmwareSize.Font = FsmText.FONT_LABEL_INFORMATION;

            cbxStartupCheck.Font = FsmText.FONT_LABEL_UPGRADE;

            btnDownloadAndUpgrade.Font = FsmText.FONT_BUTTON_UPGRADE;
            btnUpgradeFromFile.Font = FsmText.FONT_BUTTON_UPGRADE;
            btnCheckUpdate.Font = FsmText.FONT_BUTTON_DEFAULT;

            if (FsmText.isJapanese) {
                lblFirmwareInformation.Top += 5;
            }
        }
        //--------------------------------------------------
        // コンストラクタ
        //--------------------------------------------------
        public TabFormUpgrade(DelSelectTab delSelectTab, DelCloseMainForm delCloseMainForm) {
            // Must run first, since every later line touches designer-created controls.
            InitializeComponent();
            Text = FsmText.TAB_CAPTION_UPDATE;
            pcug_ = new Pcug();
            webClient = new System.Net.WebClient();

            // テキスト類を調整
            ConfigureFormText();

            // Device arrival and removal are reported separately for normal mode and for upgrade
            // mode.
            FsmUSBComm.AttachUsbOnNormalMode += new DelUsbAttach(attachOnNormalMode);
            FsmUSBComm.AttachUsbOnPcugMode += new DelUsbAttach(attachOnUpgradeMode);
            pnlMain.Resize += new EventHandler(pnlMain_Resize);
           
            btnUpgradeFromFile.Click += new EventHandler(UpgradeFromFile);
            btnDownloadAndUpgrade.Click += new EventHandler(DownloadAndUpgrade);
            btnCheckUpdate.Click += new EventHandler(CheckUpdate);

            asyncInformationChecker = new BackgroundWorker();
            asyncInformationChecker.DoWork += GetUpdateInformationAsync;
            asyncInformationChecker.RunWorkerCompleted += AfterGettingUpdateInformation;

            webClient.DownloadDataCompleted += new System.Net.DownloadDataCompletedEventHandler(webClient_DownloadDataCompleted);
            webClient.DownloadProgressChanged += new System.Net.DownloadProgressChangedEventHandler(webClient_DownloadProgressChanged);

            // VersionManager pushes the latest version, date and size through this event.
            // ShowUpdateInformation marshals the push onto the UI thread.
            VersionManager.ShowUpdateInformation += ShowUpdateInformation;

            urlUpdateServer_ = IniFile.SelnodorServerName.value;
            locationUpdateInformation_ = IniFile.locationUpdateInformation.value;

            // The saved setting is applied before CheckedChanged is hooked. That way this
            // assignment neither re-saves the value nor goes through the revert logic. The
            // shortcut is still created here when the setting is on.
            cbxStartupCheck.Checked = SavedConfiguration.isEnabledStartUpCheck;
            if (cbxStartupCheck.Checked) {
                CreateOrDeleteShortcut(true);
            }
            cbxStartupCheck.CheckedChanged += new EventHandler(cbxStartupCheck_CheckedChanged);

            pcug_.StartProgress += new DelStartProgress(StartProgress);
            pcug_.ReportProgress += new DelReportProgress(ReportProgress);
            pcug_.EndProgress += new DelEndProgress(EndProgress);
            // Status text from Pcug is ignored. This tab shows its own status through RenewStatus.
            pcug_.ChangeStatus += new DelChangeStatus((text, color) => { });

            FormMain.SetStartup += SetStartUp;

            tmrCheckSpicerVersion.Tick += tmrCheckSpicerVersion_Tick;

            SelectTabPage = delSelectTab;
            CloseMainForm = delCloseMainForm;
        }



        /// <summary>
        /// Does nothing until VersionManager.isCheckedCurrent is true. After that it stops the
        /// timer, so the prompt appears at most once per start.
        /// </summary>
        private void tmrCheckSpicerVersion_Tick(object sender, EventArgs e) {
            if (!VersionManager.isCheckedCurrent)
                return;

            tmrCheckSpicerVersion.Stop();
            if (VersionManager.isNewerFirmwareFound && FsmText.ShowQuestionMessage(FsmText.MESSAGE_NEW_FIRMWARE_FOUND_AND_ASK, "Data Connection")) {
                // Every RenewStatus call that returns true means the device was attached or
                // detached mid-workflow. The flow reports a USB error and stops, with the state
                // already reset to idle.
                if (RenewStatus(EnUpgradeState.STATE_WAIT_USER_INPUT)) {
                    FsmText.ShowErrorMessage(FsmText.ERROR_USB_CONNECTION, "Data Connection");
                    return;
                }
                if (!FsmText.ShowQuestionMessage(FsmText.MESSAGE_BEFORE_FIRMWARE_UPGRADE, "Data Connection")) {
                    RenewStatus(EnUpgradeState.STATE_IDLE);
                    return;
                }

                if (RenewStatus(EnUpgradeState.STATE_DOWNLOADING1)) {
                    FsmText.ShowErrorMessage(FsmText.ERROR_USB_CONNECTION, "Data Connection");
                    return;
                }
                try {
                    StartProgress(0, 100, null);
                    // Fetches from messageLocation rather than firmwareLocation. The result still
                    // goes through webClient_DownloadDataCompleted and ExtractAndLoadData.
                    webClient.DownloadDataAsync(new Uri(urlUpdateServer + VersionManager.messageLocation + urlDummy));
                }
                catch {
                    FsmText.ShowErrorMessage(FsmText.ERROR_FILE_DOWNLOAD, "Data Connection");
                    RenewStatus(EnUpgradeState.STATE_IDLE);
                }
            }
        }

        //--------------------------------------------------
        // フォームロード
        //--------------------------------------------------
        private void TabFormUpdate_Load(object sender, EventArgs e) {
            // Replaces the designer's "-" placeholders with empty text before any information
            // arrives.
            ShowUpdateInformation("", "", "");
            pnlMain_Resize(null, null);
            // Set directly, without RenewStatus. The following boot check refreshes the buttons
            // through its own RenewStatus calls.
            upgradeState_ = EnUpgradeState.STATE_IDLE;

            CheckUpdateInformationOnBoot();
        }
        //--------------------------------------------------
        // 起動時のバージョン情報確認処理
        //--------------------------------------------------
        private bool isFirstCheck;
        /// <summary>
        /// Fetches version information synchronously on the UI thread at startup. The call passes
        /// nulls because it bypasses the BackgroundWorker. isFirstCheck makes
        /// AfterGettingUpdateInformation respect the saved cancel date and also consider firmware.
        /// </summary>
        public void CheckUpdateInformationOnBoot() {
            isFirstCheck = true;
            GetUpdateInformationAsync(null, null);

            // A new Tick handler is attached on every call to this method.
            updateTimer_.Tick += updateTimer__Tick;
            updateTimer_.Interval = 1000;
            updateTimer_.Start();
        }

        private void updateTimer__Tick(object sender, EventArgs e) {
            // Stops first so the tick runs only once. It then performs the completion step the
            // BackgroundWorker would otherwise have raised.
            updateTimer_.Stop();
            AfterGettingUpdateInformation(null, null);
        }

        //--------------------------------------------------
        // ボタン等の配置
        //--------------------------------------------------
        private void pnlMain_Resize(object sender, EventArgs e) {
            // Splits pnlMain into two stacked panels with 12-pixel margins. At 792x573 the top
            // panel is at (12,12) and is 768 by 262, since 573/2 = 286 and 286 - 24 = 262. The
            // bottom panel starts at 12 + 262 + 12 = 286 and is 250 high. The offset adds
            // pnlMain.Location, which is (0,0) in the designer.
            pnlDownloadAndUpgrade.Location = pnlMain.Location + new Size(12, 12);
            pnlDownloadAndUpgrade.Width = pnlMain.Width - 24;
            pnlDownloadAndUpgrade.Height = pnlMain.Height / 2 - 24;

            pnlUpgradeFromFile.Location = new Point(pnlDownloadAndUpgrade.Left, pnlDownloadAndUpgrade.Bottom + 12);
            pnlUpgradeFromFile.Width = pnlMain.Width - 24;
            pnlUpgradeFromFile.Height = pnlMain.Height / 2 - 36;

            // Centers each child horizontally but keeps its Y. For example, a 634-wide child in a
            // 768-wide panel goes to x = 67.
            foreach (Control c in pnlDownloadAndUpgrade.Controls) {
                c.Location = new Point((pnlDownloadAndUpgrade.Width - c.Width) / 2, c.Location.Y);
            }
            foreach (Control c in pnlUpgradeFromFile.Controls) {
                c.Location = new Point((pnlUpgradeFromFile.Width - c.Width) / 2, c.Location.Y);
            }
        }
        
        //--------------------------------------------------
        // 最終バージョン情報をGUIに表示
        //--------------------------------------------------
        private void ShowUpdateInformation(string version, string date, string size) {
            // Invoke marshals the label updates onto the UI thread, because the caller may be the
            // worker thread. DoEvents then lets the labels repaint before a long call continues.
            Invoke((DelTouchControl)(() => {
                lblVersion.Text = version;
                lblDate.Text = date;
                lblSize.Text = size;
            }));
            Application.DoEvents();
        }


        //--------------------------------------------------
        // バージョン情報の取得スレッド
        //--------------------------------------------------
        private void GetUpdateInformationAsync(object sender, DoWorkEventArgs e) {
            // Runs on the worker thread from the check button, or directly on the UI thread at
            // boot. The flag and the VOID refresh disable the buttons while the fetch runs.
            isGettingInformation_ = true;
            RenewStatus(EnUpgradeState.STATE_VOID);

            // GetUpdateInformation returns true on failure, so the variable name reads literally.
            bool isGettingInformationFailed = VersionManager.GetUpdateInformation(urlUpdateInformation);
            
            // Only a check started by the button shows a network error. The flag is cleared after
            // every run, so the boot check and later runs stay silent unless the button sets it
            // again.
            if (isErrorMessageEnable) {
                if (isGettingInformationFailed) {
                    FsmText.ShowErrorMessage(FsmText.ERROR_NETWORK_CONNECTION, "Data Connection");
                }
            }
            isErrorMessageEnable = false;

            // Clearing the flag and refreshing again re-enables the buttons once the fetch
            // finishes.
            isGettingInformation_ = false;
            RenewStatus(EnUpgradeState.STATE_VOID);            
        }

        //--------------------------------------------------
        // 最終バージョン情報を取得後にswitch文で実行分け
        //--------------------------------------------------
        private void AfterGettingUpdateInformation(object sender, RunWorkerCompletedEventArgs e)
        {
            // Set only when a firmware download is handed to DownloadAndUpgrade. The state and the
            // form's lifetime then belong to that download.
            bool isDownloadStarted = false;
            DelTouchControl process = null;
            if (VersionManager.isNewerPcSoftwareFound)
            {
                // At boot, a newer PC software is offered only when its date string sorts after
                // the saved cancel date. A manual check always offers it. The comparison is
                // ordinal, so it orders dates correctly only when both strings have the same
                // fixed-width layout.
                if (!isFirstCheck || string.CompareOrdinal(VersionManager.lastPcApllicationUpdateDate, IniFile.cancelDate.value) > 0)
                {
                    // Recorded before asking, so a declined offer is not repeated at later boots
                    // for the same release.
                    IniFile.cancelDate.value = VersionManager.lastPcApllicationUpdateDate;
                    RenewStatus(EnUpgradeState.STATE_WAIT_USER_INPUT);
                    if (FsmText.ShowQuestionMessage(FsmText.MESSAGE_UPDATE_ITSSELF, FsmText.MESSAGE_NEW_PC_APPLICATION_FOUND))
                    {
                        RenewStatus(EnUpgradeState.STATE_UPDATE_PC_SOFTWARE);
                        if (UpdatePcSoftware()) return; // 閉じたメインウィンドウの後でメッセージを処理しない(DoEventsが終了を消す)
                    }
                }
            }
            else if (isFirstCheck && string.CompareOrdinal(VersionManager.lastFirmwareUpdateDate, IniFile.cancelDate.value) > 0)
            {
                IniFile.cancelDate.value = VersionManager.lastFirmwareUpdateDate;
                RenewStatus(EnUpgradeState.STATE_WAIT_USER_INPUT);
                if (FsmText.ShowQuestionMessage(FsmText.MESSAGE_NEW_FIRMWARE_FOUND_AND_ASK, "Data Connection"))
                {
                    RenewStatus(EnUpgradeState.STATE_IDLE);
                    isDownloadStarted = true;
                    if (process == null)
                    {
                        process = new DelTouchControl(() => { DownloadAndUpgrade(null, null); });
                    }
                    // Invoke runs DownloadAndUpgrade on the UI thread, whichever thread reached
                    // this point.
                    Invoke(process);
                }
            }
            if (!isDownloadStarted) // DownloadAndUpgrade leaves the state to the download it started, or idle
                RenewStatus(EnUpgradeState.STATE_IDLE);
            // In startup mode the application exits once the check has nothing more to do.
            if (isStartUp && !isDownloadStarted)
            {
                CloseMainForm();
            }
        }

        //--------------------------------------------------
        // プログレスバー制御関数
        //--------------------------------------------------
        private void StartProgress(int min, int max, string status) {
            // Resets the bar to its minimum. DoEvents lets it repaint during blocking work.
            progressBar.Minimum = min;
            progressBar.Maximum = max;
            progressBar.Value = progressBar.Minimum;
            Application.DoEvents();
        }
        private void ReportProgress(int progress) {
            // Clamps into range, because setting ProgressBar.Value outside Minimum..Maximum
            // throws. With a range of 0 to 100, a report of 120 becomes 100 and -5 becomes 0.
            if (progress < progressBar.Minimum)
                progress = progressBar.Minimum;
            else if (progress > progressBar.Maximum)
                progress = progressBar.Maximum;
            progressBar.Value = progress;
            Application.DoEvents();
        }
        /// <summary>
        /// Restores the default 0 to 100 range with an empty bar.
        /// </summary>
        private void EndProgress() {
            progressBar.Minimum = 0;
            progressBar.Maximum = 100;
            progressBar.Value = 0;
            Application.DoEvents();
        }

        //--------------------------------------------------
        // USB接続監視通知による処理
        //--------------------------------------------------
        private void attachOnNormalMode(bool isAttached) {

            // お願いだからアップグレードを破壊しないで下さい。
            // 本来は初回起動時PCUGからNORMALで起動すると例外で落ちていたので、
            // その際に取り出し中で、ジョブ開始して、NORMALへソフト的に戻して
            // 取り出し完了でPCUGに変わるので、一瞬だけNORMALで起動する為
            // それでは落ち着かないので、デバイスに状態を聞いて判定すべきだけれど
            // 今後のメンテは避けたいので、そのままに。
            if (!isAttached && upgradeState_.Equals(EnUpgradeState.STATE_CHANGING_UPGRADE_MODE))
                return;

            // Any other attach or detach during a job marks the state invalid, so the running flow
            // aborts at its next RenewStatus. When idle, it only refreshes the buttons for the new
            // connection.
            if (!upgradeState_.Equals(EnUpgradeState.STATE_IDLE))
                RenewStatus(EnUpgradeState.STATE_INVALID_DISCONNECTION);
            else
                RenewStatus(EnUpgradeState.STATE_VOID);
        }
        private void attachOnUpgradeMode(bool isAttached) {
            // When a device appears in upgrade mode and GetModelAndVersion returns true, the UI
            // thread blocks for 5 seconds and then forces idle. The rest of this handler is then
            // skipped.
            if (isAttached && pcug_.GetModelAndVersion()) {
                // 問題発生の可能性あり。
                // 30s/31Sのファームにてリセットを拡張しすぎた場合に発生しますが、
                // （おそらく、ファームバージョンは関係なく、機種により異なると思われます）
                // リセット動作中に認識したかのように見えても、処理が中断します。
                // POTG31Sに関してはまだ問題なく、30Sで問題となります。
                // このタイミングで元院妥当なリトライで再認識にすると実害が有ると
                // 思われるので、とりあえずは５秒間アイドル推移できない処理にします。
                System.Threading.Thread.Sleep(5000);
                RenewStatus(EnUpgradeState.STATE_IDLE);
                return;
            }

            // Passes the model name while attached and an empty name after removal.
            if (isAttached)
                FsmParam.SetInfoUpgradeMode(pcug_.currentFirmware.modelName);
            else
                FsmParam.SetInfoUpgradeMode("");

            // An arrival in upgrade mode while the mode switch is in progress is the expected
            // result, so the state is kept.
            if (isAttached && upgradeState_.Equals(EnUpgradeState.STATE_CHANGING_UPGRADE_MODE))
                return;

            if (!upgradeState_.Equals(EnUpgradeState.STATE_IDLE))
                RenewStatus(EnUpgradeState.STATE_INVALID_DISCONNECTION);
            else
                RenewStatus(EnUpgradeState.STATE_VOID);

            // Runs after the state refresh, so its message appears with the buttons already
            // updated.
            if (isAttached)
                FsmUSBComm.ShowMessageIfImproperModel();
        }

        //--------------------------------------------------
        // PC側のステータスバーの表示を更新
        //--------------------------------------------------
        private bool RenewStatus(EnUpgradeState state = EnUpgradeState.STATE_VOID) {
            // Called from the update check's worker, so the call is marshaled to the UI thread and
            // its result is returned to the worker.
            if (InvokeRequired) // the update check's worker
                return (bool)Invoke(new Func<EnUpgradeState, bool>(RenewStatus), state);
            // Consumes the disconnect mark. It resets to idle, refreshes through a recursive call,
            // and returns true so the caller aborts. The recursion sees STATE_IDLE, so it does not
            // loop.
            if (upgradeState_.Equals(EnUpgradeState.STATE_INVALID_DISCONNECTION)) {
                upgradeState_ = EnUpgradeState.STATE_IDLE;
                RenewStatus(EnUpgradeState.STATE_IDLE);
                return true;
            }

            // Any other state is stored. VOID keeps the current state and only refreshes the UI
            // below.
            if (!state.Equals(EnUpgradeState.STATE_VOID)) { //ESTATE_VOID以外はアイドル以外も可能。
                upgradeState_ = state;
            }

            // States with no case, such as STATE_INVALID_DISCONNECTION, leave the previous status
            // text in place.
            switch (upgradeState_) {
            case EnUpgradeState.STATE_IDLE:
            case EnUpgradeState.STATE_WAIT_USER_INPUT:
            case EnUpgradeState.STATE_UPDATE_PC_SOFTWARE:
                lblStatus.Text = "";
                break;
            case EnUpgradeState.STATE_DOWNLOADING1:
                lblStatus.Text = FsmText.STATUS_DOWNLOADING1;
                break;
            case EnUpgradeState.STATE_DOWNLOADING2:
                lblStatus.Text = FsmText.STATUS_DOWNLOADING2;
                break;
            case EnUpgradeState.STATE_LOADING_FILE:
                lblStatus.Text = FsmText.STATUS_LOADING_FILE;
                break;
            case EnUpgradeState.STATE_CHECKING:
                lblStatus.Text = FsmText.STATUS_CHECKING;
                break;
            case EnUpgradeState.STATE_WRITING_ROM:
                lblStatus.Text = FsmText.STATUS_UPGRADING;
                break;
            case EnUpgradeState.STATE_CHANGING_UPGRADE_MODE:
                lblStatus.Text = FsmText.STATUS_CHANGING_UPGRADE_MODE;
                break;
            }

            lblDebugState.Text = upgradeState_.ToString();

            // Every stored state except idle and PC software update counts as an upgrade in
            // progress, including the invalid-disconnection mark.
            CurrentConfig.isDoingUpgrade = !upgradeState_.Equals(EnUpgradeState.STATE_IDLE) && !upgradeState_.Equals(EnUpgradeState.STATE_UPDATE_PC_SOFTWARE);

            bool isIdle = upgradeState_.Equals(EnUpgradeState.STATE_IDLE);
            // The two upgrade buttons also need an attached device. No button works during a fetch
            // or outside idle.
            Invoke((DelTouchControl)(() => {
                cbxStartupCheck.Enabled = !isGettingInformation_ && isIdle;
                btnCheckUpdate.Enabled = !isGettingInformation_ && isIdle;
                btnDownloadAndUpgrade.Enabled = !isGettingInformation_ && isIdle && FsmUSBComm.isAttached;
                btnUpgradeFromFile.Enabled = !isGettingInformation_ && isIdle && FsmUSBComm.isAttached;
            }));
            Application.DoEvents();
            // False means the state change went through, with no disconnect seen.
            return false;
        }

        //--------------------------------------------------
        // ショートカットの作成・削除
        //--------------------------------------------------
        private void cbxStartupCheck_CheckedChanged(object sender, EventArgs e) {
            // CreateOrDeleteShortcut returns true on failure, so the box is flipped back. That
            // flip raises this handler again. The repeat call returns early when the shortcut's
            // presence already matches the restored value.
            if (CreateOrDeleteShortcut(cbxStartupCheck.Checked)) {//失敗
                cbxStartupCheck.Checked = !cbxStartupCheck.Checked;
            }
            // 起動時確認するか否かを保存
            SavedConfiguration.isEnabledStartUpCheck = cbxStartupCheck.Checked;
        }

        //--------------------------------------------------
        // バージョン情報確認ボタン
        //--------------------------------------------------
        private bool isErrorMessageEnable;
        /// <summary>
        /// Re-enables error messages for this one fetch. It also marks the check as manual, so
        /// AfterGettingUpdateInformation ignores the cancel date and skips the firmware offer. The
        /// button is disabled during a fetch, so the worker is not started twice.
        /// </summary>
        private void CheckUpdate(object sender, EventArgs e) {
            isErrorMessageEnable = true;
            isFirstCheck = false;
            asyncInformationChecker.RunWorkerAsync();
        }

        //--------------------------------------------------
        // ソフトウェアのアップデート
        //--------------------------------------------------
        private bool UpdatePcSoftware() {
            // Sets the backup flag through Invoke, which runs it on the UI thread.
            System.Action<bool> SetBackup = (f) => { IniFile.backup_.value = f; };
            Invoke(SetBackup, true);

            // StartAutoUpdate returns true on failure. In that case the user is told, the tab goes
            // idle, and the form closes only in startup mode.
            if (StartAutoUpdate()) {
                FsmText.ShowInformationMessage(FsmText.MESSAGE_UPDATE_CANCELED, "Data Connection");
                RenewStatus(EnUpgradeState.STATE_IDLE);
                if (isStartUp) {
                    CloseMainForm();
                }
                return true;
            }
            // Once the updater process has started, the main form closes. Both paths return true,
            // so callers stop their own flow.
            CloseMainForm();
            return true;
        }
        //--------------------------------------------------
        // 自動アップデート用Iniの出力
        //--------------------------------------------------
        private void WriteOutIniFileForUpdate() {
            // Builds the ini that the updater reads. The version is written without dots, so
            // "1.2.3" becomes "123".
            IniFileForUpdate.Create();
            IniFileForUpdate.directoryProgramFiles.value = Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath) + @"\";
            IniFileForUpdate.directoryElnozo.value = FsmUpdateInformation.DIRECTORY_ELNOZO;
            IniFileForUpdate.executableName.value = FsmUpdateInformation.EXECUTABLE_NAME;
            IniFileForUpdate.urlUpdateServer.value = urlUpdateServer;
            // Stores the full information URL, including this call's timestamp query.
            IniFileForUpdate.locationUpdateInformation.value = urlUpdateInformation;
            IniFileForUpdate.locationDownloader.value = IniFile.locationDownloader.value;
            IniFileForUpdate.idPcSoftware.value = FsmUpdateInformation.ID_PC_SOFTWARE;
            IniFileForUpdate.remoteDirectory.value = VersionManager.latestPcSoftware.directory;
            IniFileForUpdate.downloadInformationSelnodorFile.value = VersionManager.latestPcSoftware.fileName;
            IniFileForUpdate.newVersion.value = VersionManager.latestPcSoftware.version.Replace(".", "");
            IniFileForUpdate.updateState.value = STATE_AUTO_UPDATE;
        }
        //--------------------------------------------------
        // 自動アップデートプログラムの起動
        //--------------------------------------------------
        private bool StartAutoUpdate() {
            // The ini must exist before the updater is launched with it.
            WriteOutIniFileForUpdate();
            System.Diagnostics.Process autoUpdate = new System.Diagnostics.Process();
            autoUpdate.StartInfo.FileName = Path.Combine(Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath), EXEC_AUTO_UPDATE);
            // Returns true, meaning failure, when the updater executable is not beside the
            // application.
            if (!File.Exists(autoUpdate.StartInfo.FileName))
                return true;
            autoUpdate.StartInfo.Arguments = @"""C:\Elnozo\31Series\DataConnection\fsmdc.ini"" autoupdate";
            // On OS major version 6 the "RunAs" verb asks the shell to start the updater elevated.
            if (isWindows6_x)
                autoUpdate.StartInfo.Verb = OPTION_RUNAS;
            try {
                autoUpdate.Start();
            }
            catch {
                // A failed launch, for example a declined elevation prompt, is reported as
                // failure.
                return true;
            }
            return false;
        }



        //--------------------------------------------------
        // ダウンロードしてアップグレードボタンのメソッド（更新ファイルをネットからダウンロードして転送）
        //--------------------------------------------------
        private void DownloadAndUpgrade(object sender, EventArgs e)
        {
            // Connection and busy checks come first, so nothing changes state for a device that
            // cannot be used.
            if (!FsmUSBComm.isAttached) {
                FsmText.ShowErrorMessage(FsmText.ERROR_SPLICER_NOT_CONNECTED, "Data Connection");
                return;
            }
            if (!FsmUSBComm.isReady) {
                FsmText.ShowErrorMessage(FsmText.ERROR_SPLICER_NOT_READY, "Data Connection");
                return;
            }
            if (FsmUSBComm.CheckTransfer()) {
                FsmText.ShowErrorMessage(FsmText.ERROR_CONNECTION_BUSY, "Data Connection");
                return;
            }
            if (RenewStatus(EnUpgradeState.STATE_CHECKING)) {
                FsmText.ShowErrorMessage(FsmText.ERROR_USB_CONNECTION, "Data Connection");
                return;
            }
            // Information is fetched again only if it has not yet been checked. A true return
            // means the fetch failed.
            if (!VersionManager.isCheckedLatest && VersionManager.GetUpdateInformation(urlUpdateInformation)) {
                FsmText.ShowErrorMessage(FsmText.ERROR_NETWORK_CONNECTION, "Data Connection");
                RenewStatus(EnUpgradeState.STATE_IDLE);
                return;
            }
            // A newer PC software takes priority over firmware. The user can decline it and stop
            // here, or accept it and the application closes for the update.
            if (VersionManager.isNewerPcSoftwareFound && string.CompareOrdinal(VersionManager.lastPcApllicationUpdateDate, IniFile.cancelDate.value) > 0) {
                RenewStatus(EnUpgradeState.STATE_WAIT_USER_INPUT);
                if (!FsmText.ShowQuestionMessage(FsmText.MESSAGE_UPDATE_ITSSELF, FsmText.MESSAGE_NEW_PC_APPLICATION_FOUND)) {
                    RenewStatus(EnUpgradeState.STATE_IDLE);
                    return;
                }
                IniFile.cancelDate.value = VersionManager.latestPcSoftware.date;
                RenewStatus(EnUpgradeState.STATE_UPDATE_PC_SOFTWARE);
                if (UpdatePcSoftware()) {
                    return;
                }
                RenewStatus(EnUpgradeState.STATE_CHECKING);
            }
            // Reads the device's current firmware version if it is not already known. A true
            // return means the request failed.
            if (!VersionManager.isCheckedCurrent && VersionManager.RequestSplicerVersion(pcug_)) {
                FsmText.ShowErrorMessage(FsmText.ERROR_SPLICER_NOT_READY, "Data Connection");
                RenewStatus(EnUpgradeState.STATE_IDLE);
                return;
            }

            // 31Sか
            if (!FsmParam.Is31S()) {
                if (CurrentConfig.userType_ != CurrentConfig.EnUserType.USER_AGENT) {
                    FsmText.ShowErrorMessage(FsmText.ERROR_DIFFERENT_MODEL, "Data Connection"); //ユーザーにはアナウンス終了
                    RenewStatus(EnUpgradeState.STATE_IDLE);
                    return;
                }
                else {
                    if (!FsmText.ShowQuestionMessage(FsmText.MESSAGE_DIFFERENT_MODEL_AND_ASK(), "Data Connection")) {
                        RenewStatus(EnUpgradeState.STATE_IDLE);
                        return;
                    }
                }
            }

            // スプライサーの最新ファームのバージョン確認
            if (!VersionManager.isNewerFirmwareFound) {//最新
                if (RenewStatus(EnUpgradeState.STATE_WAIT_USER_INPUT)) {
                    FsmText.ShowErrorMessage(FsmText.ERROR_USB_CONNECTION, "Data Connection");
                    return;
                }
                if (CurrentConfig.userType_ == CurrentConfig.EnUserType.USER_AGENT) {
                    if (!FsmText.ShowQuestionMessage(FsmText.MESSAGE_NEWER_FIRMWARE_APPLIED, "Data Connection")) { //ユーザーにはアナウンス終了
                        RenewStatus(EnUpgradeState.STATE_IDLE);
                        return;
                    }
                }
                else {
                    FsmText.ShowInformationMessage(FsmText.MESSAGE_COMPARE_VERSION(VersionManager.latestFirmware.version, VersionManager.currentFirmwareVersion), "Data Connection");
                    RenewStatus(EnUpgradeState.STATE_IDLE);
                    return;
                }
            }

            // ここまで来てやっとダウンロード確認をする。
            if (RenewStatus(EnUpgradeState.STATE_WAIT_USER_INPUT)) {
                FsmText.ShowErrorMessage(FsmText.ERROR_USB_CONNECTION, "Data Connection");
                return;
            }
            if (!FsmText.ShowQuestionMessage(FsmText.MESSAGE_BEFORE_FIRMWARE_UPGRADE, "Data Connection")) { //ユーザーにはアナウンス終了
                RenewStatus(EnUpgradeState.STATE_IDLE);
                return;
            }

            // ダウンロード開始（２分ほど時間を要するのでプログレスバーで経過表示）
            if (RenewStatus(EnUpgradeState.STATE_DOWNLOADING1)) {
                FsmText.ShowErrorMessage(FsmText.ERROR_USB_CONNECTION, "Data Connection");
                return;
            }
            // Starts an asynchronous download and returns. The flow continues in
            // webClient_DownloadDataCompleted. The catch covers only errors raised while building
            // the URI or starting the download.
            try {
                StartProgress(0, 100, null);
                webClient.DownloadDataAsync(new Uri(urlUpdateServer + VersionManager.firmwareLocation + urlDummy));
            }
            catch {
                FsmText.ShowErrorMessage(FsmText.ERROR_FILE_DOWNLOAD, "Data Connection");
                RenewStatus(EnUpgradeState.STATE_IDLE);
            }
        }


        //--------------------------------------------------
        // WebClient進捗表示
        //--------------------------------------------------
        private void webClient_DownloadProgressChanged(object sender, System.Net.DownloadProgressChangedEventArgs e) {
            // Feeds the client's percentage into the 0 to 100 bar through the clamping
            // ReportProgress.
            ReportProgress(e.ProgressPercentage);
            Application.DoEvents();
        }

        //--------------------------------------------------
        // ダウンロードしてアップグレードボタン決定後のファームウェアダウンロード
        //--------------------------------------------------
        private void webClient_DownloadDataCompleted(object sender, System.Net.DownloadDataCompletedEventArgs e) {
            // Clears the bar first, so it is reset on every exit path below.
            EndProgress();

            // エラーハンドル
            if (RenewStatus(EnUpgradeState.STATE_CHECKING)) {
                FsmText.ShowErrorMessage(FsmText.ERROR_USB_CONNECTION, "Data Connection");
                return;
            }
            // Error and cancel must be tested before e.Result is read, because that property
            // throws when the operation failed or was cancelled.
            if (e.Error != null || e.Cancelled) {
                FsmText.ShowErrorMessage(FsmText.ERROR_FILE_DOWNLOAD, "Data Connection");
                RenewStatus(EnUpgradeState.STATE_IDLE);
                return;
            }
            // True means the package could not be unpacked. On success the ROM buffer is filled
            // and the upgrade starts.
            if (ExtractAndLoadData(e.Result, true)) {
                FsmText.ShowErrorMessage(FsmText.ERROR_FILE_EXTRACT, "Data Connection");
                RenewStatus(EnUpgradeState.STATE_IDLE);
                return;
            }

            StartUpgrade();
        }


        //--------------------------------------------------
        // ファームまたはファームアップグレード用ファイルを読み込んでアップグレード
        //--------------------------------------------------
        private void UpgradeFromFile(object sender, EventArgs e) {
            // Unlike the download path, this path does not check readiness or fetch the device
            // version. It compares against VersionManager.currentFirmwareVersion as it stands.
            if (!FsmUSBComm.isAttached) {
                FsmText.ShowErrorMessage(FsmText.ERROR_SPLICER_NOT_READY, "Data Connection");
                return;
            }
            if (FsmUSBComm.CheckTransfer()) {
                FsmText.ShowErrorMessage(FsmText.ERROR_CONNECTION_BUSY, "Data Connection");
                return;
            }
            // 31Sか
            if (!FsmParam.Is31S()) {
                if (CurrentConfig.userType_ != CurrentConfig.EnUserType.USER_AGENT) {
                    FsmText.ShowErrorMessage(FsmText.ERROR_DIFFERENT_MODEL, "Data Connection"); //ユーザーにはアナウンス終了
                    RenewStatus(EnUpgradeState.STATE_IDLE);
                    return;
                }
                else {
                    if (!FsmText.ShowQuestionMessage(FsmText.MESSAGE_DIFFERENT_MODEL_AND_ASK(), "Data Connection")) {
                        RenewStatus(EnUpgradeState.STATE_IDLE);
                        return;
                    }
                }
            }

            string pathOfFileSelected;

            // The dialog lists only the selnodor extension. CheckFileExists and CheckPathExists
            // make the dialog itself reject paths that do not exist.
            OpenFileDialog dlgSelectFile = new OpenFileDialog();
            dlgSelectFile.DefaultExt = SELNODOR_FILE_EXTENTION;
            dlgSelectFile.Filter = SELNODOR_FILE_FILTER;
            dlgSelectFile.FilterIndex = 1;
            dlgSelectFile.ReadOnlyChecked = true;
            dlgSelectFile.CheckFileExists = true;
            dlgSelectFile.CheckPathExists = true;
            dlgSelectFile.InitialDirectory = SavedConfiguration.DirectoryFirmware;
            // Moving to user-input state also catches a disconnect that happened before the dialog
            // opens.
            if (RenewStatus(EnUpgradeState.STATE_WAIT_USER_INPUT)) {
                FsmText.ShowErrorMessage(FsmText.ERROR_USB_CONNECTION, "Data Connection");
                return;
            }
            if (!dlgSelectFile.ShowDialog().Equals(DialogResult.OK)) {
                RenewStatus(EnUpgradeState.STATE_IDLE); //戻る
                return;
            }

            pathOfFileSelected = dlgSelectFile.FileName;
            byte[] buffer = null;

            if (RenewStatus(EnUpgradeState.STATE_LOADING_FILE)) {
                FsmText.ShowErrorMessage(FsmText.ERROR_USB_CONNECTION, "Data Connection");
                return;
            }

            // Read errors and unpack failures both end in the same extract error and a return to
            // idle.
            try {
                buffer = System.IO.File.ReadAllBytes(pathOfFileSelected);
                if (ExtractAndLoadData(buffer, true)) {
                    FsmText.ShowErrorMessage(FsmText.ERROR_FILE_EXTRACT, "Data Connection");
                    RenewStatus(EnUpgradeState.STATE_IDLE);
                    return;
                }
            }
            catch {
                FsmText.ShowErrorMessage(FsmText.ERROR_FILE_EXTRACT, "Data Connection");
                RenewStatus(EnUpgradeState.STATE_IDLE);
                return;
            }

            // Remembered only after a successful unpack, so the next dialog opens in this folder.
            SavedConfiguration.DirectoryFirmware = Path.GetDirectoryName(pathOfFileSelected);

            // Versions are compared ordinally, character by character, and an equal version counts
            // as not newer. Ordinal order matches numeric order only when both strings use the
            // same width, as with "1.05" against "1.10".
            if (string.CompareOrdinal(pcug_.newFirmwareVersion, VersionManager.currentFirmwareVersion) <= 0) {
                if (RenewStatus(EnUpgradeState.STATE_WAIT_USER_INPUT)) {
                    FsmText.ShowErrorMessage(FsmText.ERROR_USB_CONNECTION, "Data Connection");
                    return;
                }
                if (CurrentConfig.userType_ == CurrentConfig.EnUserType.USER_AGENT) {
                    if (!FsmText.ShowQuestionMessage(FsmText.MESSAGE_COMPARE_VERSION_AND_ASK(pcug_.newFirmwareVersion, VersionManager.currentFirmwareVersion), "Data Connection")) { //ユーザーにはアナウンス終了
                        RenewStatus(EnUpgradeState.STATE_IDLE);
                        return;
                    }
                    if (!FsmText.ShowQuestionMessage(FsmText.MESSAGE_WARN_OLD_FIRMWARE, "Data Connection")) {
                        RenewStatus(EnUpgradeState.STATE_IDLE);
                        return;
                    }
                }
                else {
                    FsmText.ShowInformationMessage(FsmText.MESSAGE_COMPARE_VERSION(pcug_.newFirmwareVersion, VersionManager.currentFirmwareVersion), "Data Connection");
                    RenewStatus(EnUpgradeState.STATE_IDLE);
                    return;
                }
            }

            if (!FsmText.ShowQuestionMessage(FsmText.MESSAGE_BEFORE_FIRMWARE_UPGRADE, "Data Connection")) //ユーザーにはアナウンス終了
            {
                RenewStatus(EnUpgradeState.STATE_IDLE);
                return;
            }

            StartUpgrade();
        }


        


        //--------------------------------------------------
        // アップグレード開始（アップグレードモード遷移とROM書き込みを開始時のセットにしてメソッド化）
        //--------------------------------------------------
        private void StartUpgrade() {
            // アップグレードモードに遷移
            if (!FsmUSBComm.isUpgradeMode) {
                if (RenewStatus(EnUpgradeState.STATE_CHANGING_UPGRADE_MODE)) {
                    FsmText.ShowErrorMessage(FsmText.ERROR_USB_CONNECTION, "Data Connection");
                    return;
                }
                // Returns true on failure. The state goes back to idle and no write is attempted.
                if (FsmUSBComm.RequestUpgradeMode()) {
                    FsmText.ShowErrorMessage(FsmText.ERROR_REQUEST_UPGRADE_MODE, "Data Connection");
                    RenewStatus(EnUpgradeState.STATE_IDLE);
                    return;
                }
            }
            // ROM書き込みを開始
            StartUpgradeSplicer();
        }


        //--------------------------------------------------
        // ロードした解凍ファイルをファームアップグレード用のバイナリロード関数に投入
        //--------------------------------------------------
        private bool ExtractAndLoadData(byte[] buffer, bool isNewData) {
            // Holds up to eight section start offsets and sizes from the package's table.
            int[] tempStartData = new int[8]; // Sセクション読込
            int[] tempSizeOfData = new int[8]; // Sセクション読込
            int i, j;
            int offset;

            int startPage = 0;

            // 使ったら書く。
            for (i = 0; i < 8; i++) {
                Pcug.startData[i] = -1;
                Pcug.offsetAdd[i] = 0xffffffff;
                tempStartData[i] = -1;
                tempSizeOfData[i] = 0;
            }

            byte[] ExpandBuffer;

            // A null buffer or one shorter than two bytes cannot hold the two-byte header written
            // next.
            if (buffer == null || buffer.Length < 2)
                return true;

            // Sセクション用圧縮解凍ヘッダ
            buffer[0] = 0x1F;
            buffer[1] = 0x8B;

            // 読み込んだ圧縮データ展開
            if (SELNODORFileHandler.GZipDecompress(buffer, out ExpandBuffer))
                return true;
            // The table header needs 4 bytes of section count plus 32 skipped bytes.
            if (ExpandBuffer == null || !IsInRange(ExpandBuffer, 0, 4 + 32))
                return true;

            // Called only after decompression succeeded and the header fits.
            pcug_.EnableROMBuffer(true);

            j = 0;
            // セクション１のオフセットを結合
            int numberOfSection = (ExpandBuffer[0] + ExpandBuffer[1] * 0x100 + ExpandBuffer[2] * 0x10000 + ExpandBuffer[3] * 0x1000000);
            j += 4;  // read point を進める

            j += 32; // 意味不明な３２バイト空間を飛ばす			

            // The count must fit the eight slots. Zero sections pass and load nothing.
            if (numberOfSection < 0 || numberOfSection > tempStartData.Length)
                return true;

            // Each table entry is 44 bytes: start offset, size and target address at 4 bytes each,
            // then a 32-byte name. With two sections, the entries start at byte 36 and byte 80.
            for (i = 0; i < numberOfSection; i++) {
                if (!IsInRange(ExpandBuffer, j, 8))
                    return true;
                // データポインタを結合
                tempStartData[i] = ExpandBuffer[j] + ExpandBuffer[j + 1] * 0x100 + ExpandBuffer[j + 2] * 0x10000 + ExpandBuffer[j + 3] * 0x1000000;
                j = j + 4;  // read point を進める

                // データサイズを結合
                tempSizeOfData[i] = ExpandBuffer[j] + ExpandBuffer[j + 1] * 0x100 + ExpandBuffer[j + 2] * 0x10000 + ExpandBuffer[j + 3] * 0x1000000;
                // A zero size ends the table early, before the rest of that entry is read.
                if (tempSizeOfData[i] == 0)
                    break;
                // Values that wrapped negative from a high top byte are rejected here.
                if (tempStartData[i] < 0 || tempSizeOfData[i] < 0)
                    return true;
                j = j + 4; // read point を進める

                if (!IsInRange(ExpandBuffer, j, 4 + 32))
                    return true;
                // Computed in unsigned arithmetic, so a top byte of 0x80 or more gives a large
                // positive address rather than a negative one.
                Pcug.offsetAdd[i] = ExpandBuffer[j] + ExpandBuffer[j + 1] * 0x100u + ExpandBuffer[j + 2] * 0x10000u + ExpandBuffer[j + 3] * 0x1000000u;
                j = j + 4;

                //ファームバージョン取得
                if (i == 0) {
                    pcug_.newMotFirmware.version = "";//force.
                    for (offset = 0; offset < 32; offset++) {
                        char c = (char)ExpandBuffer[j + offset];
                        if (c.Equals('\0') || c.Equals(' '))
                            break;
                        pcug_.newMotFirmware.version += c; 
                    }
                    pcug_.newMotFirmware.version.TrimEnd();
                }

                // データ名称：３２バイトはバイパス
                j = j + 32;
            }

            // ロードするすべてのデータサイズを確認する	
            int totalLengthOfData = tempSizeOfData[0] + tempSizeOfData[1] + tempSizeOfData[2] + tempSizeOfData[3] + tempSizeOfData[4] + tempSizeOfData[5] + tempSizeOfData[6] + tempSizeOfData[7];

            // 一部の入り
            for (i = 0; i < numberOfSection; i++) {
                if (tempSizeOfData[i] == 0)
                    break;
                Pcug.startData[i] = startPage;
                int index = startPage * 0x1000;
                int readPointOfExpandeBuffer = tempStartData[i];
                int lengthOfSection = tempSizeOfData[i];
                if (!IsInRange(ExpandBuffer, readPointOfExpandeBuffer, lengthOfSection))
                    return true;
                // The destination must lie inside WriteROMData. This also rejects a negative
                // index.
                if (index < 0 || index > Pcug.WriteROMData.Length - lengthOfSection)
                    return true;
                for (offset = 0; offset < lengthOfSection; offset++) {
                    Pcug.WriteROMData[index + offset] = ExpandBuffer[readPointOfExpandeBuffer];
                    readPointOfExpandeBuffer++;
                }
                // For example, a first section of size 0x3000 occupies pages 0 to 2, so the next
                // section starts at page 3, which is index 0x3000.
                startPage += (tempSizeOfData[i] / 0x1000);
            }

            // The recorded length is the sum of the section sizes, not the end of the last page.
            Pcug.WriteROMDataLength = totalLengthOfData;
            return false;
        }

        /// <summary>
        /// Written as start &lt;= Length - count so that start + count cannot overflow. For a
        /// length of 100, start 60 with count 40 passes, and count 41 fails.
        /// </summary>
        private static bool IsInRange(byte[] data, int start, int count) {
            return start >= 0 && count >= 0 && start <= data.Length - count;
        }

        //--------------------------------------------------------------
        // Pcugファームウェアアップグレード
        //--------------------------------------------------------------
        private void StartUpgradeSplicer() {
            // Returns true when the transfer cannot start. The tab then goes idle without writing.
            if (FsmUSBComm.StartTransfer()) {//接続監視に切断を通知？？
                RenewStatus(EnUpgradeState.STATE_IDLE);
                return;//--------->
            }
            //転送の開始

            // エラーがなければWRITING_ROMに遷移
            if (RenewStatus(EnUpgradeState.STATE_WRITING_ROM))
                return;

            // Runs the whole ROM write on the calling thread. The progress callbacks pump messages
            // through DoEvents. A true result means the write failed.
            bool result = pcug_.DoUpgrade();

            // The transfer is released right after the write, before either outcome is reported.
            FsmUSBComm.EndTransfer(); // Attach-Detachで取得しているので、プログラムとして不整合になる。
            if (result) {
                FsmText.ShowErrorMessage(FsmText.ERROR_FAILED_UPGRADING_FIRMWARE, "Data Connection");
                EndProgress();
                RenewStatus(EnUpgradeState.STATE_IDLE);
                return;//----->
            }
            

            // The success message is shown in user-input state. The restart request is then sent
            // in checking state, and each step also aborts on a disconnect.
            if (RenewStatus(EnUpgradeState.STATE_WAIT_USER_INPUT))
                return;
            FsmText.ShowInformationMessage(FsmText.MESSAGE_UPDATE_SUCCEED_AND_RESTART, "Data Connection");

            if (RenewStatus(EnUpgradeState.STATE_CHECKING))
                return; //仕方ないので。

            pcug_.RequestRestart();             //リブートを投げる
            RenewStatus(EnUpgradeState.STATE_IDLE);
        }

        //--------------------------------------------------
        // スタートアップにショートカットを作成・削除
        //--------------------------------------------------
        private bool CreateOrDeleteShortcut(bool isCreateShortcut) {
            // Reads the all-users startup folder from the machine-wide shell folders key.
            RegistryKey regKey = Registry.LocalMachine.OpenSubKey(STARTUP_REGISTRY_PATH, false);
            string pathOfStartup = regKey.GetValue(@"Common Startup", null).ToString();
            if (regKey != null) regKey.Close();
            // Nothing to do when the shortcut's presence already matches the request. This returns
            // false, meaning success.
            if (File.Exists(pathOfStartup + SHORTCUT_NAME) == isCreateShortcut)
                return false;


            System.Diagnostics.Process createShortcutProcess = new System.Diagnostics.Process();
            createShortcutProcess.StartInfo.FileName = Path.Combine(Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath), EXEC_CREATE_SHORTCUT);
            // The helper gets four quoted arguments: the startup folder, the shortcut name, this
            // executable's path, and "true" to create or "false" to delete.
            createShortcutProcess.StartInfo.Arguments = "\"" + pathOfStartup + "\" \"" + SHORTCUT_NAME + "\" \"" + Application.ExecutablePath + "\" \"" + (isCreateShortcut ? "true" : "false") + "\"";
            if (isWindows6_x)
                createShortcutProcess.StartInfo.Verb = OPTION_RUNAS;

            try {
                createShortcutProcess.Start();
                // Waits for the helper so the shortcut state is settled before returning. Its exit
                // code is not read, so false means only that the helper ran.
                createShortcutProcess.WaitForExit();
            }
            catch {
                return true;
            }
            return false;
        }

    }//class
}
