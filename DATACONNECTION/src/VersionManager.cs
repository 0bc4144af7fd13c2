/*
 * Holds, in static fields, the latest firmware and PC-software release details parsed from an
 * update XML document, along with the firmware version found in the device. From these it derives
 * whether a newer release exists and where to download it. GetUpdateInformation fills the two
 * StUpdateInformation records through PerseXML. SetCurrentFirmwareVersion or RequestSplicerVersion
 * sets the device version, the latter by asking the device over USB through Pcug or FsmUSBComm.
 * Results reach the UI only through the ShowUpdateInformation delegate, which must be assigned
 * before GetUpdateInformation runs; methods return true on failure.
 */
using System;
using System.Windows.Forms;
using System.Xml;
using System.Net.NetworkInformation;
using DATACONNECTION;

namespace DATACONNECTION
{
    // アップデートを実施するクラス
    static class VersionManager
    {
        // 最新のfirmware情報
        private static StUpdateInformation latestFirmware_;

        // 最新のpc software
        private static StUpdateInformation latestPcSoftware_;

        // 現在使用中のfirmwareバージョン
        private static string currentFirmwareVersion_;

        // モデル名
        private static string modelName_;

        // delegate
        public static DelShowUpdateInformation ShowUpdateInformation;

        // 最新のfirmware情報
        public static StUpdateInformation latestFirmware
        {
            get { return latestFirmware_; }
        }

        // 最新のpc software
        public static StUpdateInformation latestPcSoftware
        {
            get { return latestPcSoftware_; }
        }

        // 現在使用中のfirmwareバージョン
        public static string currentFirmwareVersion
        {
            get { return currentFirmwareVersion_; }
        }

        // モデル名
        public static string modelName
        {
            get { return modelName_; }
        }

        // 現在のfirmwareバージョンチェック
        public static bool isCheckedCurrent
        {
            // Set by SetCurrentFirmwareVersion for any non-empty version and by
            // RequestSplicerVersion on success.
            get { return isCheckedCurrent_; }
        }

        // 最新のfirmwareバージョンチェック
        public static bool isCheckedLatest
        {
            get { return latestFirmware_.isChecked; }
        }

        // 現在のpc softwareバージョン
        private static string currentPcSoftwareVersion
        {
            // Compared as a string with the version from the XML, so both must share one text
            // format.
            get { return Application.ProductVersion; }
        }

        // 新しいpc softwareが存在するか
        public static bool isNewerPcSoftwareFound
        {
            get
            {
                // Ordinal comparison goes character by character: "01.200" beats "01.100" at the
                // fourth character. Nothing counts as newer until a PC-software entry has been
                // parsed.
                return (latestPcSoftware_.isChecked &&
                        string.CompareOrdinal(latestPcSoftware_.version, currentPcSoftwareVersion) > 0);
            }
        }

        // 新しいfirmwareが存在するか
        public static bool isNewerFirmwareFound
        {
            get
            {
                if (!(latestFirmware_.isChecked)) return false;
                // With no known device version, no update is offered, whatever the server lists.
                if (ReferenceEquals(currentFirmwareVersion_, null) || currentFirmwareVersion_.Equals("")) return false;
                return string.CompareOrdinal(latestFirmware_.version, currentFirmwareVersion_) > 0;
            }
        }

        // 最新のfirmwareか
        public static bool isLatestFirmware
        {
            // Unlike isNewerFirmwareFound, this has no checked or empty test: two null versions
            // compare equal and count as latest.
            get { return (string.CompareOrdinal(latestFirmware_.version, currentFirmwareVersion_) == 0); }
        }

        // firmwareのダウンロード先
        public static string firmwareLocation
        {
            // Plain concatenation, so directory must end with its own separator.
            get { return latestFirmware_.directory + latestFirmware_.fileName; }
        }

        // 機器に送信するメッセージファイルダウンロード先
        public static string messageLocation
        {
            // Same concatenation, using the message file name read from file-name-fjm.
            get { return latestFirmware_.directory + latestFirmware_.filenameMsg; }
        }

