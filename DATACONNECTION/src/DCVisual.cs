/*
 * Holds the colors, fonts and index-panel placement shared by the grid and its index panel. Each
 * value is created once as a static readonly field, so every user gets the same instance.
 */
using System.Drawing;

namespace DATACONNECTION
{
    /// <summary>
    /// グリッドとインデックスパネルの色・フォント・配置
    /// </summary>
    static class DCVisual
    {
        public static class GridCell
        {
            public static readonly Color COLOR_BACK_DISABLE = SystemColors.Control;   // 使わないセルは文字も同色で隠す
            public static readonly Color COLOR_BACK_ENABLE = Color.White;
            public static readonly Color COLOR_BACK_MEM_EVEN = Color.White;
            /// <summary>
            /// Even and odd memory entries alternate between white and a pale blue.
            /// </summary>
            public static readonly Color COLOR_BACK_MEM_ODD = Color.FromArgb(235, 242, 250);
            public static readonly Color COLOR_BACK_TITLE = Color.FromArgb(220, 230, 241);
            public static readonly Color COLOR_BORDER = Color.Silver;
            public static readonly Color COLOR_FORE_DISABLE = Color.Gray;
            public static readonly Color COLOR_FORE_ENABLE = Color.Black;
            public static readonly Color COLOR_FORE_MEM_ERR = Color.Red;
            /// <summary>
            /// Each font is a single shared object, so every cell that uses it draws with the same
            /// instance.
            /// </summary>
            public static readonly Font FONT_CELL = new Font("Arial", 9F);
            public static readonly Font FONT_TITLE_CELL = new Font("Arial", 9F, FontStyle.Bold);
            public static readonly Font FONT_TITLE_CELL_FOR_MEM = new Font("Arial", 8F, FontStyle.Bold);
        }

        public static class IndexPanel
        {
            // ボタンパネルの左、グリッドの上
            public static readonly Point PANEL_LOCATION = new Point(12, 12);
            /// <summary>
            /// With PANEL_LOCATION at 12,12, the panel spans x 12 to 252 and y 12 to 48.
            /// </summary>
            public static readonly Size PANEL_SIZE = new Size(240, 36);
        }
    }
}
