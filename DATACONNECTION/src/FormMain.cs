/*
 * Runs the main window of the data connection tool. It builds a tab control from three tab forms
 * and follows USB attach and detach events from FsmUSBComm, showing the link state in the status
 * bar. It also writes unhandled exceptions to encrypted log files. An attach event starts a
 * one-second timer that keeps calling FsmParam.GetInformation until it returns false or the retry
 * budget runs out, and only then sets FsmUSBComm.isReady. Much of the state lives in static
 * members of CurrentConfig, FsmUSBComm, FsmParam and VersionManager, which these handlers read and
 * reset.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Windows.Forms;

using Usb30;

namespace DATACONNECTION
{
    public partial class FormMain : Form
    {
        /// <summary>
        /// Only the first real command-line argument is compared with this value. When it matches,
        /// the window starts minimized and the SetStartup delegate is run.
        /// </summary>
        const string    STARTUP_ARGUMENT        = 
                                    "StartupCheck";
        /// <summary>
        /// Used both as the header line inside each log entry and as the name of the log subfolder
        /// under CurrentConfig.workDir_.
        /// </summary>
        const string    DIRECTORY_ERROR_LOG     =
                                    "ErrorLog";
        /// <summary>
        /// Turned into ASCII bytes and passed to RC4.Encrypt with the log text.
        /// </summary>
        const string    ENCRYPT_KEY             =
                                    "F12883A0";
        /// <summary>
        /// This is the start value of usbRetryCount_. Because the tick handler tests the count
        /// before it decrements, 31 ticks can query the device and the 32nd reports a connection
        /// error.
        /// </summary>
        const int       USB_MAX_RETRY_COUNT     =
                                    30;
        const int       USB_RETRY_TIMER_INTERVAL =
                                    1000; // [ms]


        /// <summary>
        /// Built in code rather than in the designer. FormMain_Resize places it below the menu.
        /// </summary>
        TabControl          tabControl_;
        System.Windows.Forms.Timer attachTimer_;
        /// <summary>
        /// Counts down in attachTimer_Tick and is reset to USB_MAX_RETRY_COUNT on every attach.
        /// </summary>
        int                 usbRetryCount_;


        /// <summary>
        /// Static delegates that the constructor and ShowPasswordForm call without a null check, so
        /// something must assign them before those paths run.
        /// </summary>
        public static DelSetStartup     SetStartup;
        public static DelShowSecret     ShowSecret;


        /// <summary>
        /// Set by Alt+Shift+K and cleared by Alt+Shift+P, before any password prompt and whatever
        /// its result.
        /// </summary>
        public static bool kkm_mode;


        void InitializeApplication()
        {
            // Each start begins as a normal user, so the agent shortcut in FormMain_KeyDown only
            // applies once something else changes userType_.
            CurrentConfig.userType_ = CurrentConfig.EnUserType.USER_NORMAL;

            FileIO      .CreateDirectory        ();
            IniFile     .Create                 ();
            FsmParam    .DefineAllParametersFromFile();
        }


        private void Application_ThreadException(object sender, ThreadExceptionEventArgs e)
        {
            this.HandleException(e.Exception);
        }
        private void FormMain_UnhandledException(object sender, UnhandledExceptionEventArgs e)
        {
            this.HandleException((Exception)e.ExceptionObject);
        }
        /// <summary>
        /// Builds a plain-text report and encodes it as UTF-16, so every character becomes two
        /// bytes. It encrypts those bytes and writes each one as two hex digits. The file is named
        /// after the current second, so a second exception in the same second replaces that file.
        /// Any failure while writing is swallowed, and the finally block still shows the error box
        /// to the user.
        /// </summary>
        private void HandleException(Exception e)
        {
            DateTime now_time = DateTime.Now;
            try
            {
                string s = "[" + DIRECTORY_ERROR_LOG + "]" + Environment.NewLine;
                s += "DateTime= " + now_time.ToString("yyyy-MM-dd HH:mm:ss") + Environment.NewLine;
                s += "OS= " + Environment.OSVersion.Version.ToString() + (Environment.Is64BitOperatingSystem ? " (64bit)" : " (32bit)") + Environment.NewLine;
                s += "SoftwareVersion= " + Application.ProductVersion.ToString() + Environment.NewLine;
                s += Environment.NewLine;
                s += "Message: " + e.Message.ToString() + Environment.NewLine;
                s += Environment.NewLine;
                s += "######## Exception Text ########" + Environment.NewLine;
                s += e.StackTrace.ToString();

                byte[] byte_list = Encoding.Unicode.GetBytes(s);
                byte[] byte_encrypt_list = RC4.Encrypt(Encoding.ASCII.GetBytes(ENCRYPT_KEY), byte_list);


                string dir_log = CurrentConfig.workDir_ + @"\" + DIRECTORY_ERROR_LOG;
                if (Directory.Exists(dir_log) == false) Directory.CreateDirectory(dir_log);
                string file_path = dir_log + @"\" + now_time.ToString("yyyyMMdd_HHmmss") + ".log";

                using (StreamWriter sw = new StreamWriter(file_path))
                {
                    foreach (byte b in byte_encrypt_list)
                    {
                        sw.Write(b.ToString("X2"));
                    }
                }
            }
            catch { }
            finally
            {
                MessageBox.Show(FsmText.ERROR_UNEXPECTED, "Data Connection",
                   MessageBoxButtons.OK, MessageBoxIcon.Stop);
            }
        }

        /// <summary>
        /// Exception hooks are attached first so that failures in the later setup steps are logged.
        /// InitializeApplication runs IniFile.Create before the language setting is read from
        /// IniFile.language.
        /// </summary>
        public FormMain()
        {
            Application.ThreadException += new ThreadExceptionEventHandler(Application_ThreadException);
            Thread.GetDomain().UnhandledException += FormMain_UnhandledException;
            CurrentConfig.currentCulture = System.Globalization.CultureInfo.CurrentCulture;

            InitializeApplication();

            InitializeComponent();

            FsmText.OverrideLanguageConfiguration(IniFile.language.value);

            // AttachUsbOnNormalMode goes to detachOnNormalMode, which acts only on detach.
            // AttachUsbFirst goes to attachOnNormalMode, which starts the information polling.
            FsmUSBComm.AttachUsbOnNormalMode += new DelUsbAttach(detachOnNormalMode);
            FsmUSBComm.AttachUsbFirst        += new DelUsbAttach(attachOnNormalMode);
            FsmUSBComm.AttachUsbOnPcugMode   += new DelUsbAttach(attachOnUpgradeMode);

            Text                     = FsmText.APPLICATION_NAME_WITH_VERSION;
            helpToolStripMenuItem_   .Text  = FsmText.TITLE_HELP_TOOL_STRIP_MENU_ITEM;
            instructionToolStripMenuItem_.Text  = FsmText.TITLE_INSTRUCTION_TOOL_STRIP_MENU_ITEM;
            instructionToolStripMenuItem_.Click += new EventHandler(InstructionToolStripMenuItem_Click);
            Resize += FormMain_Resize;
            KeyDown += FormMain_KeyDown;
            FormClosing += FormMain_FormClosing;

            lblConnectionStatus.Font = FsmText.FONT_LABEL_DEFAULT;

            tabControl_ = new TabControl();
            tabControl_.SizeMode = TabSizeMode.Fixed;
            tabControl_.Font = FsmText.FONT_TAB_CAPTION;
            tabControl_.SelectedIndexChanged += StopLiveVideo;
            this.Controls.Add(tabControl_);

            attachTimer_ = new System.Windows.Forms.Timer();
            attachTimer_.Interval = USB_RETRY_TIMER_INTERVAL;
            attachTimer_.Tick += new EventHandler(attachTimer_Tick);

            // Tab order follows call order. The upgrade tab gets SelectTab and CloseForm so it can
            // switch tabs and close the window through Invoke.
            AddMainPanelToTabPage(new TabFormMemory());
            AddMainPanelToTabPage(new TabFormParameter());
            TabFormUpgrade form = new TabFormUpgrade(SelectTab, CloseForm);   // Pass parameter
            AddMainPanelToTabPage(form);

            // GetCommandLineArgs puts the program path at index 0, so args[1] is the first
            // argument the user passed.
            string[] args = Environment.GetCommandLineArgs();
            if (args.Length >= 2 && args[1].Equals(STARTUP_ARGUMENT))
            {
                WindowState = FormWindowState.Minimized;
                SetStartup();
            }
        }


        /******************************************************************
         *
         * Fuctions that are called while starting formMain
         *
         ******************************************************************/
        private void FormMain_Load(object sender, EventArgs e)
        {
            // Runs in Load rather than the constructor because it needs the window handle. The
            // resize call then lays out the tab control once all tabs exist.
            FsmUSBComm.Initialize(this.Handle);                             // Start monitoring messages from system
            FormMain_Resize(null, null);
            RenewStatus(FsmText.LABEL_DESCONNECT, Color.Gray);

            CleanAfterUpdate();
        }
        /// <summary>
        /// Delete files used to updating firmware.
        /// </summary>
        void CleanAfterUpdate()
        {
            // The match on DataConnection31.exe is a substring test on the full path, while
            // Downloader.exe must match exactly. An exception stops the loop silently, but the
            // update ini file is still created and cleared afterwards.
            String filesPath = CurrentConfig.workDir_ + @"\";
            try
            {
                foreach (String fileName in Directory.GetFiles(filesPath))
                {
                    if (fileName.IndexOf(@"DataConnection31.exe") >= 0
                        || fileName == Path.Combine(filesPath, @"Downloader.exe"))
                    {
                        File.Delete(fileName);
                    }
                }
            }
            catch { }
            IniFileForUpdate.Create();
            IniFileForUpdate.DeleteAll();
        }

        void attachOnNormalMode(bool isAttached)
        {
            // The timer is stopped before anything else so that a pending tick from an earlier
            // attach cannot run alongside a new one.
            attachTimer_.Stop();

            if (isAttached)
            {
                RenewStatus(FsmText.LABEL_GETTING_INFORMATION, Color.Blue);

                usbRetryCount_ = USB_MAX_RETRY_COUNT;
                attachTimer_.Interval = USB_RETRY_TIMER_INTERVAL;
                attachTimer_.Start();
            }
            else    // ON ⇒ OFF
            {
                FsmUSBComm.isReady = false;
                VersionManager.SetCurrentFirmwareVersion("");
                VersionManager.SetModelName("");

                // Invoke runs the label update on the UI thread, so the event can arrive from
                // another thread.
                Invoke((DelTouchControl)(() =>
                {
                    RenewStatus(FsmText.LABEL_DESCONNECT, Color.Gray);
                    lblSplicerInformation.Text = "";
                    Application.DoEvents();
                }));
            }
        }

        /// <summary>
        /// Used when no-PCUG mode
        /// </summary>
        /// <param name="isAttached"></param>
        void detachOnNormalMode(bool isAttached)
        {
            // Attach events are ignored here. Only a detach clears the stored device information,
            // the version data and the ready flag.
            if (isAttached)
            {
                return;
            }

            attachTimer_.Stop();
            FsmParam.ClearInformation();

            FsmUSBComm.isReady = false;
            VersionManager.SetCurrentFirmwareVersion("");
            VersionManager.SetModelName("");

            Invoke((DelTouchControl)(() =>
            {
                RenewStatus(FsmText.LABEL_DESCONNECT, Color.Gray);
                lblSplicerInformation.Text = "";
                Application.DoEvents();
            }));
        }

        private void attachTimer_Tick(object sender, EventArgs e)
        {
            attachTimer_.Stop();

            // Example: the count starts at 30. A tick with 0 passes the test and leaves -1, and
            // the next tick sees -1 < 0, resets the link and stops for good with a red error
            // label.
            if (usbRetryCount_-- < 0)
            {
                FsmUSBComm.ResetConnection();
                RenewStatus(FsmText.LABEL_ERROR_CONNECTION, Color.Red);
                return;
            }

            // A true result is treated as not ready yet. The link is reset and another tick is
            // scheduled, using up one retry.
            if (FsmParam.GetInformation() == true)
            {
                FsmUSBComm.ResetConnection();
                attachTimer_.Start();
                return;
            }

            VersionManager.SetModelName(FsmParam.modelName);
            VersionManager.SetCurrentFirmwareVersion(FsmParam.firmVersion);

            // Initial values are pulled from the device only when CheckNewDefinition reports a new
            // model and firmware pair.
            if (FsmParam.CheckNewDefinition(VersionManager.modelName, VersionManager.currentFirmwareVersion) == true)
            {
                FsmParam.UpdateInitialValuesFromSplicer(VersionManager.modelName);
            }

            // Label which represents model name and serial number on the right-bottom in the form.
            Invoke((DelTouchControl)(() =>
            {
                //Product Name Register
                String strLabel = FsmText.FormatSplicerInforomation(FsmParam.modelNameFPL, FsmParam.firmVersion, FsmParam.serialNum);
                RenewStatus(FsmText.LABEL_CONNECT + "      " + strLabel, Color.Blue);
                Application.DoEvents();
            }));

            // isReady is set only after the model, version and status label are updated, so
            // listeners of the raised event see complete information.
            FsmUSBComm.isReady = true;
            FsmUSBComm.RaiseAttachAndDetachEvent(true);
            FsmUSBComm.ShowMessageIfImproperModel();
        }

        void attachOnUpgradeMode(bool isAttached)
        {
            string              msg;
            Color               color;

            if (isAttached)
            {
                msg     = FsmText.LABEL_CONNECT_UPGRADE_MODE;
                color   = Color.Blue;
            }
            else
            {
                msg     = FsmText.LABEL_DESCONNECT;
                color   = Color.Gray;
            }

            Invoke((DelTouchControl)(() =>
            {
                RenewStatus(msg, color);
            }));

            // In upgrade mode there is no information polling. Readiness simply follows the attach
            // state.
            FsmUSBComm.isReady = isAttached;
            Application.DoEvents();
        }



        /******************************************************************
         *
         * Events relating to the top menu
         *
         ******************************************************************/
        void InstructionToolStripMenuItem_Click(object sender, EventArgs e)
        {
            string reDir = Path.GetDirectoryName(Application.ExecutablePath);
            string manualPath = Path.Combine(reDir, FsmText.INSTRUCTION_MANUAL_NAME);
            // Nothing happens when the manual file is missing next to the executable.
            if (File.Exists(manualPath))
            {
                System.Diagnostics.Process.Start(manualPath);
            }
        }

        public void FormMain_Resize(object sender, EventArgs e)
        {
            // Example: with a menu item 22 pixels high, the tabs start at y = 26. The control is
            // 12 pixels narrower and 86 pixels shorter than the window. Three tabs in a
            // 1016-pixel-wide control get (1016 - 4) / 3 = 337 pixels each.
            tabControl_.Location = new Point(0, 4 + helpToolStripMenuItem_.Height);
            tabControl_.Size = this.Size + new Size(-12, -(4 + helpToolStripMenuItem_.Height + 60));
            // This guard avoids dividing by zero while no tab has been added yet.
            if (tabControl_.TabCount != 0)
            {
                tabControl_.ItemSize = new Size((tabControl_.Width - 4) / tabControl_.TabCount, 28);
            }
        }

        void SelectTab(TabPage tabpage)
        {
            this.Invoke((DelTouchControl)(() =>
            {
                tabControl_.SelectedTab = tabpage;
            }));
        }

        void CloseForm()
        {
            this.Invoke((DelTouchControl)(() =>
            {
                Close();
            }));
        }

        void LockTabSelect(bool islocked)
        {
            // Disables the whole tab control, which also blocks input to the page contents.
            tabControl_.Enabled = !islocked;
        }



        /******************************************************************
         *
         * Control event
         *
         ******************************************************************/
        private void FormMain_KeyDown(object sender, KeyEventArgs e)
        {
            // These keys reach the form because KeyPreview is on in the designer. Every other key
            // leaves the state unchanged.
            if (e.Alt && e.Shift && e.KeyCode.Equals(Keys.P))
            {
                kkm_mode = false;
            }
            else if (e.Alt && e.Shift && e.KeyCode.Equals(Keys.K))
            {
                kkm_mode = true;
            }
            else
            {
                return;
            }

            // If he is a factory technician, since the password is not required prompt
            if (CurrentConfig.userType_.Equals(CurrentConfig.EnUserType.USER_AGENT))
            {
                return;
            }

            ShowPasswordForm();
        }

        void ShowPasswordForm()
        {
            FormPassword formPassword = new FormPassword();
            DialogResult dialogResult = formPassword.ShowDialog();
            if (dialogResult.Equals(DialogResult.OK))
            {
                // ShowSecret runs only when the password dialog returns OK.
                ShowSecret();
            }
        }


        void StopLiveVideo(object sender, EventArgs e)
        {
            // Any change of tab turns the live-video flag off.
            FsmUSBComm.isVideoOn = false;
        }



        /******************************************************************
         *
         * External functions
         *
         ******************************************************************/
        public void AddMainPanelToTabPage(Form form)
        {
            // The form must implement ITabPanel, otherwise the cast throws. A panel already
            // present in any tab is not added again, compared by reference.
            TabPageForTabWindow tab = new TabPageForTabWindow(form.Text, ((ITabPanel)form).mainPanel);
            foreach (TabPageForTabWindow tmp in tabControl_.TabPages)
            {
                if (tab.mainPanel == tmp.mainPanel) return;
            }

            // The form is shown minimized and then hidden, which creates its controls without
            // showing a window. Its panel is then moved into the tab page, and the hidden form
            // keeps a link to that tab.
            form.WindowState = FormWindowState.Minimized;
            form.Show();
            form.Visible = false;
            tab.BorderStyle = BorderStyle.None;

            form.Controls.Remove(tab.mainPanel);
            tab.mainPanel.Dock = DockStyle.Fill;
            tab.Controls.Add(tab.mainPanel);
            ((ITabPanel)form).tabPage = tab;
            tabControl_.TabPages.Add(tab);
        }

        void FormMain_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Closing is refused while an upgrade is in progress. If the close was cancelled for
            // any reason, USB monitoring is left running.
            if (CurrentConfig.isDoingUpgrade == true)
            {
                FsmText.ShowInformationMessage(FsmText.MESSAGE_UPGRADING, "Data Connection");
                e.Cancel = true;
            }
            if (e.Cancel == true) return;

            FsmUSBComm.Uninitialize();
        }

        class TabPageForTabWindow : TabPage
        {
            Panel mainPanel_;
            public Panel mainPanel { get { return mainPanel_; } }

            public TabPageForTabWindow(string title, Panel _mainPanel) : base(title)
            {
                mainPanel_ = _mainPanel;
            }
        }

        private void RenewStatus(string statusLabel, object labelColor = null)
        {
            lblConnectionStatus.Text = statusLabel;
            // The color is applied only when a Color is passed. Null or any other type keeps the
            // current foreground color.
            if (labelColor != null && labelColor.GetType() == typeof(Color))
            {
                lblConnectionStatus.ForeColor = (Color)labelColor;
            }
        }

    }
}
