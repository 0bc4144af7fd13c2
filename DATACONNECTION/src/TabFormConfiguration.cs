/*
 * A Windows Forms window, exposed to a tab host through its main panel, that sends an unlock
 * string and two stored configuration buffers over the FsmUSBComm channel. The unlock button
 * checks a 40-character entry and sends it on the UI thread. The config button checks both
 * FsmParam buffers, opens a transfer and hands the two binary sends to a background worker. The
 * completion handler closes that transfer and reports failure.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using System.Drawing;
using System.ComponentModel;
 
namespace DATACONNECTION {
    public class TabFormConfiguration : Form, ITabPanel {
 
        #region 成员变量：私有成员

        #region 构造函数和析构函数
        private System.ComponentModel.IContainer components;

        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        #endregion
        #region Windows 窗体设计器生成的代码

        /// <summary>
        /// 设计器支持所需的方法 - 不要使用代码编辑器修改
        /// 此方法的内容。
        /// </summary>
        private void InitializeComponent() {
            this.pnlMain = new System.Windows.Forms.Panel();
            this.labelReceive = new System.Windows.Forms.Label();
            this.textReceive = new System.Windows.Forms.TextBox();
            this.textSend = new System.Windows.Forms.TextBox();
            this.btnCommand = new System.Windows.Forms.Button();
            this.btnLoad = new System.Windows.Forms.Button();
            this.label1 = new System.Windows.Forms.Label();
            this.btnUnlock = new System.Windows.Forms.Button();
            this.txtBoxPW = new System.Windows.Forms.TextBox();
            this.btnConfig = new System.Windows.Forms.Button();
            this.pnlMain.SuspendLayout();
            this.SuspendLayout();
            // 
            // pnlMain
            // 
            this.pnlMain.Controls.Add(this.labelReceive);
            this.pnlMain.Controls.Add(this.textReceive);
            this.pnlMain.Controls.Add(this.textSend);
            this.pnlMain.Controls.Add(this.btnCommand);
            this.pnlMain.Controls.Add(this.btnLoad);
            this.pnlMain.Controls.Add(this.label1);
            this.pnlMain.Controls.Add(this.btnUnlock);
            this.pnlMain.Controls.Add(this.txtBoxPW);
            this.pnlMain.Controls.Add(this.btnConfig);
            this.pnlMain.Location = new System.Drawing.Point(12, 12);
            this.pnlMain.Name = "pnlMain";
            this.pnlMain.Size = new System.Drawing.Size(891, 400);
            this.pnlMain.TabIndex = 5;
            // 
            // labelReceive
            // 
            this.labelReceive.AutoSize = true;
            this.labelReceive.Location = new System.Drawing.Point(3, 170);
            this.labelReceive.Name = "labelReceive";
            this.labelReceive.Size = new System.Drawing.Size(74, 12);
            this.labelReceive.TabIndex = 9;
            this.labelReceive.Text = "Receive Data";
            // 
            // textReceive
            // 
            this.textReceive.Location = new System.Drawing.Point(200, 170);
            this.textReceive.Multiline = true;
            this.textReceive.Name = "textReceive";
            this.textReceive.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.textReceive.Size = new System.Drawing.Size(660, 190);
            this.textReceive.TabIndex = 8;
            // 
            // textSend
            // 
            this.textSend.Location = new System.Drawing.Point(200, 132);
            this.textSend.Name = "textSend";
            this.textSend.Size = new System.Drawing.Size(660, 19);
            this.textSend.TabIndex = 7;
            // 
            // btnCommand
            // 
            this.btnCommand.Location = new System.Drawing.Point(3, 125);
            this.btnCommand.Name = "btnCommand";
            this.btnCommand.Size = new System.Drawing.Size(187, 33);
            this.btnCommand.TabIndex = 5;
            this.btnCommand.Text = "Send Command";
            this.btnCommand.UseVisualStyleBackColor = true;
            // 
            // btnLoad
            // 
            this.btnLoad.Location = new System.Drawing.Point(3, 88);
            this.btnLoad.Name = "btnLoad";
            this.btnLoad.Size = new System.Drawing.Size(187, 31);
            this.btnLoad.TabIndex = 4;
            this.btnLoad.Text = "Load Configuration Code";
            this.btnLoad.UseVisualStyleBackColor = true;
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
            this.txtBoxPW.Size = new System.Drawing.Size(608, 26);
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
            // TabFormConfiguration
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(915, 424);
            this.Controls.Add(this.pnlMain);
            this.Name = "TabFormConfiguration";
            this.Text = "Configuration Code";
            this.pnlMain.ResumeLayout(false);
            this.pnlMain.PerformLayout();
            this.ResumeLayout(false);
        }
        #endregion
        private System.Windows.Forms.Panel pnlMain;
        private System.Windows.Forms.Button btnLoad;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Button btnUnlock;
        private System.Windows.Forms.TextBox txtBoxPW;
        private System.Windows.Forms.Button btnConfig;
        private System.Windows.Forms.TextBox textReceive;
        private System.Windows.Forms.TextBox textSend;
        private System.Windows.Forms.Button btnCommand;
        private System.Windows.Forms.Label labelReceive;

        #endregion
        private System.ComponentModel.BackgroundWorker backGroundConfig;

        private String _SettingFileFolder;
        public String SettingFileFolder {
            set {
                this._SettingFileFolder = value;
            }
        }

        /// <summary>
        /// Handlers are attached after InitializeComponent because the buttons must already exist;
        /// Load then calls Resize once so the panel fits the starting size.
        /// </summary>
        public TabFormConfiguration() {
            this.InitializeComponent();
            this.FormClosing += new FormClosingEventHandler(FormConfiguration_FormClosing);
            this.btnUnlock.Click += new EventHandler(this.btnUnlock_Click);
            this.btnConfig.Click += new EventHandler(this.btnConfig_Click);
            this.backGroundConfig = new BackgroundWorker();
            this.backGroundConfig.DoWork += new DoWorkEventHandler(this.backGroundConfig_DoWork);
            this.backGroundConfig.ProgressChanged += new ProgressChangedEventHandler(this.backGroundConfig_ProgressChanged);
            this.backGroundConfig.RunWorkerCompleted += new RunWorkerCompletedEventHandler(this.backGroundConfig_RunWorkerCompleted);
            this.Resize += new EventHandler(FormConfiguration_Resize);
            this.Load += new EventHandler(FormConfiguration_Load);
        }

        private void FormConfiguration_Load(System.Object sender, System.EventArgs e) {
            this.FormConfiguration_Resize(null, null);
        }

        /// <summary>
        /// The panel is only resized while it is still one of this form's own controls. It takes
        /// the form's outer size minus 2 in width and 38 in height, so a 931 by 462 form gives a
        /// 929 by 424 panel.
        /// </summary>
        private void FormConfiguration_Resize(System.Object sender, System.EventArgs e) {
            if (this.Controls.Contains(this.pnlMain)) {
                Size size = Size;
                size.Width -= 2;
                size.Height -= 19 * 2;
                this.pnlMain.Size = size;
            }
        }

        public System.Windows.Forms.Panel mainPanel {
            get { return this.pnlMain; }
        }

        public System.Windows.Forms.TabPage tabPage {
            set { tabPage_ = value; }
    }

        private System.Windows.Forms.TabPage tabPage_;

        private void btnUnlock_Click(System.Object sender, System.EventArgs e) {

            String sz_42byte = this.txtBoxPW.Text;

            // Only exactly 40 characters pass. Any other length refocuses the box and shows an
            // error without opening a transfer.
            if(sz_42byte.Length != 40) {
                this.txtBoxPW.Focus();
                MessageBox.Show("Input Error", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }

            // StartTransfer and EndTransfer bracket the exchange. The text sent is "!BPSLC"
            // followed by the 40 characters, and a true return is treated as failure.
            FsmUSBComm.StartTransfer();
            if(FsmUSBComm.SendTextAndReceiveResponse("!BPSLC" + sz_42byte, 1000)) {
                MessageBox.Show(FsmText.ERROR_SPLICER_NOT_READY);
            }
            FsmUSBComm.EndTransfer();
        }

        private void btnConfig_Click(System.Object sender, System.EventArgs e) {

            // Both buffers must already be loaded. If either is null, the handler stops here
            // before any transfer is started.
            if (FsmParam.SecretBytBuf == null || FsmParam.FluidBytBuf == null) {
                MessageBox.Show("Read Error of Configuration Code", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }


            // The transfer opened here stays open across the worker and is closed in
            // backGroundConfig_RunWorkerCompleted.
            FsmUSBComm.StartTransfer();
            backGroundConfig.RunWorkerAsync();

        }

        /// <summary>
        /// Sends the secret buffer under "?MRP", then the fluid buffer under "?MRF". A true return
        /// from either send skips the rest and sets Result to true, which the completion handler
        /// reads as failure.
        /// </summary>
        private void backGroundConfig_DoWork(System.Object sender, DoWorkEventArgs e) {

            // This must be set before the first ReportProgress call, which throws if progress
            // reporting is off.
            backGroundConfig.WorkerReportsProgress = true;
                if (FsmUSBComm.SendTextAndSendBinary("?MRP", FsmParam.SecretBytBuf, 5000) ) {
                    e.Result = true;
                    return;
            }

            backGroundConfig.ReportProgress(20);

            if(FsmUSBComm.SendTextAndSendBinary("?MRF", FsmParam.FluidBytBuf, 5000)) {
                    e.Result = true;
                return;
            }

            backGroundConfig.ReportProgress(40);

            backGroundConfig.ReportProgress(100);

        }

        /// <summary>
        /// Empty, so the 20, 40 and 100 progress steps change nothing on screen.
        /// </summary>
        private void backGroundConfig_ProgressChanged(System.Object sender, ProgressChangedEventArgs e) {
  }

        private void backGroundConfig_RunWorkerCompleted(System.Object sender, RunWorkerCompletedEventArgs e) {

            // Failure means an exception escaped DoWork or Result is true. On success Result stays
            // null and only the final EndTransfer runs.
            if (e.Error != null || (e.Result is bool && (bool)e.Result)) {
                FsmUSBComm.EndTransfer();
                    MessageBox.Show(FsmText.ERROR_SPLICER_NOT_READY, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            FsmUSBComm.EndTransfer();
        }

        /// <summary>
        /// A user close is cancelled: the form hides and unchecks the menu item held in the
        /// sender's Tag. Other close reasons proceed normally.
        /// </summary>
        private void FormConfiguration_FormClosing(System.Object sender, FormClosingEventArgs e) {
            if (e.CloseReason == CloseReason.UserClosing) {
                e.Cancel = true;
                ((ToolStripMenuItem)((Form)sender).Tag).Checked = false;
                this.Hide();
            }
        }
    }
}
