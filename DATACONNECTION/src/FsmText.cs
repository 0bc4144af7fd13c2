using System;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;

namespace DATACONNECTION
{
    /// <summary>
    /// 画面に表示する文字列・フォント・メッセージボックス
    /// </summary>
    static class FsmText
    {
        // 言語 (fsmdc.ini の Language)
        public static bool isJapanese;
        public static void OverrideLanguageConfiguration(string language)
        {
            isJapanese = language != null && language.Trim().StartsWith("ja", StringComparison.OrdinalIgnoreCase);
        }

        // アプリケーション
        public static string APPLICATION_NAME_WITH_VERSION { get { return "Data Connection for 31/41 Series  Ver " + Assembly.GetExecutingAssembly().GetName().Version; } }
        public const string INSTRUCTION_MANUAL_NAME = "InstructionManual.pdf";
        public const string TITLE_HELP_TOOL_STRIP_MENU_ITEM = "Help";
        public const string TITLE_INSTRUCTION_TOOL_STRIP_MENU_ITEM = "Instruction";
        public const string TITLE_OPEN_FILE = "Open File";
        public const string TITLE_SAVE_FILE = "Save File";

        // フォント
        public static readonly Font FONT_TAB_CAPTION = new Font("Arial", 10F, FontStyle.Bold);
        public static readonly Font FONT_LABEL_DEFAULT = new Font("Arial", 9F);
        public static readonly Font FONT_LABEL_LARGE = new Font("Arial", 14F, FontStyle.Bold);
        public static readonly Font FONT_LABEL_MIDDLE = new Font("Arial", 11F, FontStyle.Bold);
        public static readonly Font FONT_LABEL_INFORMATION = new Font("Arial", 10F);
        public static readonly Font FONT_LABEL_UPGRADE = new Font("Arial", 9F);
        public static readonly Font FONT_BUTTON_DEFAULT = new Font("Arial", 9F);
        public static readonly Font FONT_BUTTON_UPGRADE = new Font("Arial", 11F, FontStyle.Bold);

        // タブ
        public const string TAB_CAPTION_SETTING = "Settings";
        public const string TAB_CAPTION_SPLICE_MODE = "Splice Mode";
        public const string TAB_CAPTION_HEAT_MODE = "Heater Mode";
        public const string TAB_CAPTION_UTILITY = "Utility";
        public const string TAB_CAPTION_CONFIG_CODE = "Configuration Code";
        public const string TAB_CAPTION_UPDATE = "Update";

        // ボタン
        public const string BUTTON_DOWNLOAD_ALL = "Download All";
        public const string BUTTON_UPLOAD_ALL = "Upload All";
        public const string BUTTON_SAVE_ALL = "Save All";
        public const string BUTTON_OPEN_ALL = "Load All";
        public const string BUTTON_EXCEL = "Save Excel";
        public const string BUTTON_DOWNLOAD_ALL_MEMORY = "Download All Memory";
        public const string BUTTON_DOWNLOAD_AND_UPGRADE = "Download and Upgrade";
        public const string BUTTON_UPGRADE_FROM_FILE = "Upgrade from File";
        public const string BUTTON_CHECK_UPDATE = "Check for Updates";

        // 接続状態
        public const string LABEL_CONNECT = "CONNECTED";
        public const string LABEL_DESCONNECT = "DISCONNECTED";
        public const string LABEL_CONNECT_UPGRADE_MODE = "CONNECTED (UPGRADE MODE)";
        public const string LABEL_GETTING_INFORMATION = "Reading splicer information...";
        public const string LABEL_ERROR_CONNECTION = "Connection error. Reconnect the splicer.";
        public const string LABEL_IMPROPER_MODEL = "This splicer is not a 31/41 series model and cannot be used with this software.";
        public static string FormatSplicerInforomation(string model, string firmware, string serial)
        {
            return "Model: " + model + "    Firmware: " + firmware + "    Serial No.: " + serial;
        }

        // アップデート画面
        public const string LABEL_UPGRADE_OVER_INTERNET = "Upgrade over the Internet";
        public const string LABEL_UPGRADE_FROM_FILE = "Upgrade from a File";
        public const string LABEL_NOTICE_UPGRADE = "Keep the splicer connected and powered during the upgrade.";
        public const string LABEL_FIRMWARE_INFORMAITON = "Latest Firmware";
        public const string LABEL_LATEST_VERSION = "Version :";
        public const string LABEL_DATE = "Date :";
        public const string LABEL_SIZE = "Size :";
        public const string LABEL_CHECK_VERSION_AT_LOGON = "Check for updates at logon";
        public const string LABEL_RECEIVE_ERROR = "Receive error";

        // 状態
        public const string STATUS_RECEIVING = "Receiving...";
        public const string STATUS_SENDING = "Sending...";
        public const string STATUS_SAVING = "Saving...";
        public const string STATUS_LOADING = "Loading...";
        public const string STATUS_COMPLETE = "Complete";
        public const string STATUS_CHECKING = "Checking...";
        public const string STATUS_DOWNLOADING1 = "Downloading the firmware...";
        public const string STATUS_DOWNLOADING2 = "Downloading the firmware (second file)...";
        public const string STATUS_LOADING_FILE = "Loading the firmware file...";
        public const string STATUS_UPGRADING = "Upgrading... Do not disconnect the splicer.";
        public const string STATUS_CHANGING_UPGRADE_MODE = "Changing the splicer to upgrade mode...";

