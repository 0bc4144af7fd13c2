// Stands in for ComponentOne's C1FlexGrid (assembly C1.Win.C1FlexGrid): a grid of object cells
// with the members the program calls; SaveExcel writes the cells to a real .xls sheet through NPOI.
using System;
using System.Collections.Generic;
using System.IO;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;

namespace C1.Win.C1FlexGrid
{
    public class C1FlexGrid
    {
        internal object[,] cells_ = new object[0, 0];

        public C1FlexGrid()
        {
            Rows = new RowCollection(this);
            Cols = new ColumnCollection(this);
            Rows.Count = 50;
            Cols.Count = 10;
        }

        public RowCollection Rows { get; }
        public ColumnCollection Cols { get; }

        public object this[int row, int col]
        {
            get { return cells_[row, col]; }
            set { cells_[row, col] = value; }
        }

        /// <summary>Empties every cell; the row and column counts stay.</summary>
        public void Clear() { Array.Clear(cells_, 0, cells_.Length); }

        internal void Resize(int rows, int cols)
        {
            object[,] cells = new object[rows, cols];
            for (int r = 0; r < Math.Min(rows, cells_.GetLength(0)); r++)
                for (int c = 0; c < Math.Min(cols, cells_.GetLength(1)); c++)
                    cells[r, c] = cells_[r, c];
            cells_ = cells;
        }

        /// <summary>Writes the grid as the one sheet of a new workbook.</summary>
        public void SaveExcel(string fileName) { Save(new HSSFWorkbook(), fileName, "Sheet1"); }

        /// <summary>Writes the grid as the named sheet, added to the workbook the file already
        /// holds (replacing a sheet of that name), or to a new one.</summary>
        public void SaveExcel(string fileName, string sheetName)
        {
            HSSFWorkbook book = new HSSFWorkbook();
            if (File.Exists(fileName))
                using (FileStream stream = File.OpenRead(fileName)) book = new HSSFWorkbook(stream);
            if (book.GetSheetIndex(sheetName) >= 0) book.RemoveSheetAt(book.GetSheetIndex(sheetName));
            Save(book, fileName, sheetName);
        }

        // The fixed row 0 and column 0 are left out: cell [1, 1] lands in A1, as text.
        void Save(HSSFWorkbook book, string fileName, string sheetName)
        {
            ISheet sheet = book.CreateSheet(sheetName);
            for (int r = 1; r < Rows.Count; r++)
            {
                IRow row = sheet.CreateRow(r - 1);
                for (int c = 1; c < Cols.Count; c++)
                    if (cells_[r, c] != null) row.CreateCell(c - 1).SetCellValue(cells_[r, c].ToString());
            }
            for (int c = 1; c < Cols.Count; c++)
                if (Cols[c].Width > 0) sheet.SetColumnWidth(c - 1, Cols[c].Width * 256 / 7);
            using (FileStream stream = File.Create(fileName)) book.Write(stream);
        }
    }

    public class RowCollection
    {
        readonly C1FlexGrid grid_;
        internal RowCollection(C1FlexGrid grid) { grid_ = grid; }

        public int Count
        {
            get { return grid_.cells_.GetLength(0); }
            set { grid_.Resize(value, grid_.cells_.GetLength(1)); }
        }
    }

    public class ColumnCollection
    {
        readonly C1FlexGrid grid_;
        readonly List<Column> cols_ = new List<Column>();
        internal ColumnCollection(C1FlexGrid grid) { grid_ = grid; }

        public Column this[int index] { get { return cols_[index]; } }

        public int Count
        {
            get { return cols_.Count; }
            set
            {
                grid_.Resize(grid_.cells_.GetLength(0), value);
                while (cols_.Count > value) cols_.RemoveAt(value);
                while (cols_.Count < value) cols_.Add(new Column());
            }
        }
    }

    /// <summary>A grid column; Width in pixels, -1 for the default.</summary>
    public class Column
    {
        public int Width { get; set; } = -1;
    }
}
