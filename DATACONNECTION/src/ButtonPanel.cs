/*
 * Builds a row of five buttons indexed Upload, Download, Load, Save and the Excel slot, and packs
 * the visible ones against the right edge whenever the panel resizes. The constructor's bool array
 * fixes which buttons are visible. Labels and click handlers are passed as arrays in the same
 * index order. At first only Download and Load are enabled, and later calls to EnableButtons or
 * DisableButtons change that.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace DATACONNECTION
{
    /// <summary>
    /// Upload, Download, Load, Save, Excel のボタン列（表示するボタンは bool 配列で指定）
    /// </summary>
    public class ButtonPanel : Panel
    {
        /// <summary>
        /// Indexes of the two buttons that stay enabled even when the data is not complete.
        /// </summary>
        private const int DOWNLOAD = 1, LOAD = 2;
        private Button[] buttons_ = new Button[5];
        private bool[] isShown_;
        /// <summary>
        /// Only LayoutButtons reads this, so a new value takes effect at the next resize.
        /// </summary>
        public int buttonWidth = 100;

        public ButtonPanel(bool[] isShown)
        {
            isShown_ = isShown;
            string[] labels = { "Upload", "Download", "Load", "Save", FsmText.BUTTON_EXCEL };
            for (int i = 0; i < buttons_.Length; i++)
            {
                buttons_[i] = new Button() { Text = labels[i], Font = FsmText.FONT_BUTTON_DEFAULT, Visible = isShown_[i] };
                Controls.Add(buttons_[i]);
            }
            Resize += (sender, e) => LayoutButtons();
            EnableButtons(false);
        }

        /// <summary>
        /// 表示ボタンを右詰めで並べる
        /// </summary>
        private void LayoutButtons()
        {
            int x = Width;
            for (int i = buttons_.Length - 1; i >= 0; i--)
            {
                if (!isShown_[i]) { continue; }
                // Each visible button takes its width plus a 4-pixel gap. With Width 500 and only
                // Save and Excel visible, Excel sits at x 396 and Save at 292.
                x -= buttonWidth + 4;
                buttons_[i].Bounds = new Rectangle(x, 1, buttonWidth, Height - 2);
            }
        }

        /// <summary>
        /// ラベル変更（空文字は変更なし）
        /// </summary>
        public void ChangeLabel(string[] labels)
        {
            for (int i = 0; i < buttons_.Length; i++)
            {
                if (labels[i] != "") { buttons_[i].Text = labels[i]; }
            }
        }

        public void AddEventHandler(EventHandler[] handlers)
        {
            for (int i = 0; i < buttons_.Length; i++)
            {
                // Handlers are added, not replaced, so calling this twice makes each click run
                // both sets.
                buttons_[i].Click += handlers[i];
            }
        }

        /// <summary>
        /// Download と Load は常に、Upload, Save, Excel はデータがある時だけ許可
        /// </summary>
        public void EnableButtons(bool isDataCompleted)
        {
            for (int i = 0; i < buttons_.Length; i++)
            {
                buttons_[i].Enabled = isDataCompleted || i == DOWNLOAD || i == LOAD;
            }
        }

        public void DisableButtons()
        {
            foreach (Button b in buttons_) { b.Enabled = false; }
        }
    }
}