        // ネットワーク接続状態
        private static bool isNetworkUnavailable
        {
            get
            {
                // True when no network is available.
                return (!(NetworkInterface.GetIsNetworkAvailable()));
            }
        }

        // GetUpdateInformationした最後のfirmwareUpdate情報
        public static string lastFirmwareUpdateDate
        {
            get { return latestFirmware_.date; }
        }

        // GetUpdateInformationした最後のApllicationUpdate情報
        public static string lastPcApllicationUpdateDate
        {
            get { return latestPcSoftware_.date; }
        }

        // update chekc 済みフラグ
        private static bool isCheckedCurrent_ = false;

        /// <summary>
        /// 指定したXmlファイルから、最新バージョン情報を取得する
        /// </summary>
        /// <param name="xmlUrl">xmlファイル</param>
        /// <returns>false:正常</returns>
        public static bool GetUpdateInformation(string xmlUrl)
        {
            // update情報をクリア
            latestFirmware_.isChecked = false;
            // Flags are cleared before any network check, so a failed call keeps the previous
            // field values but reports nothing as checked.
            latestPcSoftware_.isChecked = false;

            // ネットワーク接続確認
            {
                // Returns true (failure) without calling the delegate.
                if (isNetworkUnavailable) return true;
            }

            var xmlDoc = new XmlDocument();
            // With no resolver, external resources referenced by the document, such as a DTD, are
            // not fetched.
            xmlDoc.XmlResolver = null;

            try
            {
                // showupdate delegate
                ShowUpdateInformation("", FsmText.STATUS_CHECKING, "");

                // xml情報読み込み
                var nameSpaceManager = new XmlNamespaceManager(xmlDoc.NameTable);
                // Load accepts a file path or URL; any load, parse or XPath error lands in the
                // catch below.
                xmlDoc.Load(xmlUrl);

                // Prefix mk maps to the namespace URI "elnozo", so the Update elements must be in
                // that namespace; the attributes read below use no prefix.
                nameSpaceManager.AddNamespace("mk", "elnozo");

                // Updateノード解析
                var xmlNodeList = xmlDoc.SelectNodes("/" + "mk:UpdateInformation" + "/" + "mk:Update", nameSpaceManager);

                // 1件づつ解析
                foreach (XmlNode eachNode in xmlNodeList)
                {
                    // modelノード確認
                    var modelNode = eachNode.SelectSingleNode("@model", nameSpaceManager);
                    // One Update without a model attribute aborts the whole parse, though records
                    // handled before it keep their new values.
                    if (ReferenceEquals(modelNode, null))
                    {
                        ShowUpdateInformation("", FsmText.LABEL_RECEIVE_ERROR, "");
                        return true;
                    }

                    // Unknown models are skipped, and a later Update with the same model
                    // overwrites the earlier one. The records are static struct fields, so
                    // PerseXML changes them in place.
                    switch (modelNode.InnerText)
                    {
                        case FsmUpdateInformation.ID_FIRMWARE:    // fw
                            latestFirmware_.PerseXML(eachNode, nameSpaceManager);
                            break;
                        case FsmUpdateInformation.ID_PC_SOFTWARE:    // pc software
                            latestPcSoftware_.PerseXML(eachNode, nameSpaceManager);
                            break;
                        default:
                            break;
                    }

                }

            }
            catch
            {
                // Any exception inside the try, including one thrown by the delegate, is reported
                // as a receive error.
                ShowUpdateInformation("", FsmText.LABEL_RECEIVE_ERROR, "");
                return true;
            }

            // 最新のバージョンをシステム情報へ表示
            ShowUpdateInformation(latestFirmware_.version, latestFirmware_.date, latestFirmware_.fileSize);

            // The delegate gets the firmware version, date and size, which keep earlier values if
            // no firmware entry was present.
            return false;

        }

        /// <summary>
        /// model nameを設定する
        /// </summary>
        /// <param name="modelName">model name</param>
        public static void SetModelName(string modelName)
        {
            modelName_ = modelName;
        }

