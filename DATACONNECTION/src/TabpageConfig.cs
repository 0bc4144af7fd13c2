/*
 * A tab page that sends three kinds of requests to a USB-attached device: a 40-character unlock
 * password, a free-text command whose reply is shown in the page, and a two-part configuration
 * upload. Before the configuration is sent, the device's model and serial are queried and compared
 * with values stored through GetOpenDataForSending. The upload then runs on a BackgroundWorker and
 * reports progress through delegates taken from the parent. An atomic flag marks when a transfer
 * is in progress, and USB attach events together with ButtonEnable control which buttons can be
 * used.
 */
using System;
using System.Threading;
using System.Windows.Forms;

namespace DATACONNECTION
{
    internal class TabpageConfig : TabPage, ITabPanel
    {
        public delegate void CompleatedThread(bool flag);

        private void OnDownloadCompleated()
        {
        }

        private void OnUploadCompleated()
        {
        }

        private System.ComponentModel.BackgroundWorker backGroundConfig;

        //モデル名＆シリアル番号照合用
        public string OPModel;
        public string OPSerial;

        public DelStartProgress progressStart;
        public DelReportProgress progressUpdate;
        public DelEndProgress progressEnd;

        //TabPage用変数
        System.Windows.Forms.TabPage tabPage_;

        /// <summary>
        /// Backing value for IsTransferring, holding 0 or 1, so the UI thread and the worker thread
        /// read and write it atomically through Interlocked.
        /// </summary>
        private long _TransferStatusValue;

        public TabpageConfig(TabFormParameter parent)
        {
            InitializeComponent();

            // フォームイベント
            btnUnlock.Click += new System.EventHandler(this.btnUnlock_Click);
            btnConfig.Click += new System.EventHandler(this.btnConfig_Click);
            btnCommand.Click += new System.EventHandler(this.btnCommand_Click);

            backGroundConfig = new System.ComponentModel.BackgroundWorker();
            backGroundConfig.DoWork += new System.ComponentModel.DoWorkEventHandler(this.backGroundConfig_DoWork);
            backGroundConfig.ProgressChanged += new System.ComponentModel.ProgressChangedEventHandler(this.backGroundConfig_ProgressChanged);
            backGroundConfig.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(this.backGroundConfig_RunWorkerCompleted);

            // TabPage Resize
            this.Resize += new System.EventHandler(this.TabpageConfig_Resize);
            // Called once with null arguments so the panel fits the page before any real Resize
            // event.
            this.TabpageConfig_Resize(null, null);

            // USB Attach/Detach Event
            FsmUSBComm.AttachUsbOnNormalMode += new DelUsbAttach(this.attachOnNormalMode);
            // Both attach events go to one handler, so the first attach and later attaches set the
            // buttons the same way.
            FsmUSBComm.AttachUsbFirst += new DelUsbAttach(this.attachOnNormalMode);

            // set progressbar event
            progressStart += parent.ProgressBarStart;
            progressUpdate += parent.ProgressBarUpdate;
            progressEnd += parent.ProgressBarEnd;

            //モデル名＆シリアル番号初期化
            OPModel = "";
            OPSerial = "";
        }

        private void TabpageConfig_Resize(object sender, EventArgs e)
        {
            System.Drawing.Size size = this.Size;
            // The panel is the page size less 2 wide and 38 high; for example, a 689x300 page
            // gives a 687x262 panel.
            size.Width = size.Width - 2;
            size.Height = size.Height - 38;
            this.pnlMain.Size = size;
        }

        #region ITabPage

        /// TabPage Main Panel
        public Panel mainPanel { get { return this.pnlMain; } }

        /// TabPage
        public TabPage tabPage
        {
            set { this.tabPage_ = value; }
        }
        #endregion

        #region implements IfTransfer

        public Boolean IsTransferring
        {
            get
            {
                return Interlocked.Read(ref this._TransferStatusValue) == 1;
            }
            set
            {
                long writeValue = value ? 1 : 0;
                Interlocked.Exchange(ref this._TransferStatusValue, writeValue);
            }
        }