        // メッセージ
        public const string MESSAGE_SUCCESS = "Completed successfully.";
        public const string MESSAGE_FAILURE = "The operation failed.";
        public const string MESSAGE_MEMORY_NO = "No.";
        public const string MESSAGE_MEMORY_NONE = "The splicer holds no splice memory.";
        public const string MESSAGE_OVERWRITE_SPLICER_SETTINGS = "The settings in the splicer will be overwritten. Continue?";
        public const string MESSAGE_RESET_ALL_PARAMETER = "Reset all parameters to their initial values?";
        public const string MESSAGE_UPGRADING = "The firmware is being upgraded. Close the software after the upgrade finishes.";
        public const string MESSAGE_BEFORE_FIRMWARE_UPGRADE = "The splicer firmware will be upgraded.\nDo not disconnect the USB cable or turn the splicer off until the upgrade finishes.\nStart the upgrade?";
        public const string MESSAGE_NEW_FIRMWARE_FOUND_AND_ASK = "New firmware for the splicer is available. Download and upgrade now?";
        public const string MESSAGE_NEW_PC_APPLICATION_FOUND = "A new version of Data Connection is available";
        public const string MESSAGE_UPDATE_ITSSELF = "A new version of this software is available. Update it now?\nThe software closes during the update.";
        public const string MESSAGE_UPDATE_CANCELED = "The update was canceled.";
        public const string MESSAGE_UPDATE_SUCCEED_AND_RESTART = "The upgrade succeeded. The splicer restarts.";
        public const string MESSAGE_NEWER_FIRMWARE_APPLIED = "The splicer already has the latest firmware. Write it again?";
        public const string MESSAGE_WARN_OLD_FIRMWARE = "Writing older firmware may cause problems. Are you sure?";
        public static string MESSAGE_COMPARE_VERSION(string newVersion, string currentVersion)
        {
            return "Firmware offered: " + newVersion + "\nFirmware of the splicer: " + currentVersion + "\nNo upgrade is needed.";
        }
        public static string MESSAGE_COMPARE_VERSION_AND_ASK(string newVersion, string currentVersion)
        {
            return "Firmware offered: " + newVersion + "\nFirmware of the splicer: " + currentVersion + "\nThe offered firmware is not newer. Write it anyway?";
        }
        public static string MESSAGE_DIFFERENT_MODEL_AND_ASK()
        {
            return "This firmware is not for the connected splicer model. Write it anyway?";
        }

        // エラー
        public const string ERROR_UNEXPECTED = "An unexpected error occurred. The error was recorded in the ErrorLog folder.";
        public const string ERROR_SPLICER_NOT_READY = "The splicer is not ready. Check the connection and the splicer state.";
        public const string ERROR_SPLICER_NOT_CONNECTED = "The splicer is not connected.";
        public const string ERROR_CONNECTION_BUSY = "The splicer is busy with another transfer. Try again later.";
        public const string ERROR_USB_CONNECTION = "USB communication error. Check the USB connection.";
        public const string ERROR_NETWORK_CONNECTION = "Could not connect to the update server. Check the network connection.";
        public const string ERROR_DIFFERENT_MODEL = "This function is not available for the connected splicer model.";
        public const string ERROR_REQUEST_UPGRADE_MODE = "The splicer could not change to upgrade mode.";
        public const string ERROR_FAILED_UPGRADING_FIRMWARE = "The firmware upgrade failed.";
        public const string ERROR_FILE_DOWNLOAD = "The file could not be downloaded.";
        public const string ERROR_FILE_EXTRACT = "The firmware file is damaged or not a proper firmware file.";
        public const string ERROR_FILE_OPEN = "The file could not be opened.";
        public const string ERROR_FILE_NOT_PROPER = "The file is not a proper data file.";
        public const string ERROR_READ_CONFIG = "Download all settings first to read the configuration.";
        public const string ERROR_INPUT = "The input is not valid.";
        public const string ERROR_NOT_NUMERIC = "Enter numbers for the range.";
        public const string ERROR_NO_DATA = "There is no data.";
        public const string ERROR_INDEX_RANGE_ERROR = "The selected range is outside the loaded data.";
        public static string ERROR_FILE_CANNOT_OPEN(string fileName) { return "\"" + fileName + "\" cannot be opened."; }
        public static string ERROR_STRING_LENGTH(int maxLength) { return "Enter up to " + maxLength + " characters."; }

        // メッセージボックス
        public static void ShowErrorMessage(string message, string caption = "Data Connection") { MessageBox.Show(message, caption, MessageBoxButtons.OK, MessageBoxIcon.Error); }
        public static void ShowInformationMessage(string message, string caption = "Data Connection") { MessageBox.Show(message, caption, MessageBoxButtons.OK, MessageBoxIcon.Information); }
        public static bool ShowQuestionMessage(string message, string caption = "Data Connection")
        {
            return MessageBox.Show(message, caption, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes;
        }
        public static DialogResult ShowOverwriteDialog(string fileNames)
        {
            return MessageBox.Show(fileNames + "\nalready exists. Overwrite?", "Data Connection", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning);
        }
    }
}