        /// <summary>
        /// 最新バージョンをチェック済み情報を設定する
        /// </summary>
        public static void SetCurrentFirmwareVersion(string version)
        {
            // 現在のバージョン更新
            currentFirmwareVersion_ = version;

            // 最新のバージョンチェック済み
            isCheckedCurrent_ = version != "";

        }

        /// <summary>
        /// Returns true on failure. In upgrade mode it needs a Pcug to issue the Version query, and
        /// it maps XX.XXX to "0" as GetModelAndVersion does. Otherwise it sends FIRMVER in normal
        /// mode and takes the first reply field. On success isCheckedCurrent_ is set even for an
        /// empty version, unlike SetCurrentFirmwareVersion.
        /// </summary>
        public static bool RequestSplicerVersion(Pcug pcugObj = null)
        {
            if (!FsmUSBComm.isAvailable) return true;

            // 現在のfirmwareバージョン取得
            if (FsmUSBComm.isUpgradeMode)
            {
                // pcugがnullの場合はエラーを返す
                if (ReferenceEquals(pcugObj, null)) return true;

                var versionByte = pcugObj.GetInformation((byte)Pcug.Command.Version);
                if (versionByte == null) return true;
                currentFirmwareVersion_ = pcugObj.ByteToVersion(versionByte);
                if (currentFirmwareVersion_.CompareTo("XX.XXX") == 0) currentFirmwareVersion_ = "0";
            }
            else
            {
                string[] response = FsmUSBComm.RequestSplicerOnNormalMode(new[] { "FIRMVER" });
                if (ReferenceEquals(response, null)) return true;
                // A non-null reply array must hold at least one element.
                currentFirmwareVersion_ = response[0];
            }
            isCheckedCurrent_ = true;
            return false;
        }
        // update情報構造体
        public struct StUpdateInformation
        {
            // 取得できたか
            public bool isChecked;
            public string date;
            public string version;
            public string fileSize;
            public string directory;
            public string fileName;
            public string filenameMsg;
            public string notice;

            // xmlデータ解析
            public bool PerseXML(XmlNode node, XmlNamespaceManager nameSpaceManager)
            {
                {
                    // dateノード
                    var dateNode = node.SelectSingleNode("@date", nameSpaceManager);
                    // A missing date or version returns true early, leaving isChecked false while
                    // keeping any fields already read; GetUpdateInformation ignores this return
                    // value.
                    if (!ReferenceEquals(dateNode, null)) date = dateNode.InnerText;
                    else return true;
                }
                {
                    // filenameノード
                    var filenameNode = node.SelectSingleNode("mk:file-name", nameSpaceManager);
                    // Optional elements fall back to empty strings rather than keeping old values.
                    if (!ReferenceEquals(filenameNode, null)) fileName = filenameNode.InnerText;
                    else fileName = "";
                }
                {
                    // filenameMsgノード
                    var filenameNode = node.SelectSingleNode("mk:file-name-fjm", nameSpaceManager);
                    if (!ReferenceEquals(filenameNode, null)) filenameMsg = filenameNode.InnerText;
                    else filenameMsg = "";
                }
                {
                    // directoryノード
                    var directoryNode = node.SelectSingleNode("mk:directory", nameSpaceManager);
                    if (!ReferenceEquals(directoryNode, null)) directory = directoryNode.InnerText;
                    else directory = "";
                }
                {
                    // versionノード
                    var versionNode = node.SelectSingleNode("mk:version", nameSpaceManager);
                    if (!ReferenceEquals(versionNode, null)) version = versionNode.InnerText;
                    else return true;
                }
                {
                    // file-sizeノード
                    var fileSizeNode = node.SelectSingleNode("mk:file-size", nameSpaceManager);
                    if (!ReferenceEquals(fileSizeNode, null)) fileSize = fileSizeNode.InnerText;
                    else fileSize = "";
                }
                {
                    // informationノード
                    var noticeNode = node.SelectSingleNode("mk:information", nameSpaceManager);
                    if (!ReferenceEquals(noticeNode, null)) notice = noticeNode.InnerText;
                    else notice = "";
                }

                // Reached only when both date and version were found.
                isChecked = true;

                return false;
            }
        }
    }
}