        #endregion

        #region USBイベント
        /// <summary>
        /// Attaching or detaching always disables the config button; only ButtonEnable turns it
        /// back on.
        /// </summary>
        private void attachOnNormalMode(bool isAttached)
        {
            btnUnlock.Enabled = isAttached;
            btnConfig.Enabled = false;
        }
        #endregion

        #region private functions
        /// <summary>
        /// The config button becomes usable only when sw is true and FsmParam.ConfigCheck() also
        /// passes, so a missing configuration keeps it disabled.
        /// </summary>
        public void ButtonEnable(bool sw)
        {
            btnUnlock.Enabled = sw && FsmUSBComm.isAttached;
            btnConfig.Enabled = sw && FsmParam.ConfigCheck();
        }

        #endregion

        private void btnUnlock_Click(object sender, EventArgs e)
        {
            String PassWord = txtBoxPW.Text;

            // The password must be exactly 40 characters; any other length refocuses the box and
            // nothing is sent.
            if (PassWord.Length != 40)
            {
                txtBoxPW.Focus();
                FsmText.ShowErrorMessage(FsmText.ERROR_INPUT, "Data Connection");
            }
            else
            {
                //パスワード送信
                IsTransferring = true;

                // A true return is handled as the device not being ready, the same convention the
                // upload worker uses.
                if (FsmUSBComm.SendTextAndReceiveResponse("!BPSLC|" + PassWord, 1000))
                {
                    MessageBox.Show(FsmText.ERROR_SPLICER_NOT_READY);
                }

                IsTransferring = false;

            }
        }

        private void btnCommand_Click(object sender, EventArgs e)
        {
            String cmd = textSend.Text;

            if (cmd.Length == 0)
            {
                textSend.Focus();
                FsmText.ShowErrorMessage(FsmText.ERROR_INPUT, "Data Connection");
                return;
            }

            // This runs on the UI thread and can block it for up to the 1000 ms timeout; a null
            // reply is shown as "[NAK]".
            String retStr = FsmUSBComm.SendTextAndReceiveText(cmd, 1000, 0);   // Time out is 1000ms
            if (retStr == null)
                retStr = "[NAK]";
            textReceive.Text = retStr;
        }

        private void btnConfig_Click(object sender, EventArgs e)
        {
            // With either buffer missing there is nothing to upload, so the button is disabled
            // until ButtonEnable is called again.
            if (FsmParam.SecretBytBuf == null || FsmParam.FluidBytBuf == null)
            {
                FsmText.ShowErrorMessage(FsmText.ERROR_READ_CONFIG, "Data Connection");
                btnConfig.Enabled = false;
                return;
            }

            //モデル名＆シリアル番号のチェック
            String Cmd = "=INF";
            Cmd += "|MODELNAME";
            Cmd += "|SERNUM";

            String rret = FsmUSBComm.SendTextAndReceiveText(Cmd, 3000, 0);

            //モデル名＆シリアル番号照合
            if ((rret == null) || (rret == ""))
            {
                MessageBox.Show(FsmText.LABEL_ERROR_CONNECTION);
                return;
            }
            else
            {
                // The reply must have at least three '|'-separated fields, with the second and
                // third of the form name=value; for example, "=INF|MODELNAME=A|SERNUM=B" gives
                // model "A" and serial "B".
                String[] req = rret.Split('|');

                String[] OPModelTr = req[1].Split('=');
                String[] OPSerialTr = req[2].Split('=');

                // Three cases are accepted: model and serial both match; the model is "UNKNOWN"
                // and the serial is all spaces; or the model matches and the serial is all spaces.
                if(((OPModelTr[1] == OPModel) && (OPSerialTr[1] == OPSerial)) ||
                    ((OPModelTr[1] == "UNKNOWN") && (OPSerialTr[1] == "                ")) ||
                    ((OPModelTr[1] == OPModel) && (OPSerialTr[1] == "                ")))
                {

                    // Confing転送
                    IsTransferring = true;
                    ButtonEnable(false);
                    // Opens the parent's progress bar with a range from 0 to 100 before the worker
                    // starts.
                    this.Invoke(progressStart, 0, 100, "[ Config ] " + FsmText.STATUS_SENDING);
                    this.backGroundConfig.RunWorkerAsync();
                }
                else
                {
                    MessageBox.Show(FsmText.LABEL_IMPROPER_MODEL);
                }
            }
        }

