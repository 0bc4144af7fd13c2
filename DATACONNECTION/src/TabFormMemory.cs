/*
 * Builds a form whose only tab is a TabPageParameter with the label "Splice Memory" and the
 * identifier "MEM", above a status strip with a progress bar and a label. The form passes itself
 * to that page and implements IProgressBar: start sets the range and status text, update moves the
 * bar and repaints, and end resets the bar and shows the completion text.
 */
namespace DATACONNECTION
{
    using System.Windows.Forms;

    /// <summary>
    /// メモリタブ：識別子 MEM の TabPageParameter を載せ、その進捗を表示します。
    /// </summary>
    public class TabFormMemory : Form, ITabPanel, IProgressBar
    {
        private Panel panelMain;
        private TabControl TabWindow;
        private TabPageParameter FrmMemory;
        private StatusStrip statusStrip1;
        private ToolStripProgressBar toolStripProgressBar1;
        private ToolStripStatusLabel toolStripStatusLabel1;
        private TabPage tabPage_;

        public TabFormMemory()
        {
            this.Text = "Memory";
            this.ClientSize = new System.Drawing.Size(814, 444);
            this.StartPosition = FormStartPosition.Manual;

            this.toolStripProgressBar1 = new ToolStripProgressBar() { Minimum = 0, Maximum = 100 };
            this.toolStripStatusLabel1 = new ToolStripStatusLabel();
            this.statusStrip1 = new StatusStrip();
            this.statusStrip1.Items.AddRange(new ToolStripItem[] { this.toolStripProgressBar1, this.toolStripStatusLabel1 });

            //Create TabPage
            this.TabWindow = new TabControl() { SizeMode = TabSizeMode.Fixed, ItemSize = new System.Drawing.Size(200, 28), Dock = DockStyle.Fill };
            // Passing this gives the page the form, which implements the progress methods below.
            this.FrmMemory = new TabPageParameter("Splice Memory", "MEM", this);
            this.TabWindow.TabPages.Add(this.FrmMemory);

            this.panelMain = new Panel() { Dock = DockStyle.Fill };
            this.panelMain.Controls.Add(this.TabWindow);
            // Added after the Fill-docked tab control, the status strip is docked first and keeps
            // the bottom edge, and the tab control fills the rest.
            this.panelMain.Controls.Add(this.statusStrip1);
            this.Controls.Add(this.panelMain);
        }

        #region "Public Param override"
        public Panel mainPanel { get { return panelMain; } }
        public TabPage tabPage { set { tabPage_ = value; } }

        public void ProgressBarStart(int startValue, int endValue, string state)
        {
            toolStripProgressBar1.Minimum = startValue;
            toolStripProgressBar1.Maximum = endValue;
            toolStripProgressBar1.Enabled = true;
            // Value is set only after Minimum and Maximum, because a value outside the bar's range
            // throws ArgumentOutOfRangeException.
            toolStripProgressBar1.Value = startValue;
            toolStripStatusLabel1.Text = state;
        }

        public void ProgressBarUpdate(int value)
        {
            toolStripProgressBar1.Value = value;
            // Refresh repaints at once, so each step shows while the caller is still working.
            this.Refresh();
        }

        public void ProgressBarEnd()
        {
            toolStripProgressBar1.Enabled = false;
            // The bar returns to 0 and the label shows the completion text with a leading space.
            toolStripProgressBar1.Value = 0;
            toolStripStatusLabel1.Text = " " + FsmText.STATUS_COMPLETE;
        }
        #endregion
    }
}
