/*
 * Exposes three values of the application's user settings as static properties. Each setter writes
 * its value and saves the settings straight away, so callers never need a separate save step.
 */
namespace DATACONNECTION
{
    /// <summary>
    /// ユーザー設定（Properties.Settings）の読み書き。書き込むたびに保存します。
    /// </summary>
    static class SavedConfiguration
    {
        /// <summary>
        /// Every access goes through Properties.Settings.Default, so all properties read and write
        /// one shared settings object.
        /// </summary>
        static Properties.Settings settings_ { get { return Properties.Settings.Default; } }

        public static bool isEnabledStartUpCheck
        {
            get { return settings_.isEnableStartUpCheck; }
            set { settings_.isEnableStartUpCheck = value; settings_.Save(); }
        }

        public static string DirectorySetting
        {
            get { return settings_.DirectorySetting; }
            set { settings_.DirectorySetting = value; settings_.Save(); }
        }

        public static string DirectoryFirmware
        {
            get { return settings_.DirectoryFirmware; }
            set { settings_.DirectoryFirmware = value; settings_.Save(); }
        }
    }
}
