using System.Drawing;
using System.Windows.Forms;

namespace DATACONNECTION
{
    /// <summary>
    /// 開始番号・終了番号の入力パネル
    /// </summary>
    public class IndexPanel : Panel
    {
        private TextBox txtStart_ = new TextBox();
        private TextBox txtEnd_ = new TextBox();
        private int minStartNumber_;
        private int maxEndNumber_;

        // 範囲が転送時に決まるパネル（メモリ）：SetRange が範囲も決める
        private bool isFreeRange_;

        public IndexPanel(int minStartNum, int maxEndNum)
        {
            Label lblNo = new Label() { Text = "No.", AutoSize = true, Location = new Point(4, 10) };
            Label lblTo = new Label() { Text = "-", AutoSize = true, Location = new Point(90, 10) };
            txtStart_.Bounds = new Rectangle(36, 6, 50, 20);
            txtEnd_.Bounds = new Rectangle(104, 6, 50, 20);
            Controls.AddRange(new Control[] { lblNo, txtStart_, lblTo, txtEnd_ });
            Initialize(minStartNum, maxEndNum);
        }

        public int MinStartNumber { get { return minStartNumber_; } }
        public int MaxEndNumber { get { return maxEndNumber_; } }
        public int StartNumber { get { return ToNumber(txtStart_); } }
        public int EndNumber { get { return ToNumber(txtEnd_); } }
        public int Count { get { return EndNumber - StartNumber + 1; } }

        /// <summary>
        /// 番号の範囲を持つか（メモリはダウンロードまで持たない）
        /// </summary>
        public bool IsEnable { get { return maxEndNumber_ > 0; } }

        /// <summary>
        /// 入力が数字でない
        /// </summary>
        public bool formatError
        {
            get { int n; return !int.TryParse(txtStart_.Text, out n) || !int.TryParse(txtEnd_.Text, out n); }
        }

        /// <summary>
        /// 入力が範囲外、または開始＞終了
        /// </summary>
        public bool rangeError
        {
            get { return StartNumber < minStartNumber_ || maxEndNumber_ < EndNumber || EndNumber < StartNumber; }
        }

        public void Initialize(int minStartNum, int maxEndNum)
        {
            isFreeRange_ = maxEndNum < 1;
            minStartNumber_ = minStartNum;
            maxEndNumber_ = maxEndNum;
            SetRange(minStartNum, maxEndNum);
        }

        public void SetRange(int start, int end)
        {
            if (isFreeRange_)
            {
                minStartNumber_ = start;
                maxEndNumber_ = end;
            }
            txtStart_.Text = start.ToString();
            txtEnd_.Text = end.ToString();
        }

        public void AllRange()
        {
            SetRange(minStartNumber_, maxEndNumber_);
        }

        static int ToNumber(TextBox box)
        {
            int n;
            int.TryParse(box.Text, out n);
            return n;
        }
    }
}