        private void backGroundConfig_DoWork(object sender, System.ComponentModel.DoWorkEventArgs e)
        {
            // Must be set before ReportProgress is called at the end, because BackgroundWorker
            // throws when progress is reported without it.
            this.backGroundConfig.WorkerReportsProgress = true;
            int index = 0;
            // After the first buffer the bar shows index*jump = 1*50 = 50, and after the second it
            // is set to 100 directly.
            int jump = 50;
            // false means success here; the result is set to true, and the worker stops, as soon
            // as either send returns true.
            e.Result = false;

            if (FsmParam.SecretBytBuf != null && FsmParam.FluidBytBuf != null)
            {
                if (FsmUSBComm.SendTextAndBinaryAndReceiveResponse("?SETCONFIGURATIONSECRET", FsmParam.SecretBytBuf, 10000))
                {
                    e.Result = true;
                    return;
                }
                // Invoke runs the parent's progress callback on the UI thread, because DoWork runs
                // on a pool thread.
                this.Invoke(progressUpdate, (++index) * jump);

                if (FsmUSBComm.SendTextAndBinaryAndReceiveResponse("?SETCONFIGURATIONFLUID", FsmParam.FluidBytBuf, 10000))
                {
                    e.Result = true;
                    return;
                }
                this.Invoke(progressUpdate, 100);
            }
            this.backGroundConfig.ReportProgress(100);
        }


        private void backGroundConfig_ProgressChanged(object sender, System.ComponentModel.ProgressChangedEventArgs e)
        {
        }

        private void backGroundConfig_RunWorkerCompleted(object sender, System.ComponentModel.RunWorkerCompletedEventArgs e)
        {
            // Short-circuiting on e.Error matters, because reading e.Result after an exception
            // would throw; on failure the loaded configuration is reset as well.
            if (e.Error != null || (bool)e.Result)
            {
                IsTransferring = false;
                FsmParam.ResetConfig();
                ButtonEnable(true);
                progressEnd();
                FsmText.ShowErrorMessage(FsmText.ERROR_SPLICER_NOT_READY, "Data Connection");
            }
            else
            {
                IsTransferring = false;
                ButtonEnable(true);
                progressEnd();
            }
        }

