using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace DATACONNECTION
{
    /// <summary>
    /// 自動アップデート用の設定を fsmdc.ini の autoupdate セクションに書き込みます。
    /// AutoUpdate.exe は起動引数（ini ファイル名とセクション名）からこれを読みます。
    /// </summary>
    static class IniFileForUpdate
    {
        const string INI_FILE_NAME = @"C:\Elnozo\31Series\DataConnection\fsmdc.ini";
        const string INI_SECTION = "autoupdate";

        [DllImport(@"kernel32.dll")]
        static extern int WritePrivateProfileString(string lpAppName, string lpKeyName, string lpString, string lpFileName);

        public static void Create()
        {
            if (!File.Exists(INI_FILE_NAME))
                SetParameter(null, null);
        }

        /// <summary>
        /// セクションごと削除します（キーに null を渡す）。
        /// </summary>
        public static void DeleteAll()
        {
            SetParameter(null, null);
        }

        static void SetParameter(string keyName, string param)
        {
            if (WritePrivateProfileString(INI_SECTION, keyName, param, INI_FILE_NAME).Equals(0))
                MessageBox.Show("Error : WritePrivateProfileString");
        }

        public struct StStringParameter
        {
            public string value { set { if (value != null) SetParameter(keyName_, value); } }
            string keyName_;

            public StStringParameter(string keyName)
            {
                keyName_ = keyName;
            }
        }

        public static StStringParameter directoryProgramFiles = new StStringParameter("DirectoryProgramFiles");
        public static StStringParameter directoryElnozo = new StStringParameter("DirectoryElnozo");
        public static StStringParameter executableName = new StStringParameter("ExecutableName");
        public static StStringParameter urlUpdateServer = new StStringParameter("UrlUpdateServer");
        public static StStringParameter locationUpdateInformation = new StStringParameter("LocationUpdateInformation");
        public static StStringParameter locationDownloader = new StStringParameter("LocationDownloader");
        public static StStringParameter idPcSoftware = new StStringParameter("IdPcSoftware");
        public static StStringParameter remoteDirectory = new StStringParameter("RemoteDirectory");
        public static StStringParameter downloadInformationSelnodorFile = new StStringParameter("DownloadInformationSelnodorFile");
        public static StStringParameter newVersion = new StStringParameter("NewVersion");
        public static StStringParameter updateState = new StStringParameter("UpdateState");
    }
}
