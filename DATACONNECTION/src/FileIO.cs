/*
 * Wraps the Windows Forms open and save dialogs and the application's data folder. CreateDirectory
 * makes the fixed data folder when it is missing. OpenFile and SaveFile show a dialog with a
 * single filter and return the chosen path, with a doubled extension collapsed, or null on cancel.
 * SaveImageFile writes an image in a format picked from the extension the user chose.
 */
using System.IO;
using System.Windows.Forms;
using System;
using System.Drawing;
using System.Drawing.Imaging;

namespace DATACONNECTION
{

    static class FileIO
    {
        /// <summary>
        /// IniFile keeps its settings file in this same folder, so CreateDirectory must run before
        /// IniFile.Create can write there.
        /// </summary>
        public const string PATH = @"C:\Elnozo\31Series\DataConnection";
        /// <summary>
        /// Folder of the running executable, worked out again on each read.
        /// </summary>
        public static String APPLICATION_DIRECTORY { get { return Path.GetDirectoryName(Application.ExecutablePath); } }

        /// <summary>
        /// Returns true when the folder already existed and false when it had to be created, so a
        /// first run can be told from the result.
        /// </summary>
        public static bool CreateDirectory()
        {
            bool isExistDirectory = true;
            if (!Directory.Exists(PATH))
            {
                Directory.CreateDirectory(PATH);
                isExistDirectory = false;
            }

            return isExistDirectory;
        }
        /// <summary>
        /// ファイルを開くダイアログを開きます。
        /// </summary>
        public static string OpenFile(string extention, string defaultDirectory)
        {
            int index = 2;

            OpenFileDialog open = new OpenFileDialog();
            open.Title = FsmText.TITLE_OPEN_FILE;
            open.InitialDirectory = defaultDirectory;
            // The same pattern serves as both label and mask, so extention must be a pattern such
            // as *.csv; several patterns joined by ';' also form one valid entry.
            open.Filter = "File(" + extention + ")|" + extention;
            open.FilterIndex = index;
            open.RestoreDirectory = true;
            open.CheckFileExists = true;
            open.CheckPathExists = true;

            if (open.ShowDialog() != DialogResult.OK)
                return null;

            // Strips a doubled extension: for C:\data\log.csv.csv the split gives C:\data\log, csv
            // and csv, and the result becomes C:\data\log.csv. A dot anywhere else in the path
            // changes the part count, so the trim applies only when the whole path has exactly two
            // dots.
            string[] extPart = open.FileName.Split('.');
            if (extPart.Length == 3 && extPart[1] == extPart[2]) open.FileName = extPart[0] + "." + extPart[1];

            return open.FileName;
        }

        /// <summary>
        /// ファイルを保存するダイアログを開きます。
        /// </summary>

        public static string SaveFile(string extention, string defaultDirectory, string defaultFileName)
        {
            int index = 2;

            SaveFileDialog saveFile = new SaveFileDialog();
            saveFile.Title = FsmText.TITLE_SAVE_FILE;
            saveFile.InitialDirectory = defaultDirectory;
            saveFile.Filter = "File(" + extention + ")|" + extention;
            saveFile.FilterIndex = index;
            saveFile.RestoreDirectory = true;
            // The file need not exist and no overwrite prompt appears, so the caller must handle
            // an existing file at the returned path.
            saveFile.CheckFileExists = false;
            saveFile.CheckPathExists = true;
            saveFile.OverwritePrompt = false;
            saveFile.FileName = defaultFileName;

            if (saveFile.ShowDialog() != DialogResult.OK)
                return null;

            string[] extPart = saveFile.FileName.Split('.');
            if (extPart.Length == 3 && extPart[1] == extPart[2]) saveFile.FileName = extPart[0] + "." + extPart[1];

            return saveFile.FileName;
        }

        /// <summary>
        /// 画像を指定パスに保存
        /// </summary>
        /// <param name="extention"></param>
        /// <returns>保存したファイルのパスが返ります。キャンセルした場合はnullが返ります</returns>
        static public string SaveImageFile(string extention, string defaultDirectory, Image saveImage)
        {
            PictureBox pictureBox = new PictureBox();
            SaveFileDialog saveImageFileDialog = new SaveFileDialog();
            saveImageFileDialog.Filter = "Image files (" + extention + ")|" + extention;
            saveImageFileDialog.InitialDirectory = defaultDirectory;

            if (saveImageFileDialog.ShowDialog() != DialogResult.OK)
                return null;

            // The image passes through the system clipboard, which replaces whatever the clipboard
            // held; the PictureBox only holds the copy that gets saved.
            Clipboard.SetImage(saveImage);
            pictureBox.Image = Clipboard.GetImage();

            // The format follows the extension chosen (PNG for any other).
            string extension = Path.GetExtension(saveImageFileDialog.FileName).ToLower();
            pictureBox.Image.Save(saveImageFileDialog.FileName, extension == ".bmp" ? ImageFormat.Bmp : extension == ".jpg" || extension == ".jpeg" ? ImageFormat.Jpeg : ImageFormat.Png);

            return saveImageFileDialog.FileName;
        }
    
    }
}