        private void InitializeComponent()
        {
            this.pnlMain = new System.Windows.Forms.Panel();
            this.label1 = new System.Windows.Forms.Label();
            this.btnUnlock = new System.Windows.Forms.Button();
            this.txtBoxPW = new System.Windows.Forms.TextBox();
            this.btnConfig = new System.Windows.Forms.Button();
            btnCommand = new System.Windows.Forms.Button();
            labelReceive = new System.Windows.Forms.Label();
            textSend = new System.Windows.Forms.TextBox();
            textReceive = new System.Windows.Forms.TextBox();
            this.pnlMain.SuspendLayout();
            this.SuspendLayout();
            // 
            // pnlMain
            // 
            this.pnlMain.Controls.Add(this.label1);
            this.pnlMain.Controls.Add(this.btnUnlock);
            this.pnlMain.Controls.Add(this.txtBoxPW);
            this.pnlMain.Controls.Add(this.btnConfig);
            this.pnlMain.Controls.Add(btnCommand);
            this.pnlMain.Controls.Add(labelReceive);
            this.pnlMain.Controls.Add(textSend);
            this.pnlMain.Controls.Add(textReceive);
            this.pnlMain.Location = new System.Drawing.Point(12, 12);
            this.pnlMain.Name = "pnlMain";
            this.pnlMain.Size = new System.Drawing.Size(665, 256);
            this.pnlMain.TabIndex = 5;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label1.Location = new System.Drawing.Point(196, 18);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(78, 19);
            this.label1.TabIndex = 3;
            this.label1.Text = "Keyword";
            // 
            // btnUnlock
            // 
            this.btnUnlock.Enabled = false;
            this.btnUnlock.Location = new System.Drawing.Point(3, 14);
            this.btnUnlock.Name = "btnUnlock";
            this.btnUnlock.Size = new System.Drawing.Size(187, 31);
            this.btnUnlock.TabIndex = 0;
            this.btnUnlock.Text = "Unlock Password";
            this.btnUnlock.UseVisualStyleBackColor = true;
            // 
            // txtBoxPW
            // 
            this.txtBoxPW.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.txtBoxPW.Location = new System.Drawing.Point(280, 15);
            this.txtBoxPW.Name = "txtBoxPW";
            this.txtBoxPW.Size = new System.Drawing.Size(450, 26);
            this.txtBoxPW.TabIndex = 2;
            // 
            // btnConfig
            // 
            this.btnConfig.Enabled = false;
            this.btnConfig.Location = new System.Drawing.Point(3, 51);
            this.btnConfig.Name = "btnConfig";
            this.btnConfig.Size = new System.Drawing.Size(187, 31);
            this.btnConfig.TabIndex = 1;
            this.btnConfig.Text = "Send Configuration Code";
            this.btnConfig.UseVisualStyleBackColor = true;
            // 
            // btnCommand
            // 
            btnCommand.Enabled = true;
            btnCommand.Location = new System.Drawing.Point(3, 125);
            btnCommand.Name = "btnCommand";
            btnCommand.Size = new System.Drawing.Size(187, 31);
            btnCommand.TabIndex = 3;
            btnCommand.Text = "Send Command";
            btnCommand.UseVisualStyleBackColor = true;
            // 
            // labelReceive
            // 
            labelReceive.AutoSize = true;
            labelReceive.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            labelReceive.Location = new System.Drawing.Point(3, 170);
            labelReceive.Name = "labelReceive";
            labelReceive.Size = new System.Drawing.Size(78, 19);
            labelReceive.TabIndex = 4;
            labelReceive.Text = "Receive Data";
            // 
            // textSend
            // 
            textSend.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            textSend.Location = new System.Drawing.Point(280, 125);
            textSend.Name = "txtSend";
            textSend.Size = new System.Drawing.Size(660, 26);
            textSend.TabIndex = 5;
            // 
            // textReceive
            // 
            textReceive.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            textReceive.Location = new System.Drawing.Point(280, 170);
            textReceive.Name = "textReceive";
            textReceive.Multiline = true;
            textReceive.ScrollBars = ScrollBars.Vertical;

            textReceive.Size = new System.Drawing.Size(660, 260);
            textReceive.TabIndex = 6;
            // 
            // TabFormConfiguration
            // 
            this.ClientSize = new System.Drawing.Size(689, 156);
            this.Controls.Add(this.pnlMain);
            this.Name = "TabFormConfiguration";
            this.Text = "Configuration Code";
            this.pnlMain.ResumeLayout(false);
            this.pnlMain.PerformLayout();
            this.ResumeLayout(false);
        }
        #region Getter/Setter

        /// <summary>
        /// Stores the model and serial that the reply to the "=INF" query is compared against when
        /// the configuration is sent.
        /// </summary>
        public void GetOpenDataForSending(String GOPModel, String GOPSerial)
        {
            OPModel = GOPModel;
            OPSerial = GOPSerial;
        }

        private System.Windows.Forms.Panel pnlMain;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Button btnUnlock;
        private System.Windows.Forms.TextBox txtBoxPW;
        public System.Windows.Forms.Button btnConfig;
        /// <summary>
        /// These controls are static, so every new instance's InitializeComponent replaces them and
        /// they refer to the most recently created page.
        /// </summary>
        public static System.Windows.Forms.Button btnCommand;
        public static System.Windows.Forms.Label labelReceive;
        public static System.Windows.Forms.TextBox textSend;
        public static System.Windows.Forms.TextBox textReceive;

        #endregion

    }
}
