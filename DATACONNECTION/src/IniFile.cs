/*
 * Keeps the program's settings as key=value lines in one section of a fixed ini file, read and
 * written through the Win32 profile-string functions. Each StStringParameter or StBoolParameter
 * binds a key to a default, and every read or write of its value goes to the file, with no cached
 * copy. Create makes sure the section exists; the file sits in the folder FileIO.CreateDirectory
 * creates, which must exist first.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;
using System.IO;

namespace DATACONNECTION
{

    /// <summary>
    /// iniファイルに書き込みを行います。
    /// </summary>
    static class IniFile
    {

        // PATHはデバイスに依存しないディレクトリにすること
        const string INI_FILE_NAME = @"C:\Elnozo\31Series\DataConnection\fsmdc.ini";
        const string INI_KEY_CODE = "fsmdc";
        const string WIN32_API_DLL = @"kernel32.dll";

        [DllImport(WIN32_API_DLL)]
        static extern int WritePrivateProfileString(string lpAppName, string lpKeyName, string lpString, string lpFileName);
        [DllImport(WIN32_API_DLL)]
        static extern int GetPrivateProfileString(string lpAppName, string lpKeyName, string lpDefault, StringBuilder lpReturnedString, int nSize, string lpFileName);

        static string PATH { get { return @"C:\Elnozo\31Series\DataConnection"; } }

        public static void Create()
        {
            // The file is written with an empty section (a null key through the API would delete
            // the section instead). Nothing is written if the file already exists.
            if (!File.Exists(INI_FILE_NAME))
                File.WriteAllText(INI_FILE_NAME, "[" + INI_KEY_CODE + "]\r\n");
        }

        /// <summary>
        /// 設定情報を読み出します。
        /// </summary>
        static string GetParameter(string keyName, string defaults)
        {
            StringBuilder lpString = new StringBuilder(1024);

            // Returns the stored value, or defaults when the key is missing; values longer than
            // the 1024-character buffer come back cut short. An error box appears only when
            // nothing was read and the default is not empty, so a missing key with an empty
            // default stays silent. Trailing spaces are trimmed.
            if (GetPrivateProfileString(INI_KEY_CODE, keyName, defaults, lpString, lpString.Capacity, INI_FILE_NAME) == 0 && defaults != "")
                MessageBox.Show("Error : GetPrivateProfileString");
            return lpString.ToString().TrimEnd();
        }

        /// <summary>
        /// 設定情報を書き込みます。
        /// </summary>
        static void SetParameter(string keyName, string param)
        {
            // A zero return from the API means the write failed; the error is shown in a box but
            // not raised.
            if (WritePrivateProfileString(INI_KEY_CODE, keyName, param, INI_FILE_NAME).Equals(0))
                MessageBox.Show("Error : WritePrivateProfileString");
        }

        /// <summary>
        /// iniファイルに格納する変数を定義する構造体です。
        /// </summary>
        public struct StStringParameter
        {
            public string value
            {
                get { return GetParameter(keyName_, defaultValue_); }
                // A null assignment is ignored, so a key cannot be removed through this property.
                set { if (value != null) SetParameter(keyName_, value); }
            }
            string keyName_;
            string defaultValue_;

            public StStringParameter(string keyName, string defaultValue)
            {
                keyName_ = keyName;
                defaultValue_ = defaultValue;
            }
        }

        public struct StBoolParameter
        {
            string boolString(bool value)
            {
                return value == true ? "True" : "False";
            }

            public bool value
            {
                // Stored as True or False; a read gives true only for exactly True, so any other
                // text, such as true or 1, reads as false.
                get { return GetParameter(keyName_, boolString(defaultValue_)).Equals(boolString(true)); }
                set { SetParameter(keyName_, boolString(value)); }
            }
            string keyName_;
            bool defaultValue_;

            public StBoolParameter(string keyName, bool defaultValue)
            {
                keyName_ = keyName;
                defaultValue_ = defaultValue;
            }
        }

        public static StStringParameter language = new StStringParameter("Language", "");

        /// <summary>
        /// Defaults are used only while the key is absent from the file; once a value has been
        /// written, the stored value wins.
        /// </summary>
        public static StStringParameter SelnodorServerName = new StStringParameter("Server", "http://www.splicer-vendor.example");
        public static StStringParameter locationUpdateInformation = new StStringParameter("UpdateInformation", FsmUpdateInformation.DEFAULT_LOCATION_UPDATE_INFORMATION);
        public static StStringParameter locationDownloader = new StStringParameter("Downloader", FsmUpdateInformation.DEFAULT_LOCATION_DOWNLOADER);
        public static StStringParameter cancelDate = new StStringParameter("CancelDate", "");
        public static StBoolParameter startupCheck = new StBoolParameter("StartupCheck", true);

        public static StBoolParameter backup_ = new StBoolParameter("Backup", false);
    }
}
