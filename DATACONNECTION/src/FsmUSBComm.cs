/*
 * Holds one shared USB server object and routes every device exchange through it. Initialize hooks
 * the server's attach and detach events. An attach starts a 500 ms Windows Forms timer whose tick
 * resets the device, probes whether it answers in upgrade mode and then calls the matching
 * delegate; a detach stops the timer and reports through the delegate for the current mode. Each
 * send and receive helper holds one lock for its whole exchange so that commands and replies do
 * not interleave, and most of them return true on error.
 */
using System;
using System.Linq;
using System.Threading;

namespace DATACONNECTION
{
    using System.Windows.Forms;
    using System.Collections;

    /// <summary>
    /// USBのアップデートモードを管理するクラスです。
    /// USBのアタッチやデタッチのハンドリング、アップデートモードの切り替えを行います。
    /// </summary>
    static class FsmUSBComm
    {
        /// <summary>
        /// Forwards to the server's own reply strings, so it can be read only after Initialize has
        /// created the server.
        /// </summary>
        public struct ResponseCodes
        {
            public static string ACK { get { return UsbServer_.ACK; } }
            public static string NAK { get { return UsbServer_.NAK; } }
        }

        const int USB_ATTACH_WAIT_INTERVAL = 500;
        const int MODE_CHANGE_WAIT_INTERVAL = 500;
        const int MODE_CHANGE_MAX_RETRY_COUNT = 5;
        const int USB_DEFAULT_TIMEOUT = 1000;
        /// <summary>
        /// USBサーバーを格納するインスタンスです。
        /// </summary>
        static UsbFsm70ServerClass UsbServer_;
        public static UsbFsm70ServerClass UsbServer { get { return UsbServer_; } }

        /// <summary>
        /// USBが接続されているかどうかを格納します。
        /// </summary>
        static bool isAttached_;
        public static bool isAttached { get { return isAttached_; } }

        /// <summary>
        /// アップデートモードであるかどうかを格納します。
        /// </summary>
        static bool isUpgradeMode_ = false;
        public static bool isUpgradeMode { get { return isUpgradeMode_; } }

        static readonly object UsbLock_ = new object();
        /// <summary>
        /// Every read of this property sleeps 10 ms before handing out the lock, so each locked USB
        /// call is delayed by at least that much, which spaces out consecutive exchanges.
        /// </summary>
        static object UsbLock { get { System.Threading.Thread.Sleep(10); return UsbLock_; } }
        
        /// <summary>
        /// アタッチ・デタッチイベントを分散させるためのアイテムです。
        /// </summary>
        public static DelUsbAttach AttachUsbOnNormalMode;
        public static DelUsbAttach AttachUsbOnPcugMode;
        /// <summary>
        /// AttachUsbFirst is called with true when an attached device turns out to be in normal
        /// mode; RaiseAttachAndDetachEvent picks between the other two. All three are invoked
        /// without a null check, so they must be assigned before the first device event.
        /// </summary>
        public static DelUsbAttach AttachUsbFirst;
        static readonly object attachLock_ = new object();

        /// <summary>
        /// データ転送フォーム起動時にビデオのストリーミングを停止させるためのアイテムです。
        /// </summary>
        public static DelUsbTransfer transferUSB;
        static readonly object transferLock = new object();

        /// <summary>
        /// データ転送フォーム起動時にビデオのストリーミングを停止させるためのキーです。
        /// </summary>
        static object keyObject_;
        
        /// <summary>
        /// タイマーオブジェクトです。USBサーバー切断・接続が完了した段階でステータスが戻り値として帰ってくるが
        /// 切断・接続の完了を待たずデバイスにすぐにコマンド（モード変更コマンド等）を送るとコマンドが失敗するため
        /// </summary>
        static System.Windows.Forms.Timer usbAttachTimer_ = new System.Windows.Forms.Timer();

        static object readyLock = new object();
        static bool isReady_ = false;

        /// <summary>
        /// データの受信準備ができているか否かを格納します。
        /// </summary>
        public static bool isReady
        {
            get
            {
                lock (readyLock)
                {
                    return FsmUSBComm.isReady_;
                }
            }
            set
            {
                lock (readyLock)
                {
                    FsmUSBComm.isReady_ = value;
                }
            }
        }

        /// <summary>
        /// True only while a device is attached and no transfer key is held.
        /// </summary>
        public static bool isAvailable { get { return isAttached && !isBusy; } }
        public static bool isBusy
        {
            get
            {
                return keyObject_ != null;
            }
        }

        static bool isVideoOn_ = false;
        public static bool isVideoOn
        {
            get
            {
                return isVideoOn_;
            }
            set
            {
                // Only a change of state reaches the device; setting the same value again sends no
                // start or stop command.
                if (isVideoOn_ == false && value == true)
                    UsbServer.StartVideo();
                else if (isVideoOn == true && value == false)
                    UsbServer.StopVideo();
                isVideoOn_ = value;
            }
        }

        #region Initialize / Uninitialize

        /// <summary>
        /// USBを初期化します。
        /// </summary>
        /// <param name="handle"></param>
        public static void Initialize(IntPtr handle)
        {
            //Winodw Serviceのタイミングと合わせるためにWait方式として追加 Wait:500ms以上を確認
            UsbServer_ = new UsbFsm70ServerClass(handle);
            // Every USB helper dereferences the server created above, so this method must run
            // before any of them; the window handle is only passed on to the server.
            UsbServer.Attached += Usb_Attached;
            UsbServer.Detached += Usb_Detached;
            usbAttachTimer_.Interval = USB_ATTACH_WAIT_INTERVAL;
            usbAttachTimer_.Tick += usbAttachTimer_Tick;
        }

        static void Usb_Attached(object sender, EventArgs e)
        {
            // Only starts the timer; the device is probed on the tick 500 ms later, once the
            // driver has settled.
            usbAttachTimer_.Start();
        }

        static void usbAttachTimer_Tick(object sender, EventArgs e)
        {
            // The timer is stopped first so each attach is handled once. Because this is a Windows
            // Forms timer, the tick and the probing below run on the UI thread.
            usbAttachTimer_.Stop();
            ResetConnection();
            isUpgradeMode_ = CheckUpgradeMode();
            if (isUpgradeMode)
            {
                RaiseAttachAndDetachEvent(true);
            }
            else
            {
                // This normal-mode branch does not set isAttached_; only the upgrade-mode branch
                // goes through RaiseAttachAndDetachEvent.
                AttachUsbFirst(true);
            }
        }

        static void Usb_Detached(object sender, EventArgs e)
        {
            // Cancels a pending attach tick, so a quick unplug does not lead to probing a missing
            // device.
            usbAttachTimer_.Stop();
            RaiseAttachAndDetachEvent(false);
        }

        /// <summary>
        /// Records the state and calls the delegate for the current mode, so isUpgradeMode must
        /// already match the device before an attach is raised.
        /// </summary>
        public static void RaiseAttachAndDetachEvent(bool isAttached)
        {
            isAttached_ = isAttached;
            if (isUpgradeMode)
                AttachUsbOnPcugMode(isAttached);
            else
                AttachUsbOnNormalMode(isAttached);
        }

        public static void ShowMessageIfImproperModel()
        {
            if (!FsmParam.Is31S())
                MessageBox.Show(FsmText.LABEL_IMPROPER_MODEL);
        }

        public static void ResetConnection()
        {
            lock (UsbLock)
            {
                UsbServer.ResetDevice();
            }
        }

        static bool CheckUpgradeMode()
        {
            // Probe order: wait, send the version command, expect an 8-byte header whose byte 7 is
            // 0x10 (the value SendPcugCommand writes at that index), then read the version and the
            // model name. Any failure on the way means normal mode, and a failed send also clears
            // the receive buffer.
            Thread.Sleep(MODE_CHANGE_WAIT_INTERVAL);
            if (SendPcugCommand(FsmPCUGConst.COMMAND_FOR_VERSION, 0x00, USB_DEFAULT_TIMEOUT))
            {
                UsbServer.Clear();
                return false;
            }
            byte[] binary;
            if (ReceiveFixedBinary(out binary, 8, USB_DEFAULT_TIMEOUT))
                return false;
            if (!binary[7].Equals((byte)0x10)) return false;
            string version = RequestInformationOnUpgradeMode(FsmPCUGConst.COMMAND_FOR_VERSION);
            VersionManager.SetCurrentFirmwareVersion(version);
            string modelname = RequestInformationOnUpgradeMode(FsmPCUGConst.COMMAND_FOR_MODELNAME);
            VersionManager.SetModelName(modelname);
            return true;
        }

        /// <summary>
        /// Returns true only when the ?UPG command is not acknowledged; if the device is already in
        /// upgrade mode, nothing is sent and false is returned. After a 2 s wait the normal-mode
        /// handler gets a detach and the upgrade handler an attach, while isUpgradeMode_ itself
        /// stays unchanged here.
        /// </summary>
        public static bool RequestUpgradeMode()
        {
            if (isUpgradeMode)
                return false;
            if (SendTextAndReceiveResponse("?UPG", USB_DEFAULT_TIMEOUT))
                return true;//異常終了
            Thread.Sleep(2000);
            AttachUsbOnNormalMode(false);
            AttachUsbOnPcugMode(true);
            return false;
        }

        /// <summary>
        /// Returns true on failure, with splicerInformation left null. In upgrade mode the array
        /// holds the model name and then the firmware version; in normal mode it holds the four
        /// queried values in request order.
        /// </summary>
        public static bool RequestSplicerInformation(out string[] splicerInformation)
        {
            splicerInformation = null;
            ResetConnection();

            if (isUpgradeMode)
            {
                string modelName = RequestInformationOnUpgradeMode(FsmPCUGConst.COMMAND_FOR_MODELNAME);
                string firmVersion = RequestInformationOnUpgradeMode(FsmPCUGConst.COMMAND_FOR_VERSION);
                if (modelName == null || firmVersion == null)
                    splicerInformation = null;
                else
                    splicerInformation = new string[] { modelName, firmVersion };
            }
            else
            {
                splicerInformation = RequestSplicerOnNormalMode(
                    new string[] { 
    					"MODELNAME", "FIRMVER" , "SERNUM" , "LICENSEDAREA"});
            }
            return splicerInformation == null;
        }

        public static string RequestInformationOnUpgradeMode(byte commnad)
        {
            if (SendPcugCommand(commnad, 0x00, USB_DEFAULT_TIMEOUT))
                return null;
            byte[] binary;
            if (ReceiveFixedBinary(out binary, 24, USB_DEFAULT_TIMEOUT))
                return null;
            // The reply is 24 bytes, with the text starting at offset 8. Bytes are copied up to
            // the first zero, which is copied too and then removed, along with any other zeros, by
            // the Replace below.
            byte[] temp = new byte[FsmPCUGConst.INFORMATION_LENGTH];
            for (int i = 0; i < FsmPCUGConst.INFORMATION_LENGTH; i++)
            {
                temp[i] = binary[i + 8];
                if (temp[i] == 0x00)
                    break;
            }
            return System.Text.Encoding.ASCII.GetString(temp).Replace("\0", "");
        }


        /// <summary>
        /// Example: parameters MODELNAME and FIRMVER send =INF|MODELNAME|FIRMVER, and a reply of
        /// =INF|MODELNAME=A1|FIRMVER=2.0 yields A1 and 2.0. Values are matched by position, so the
        /// reply must list them in request order; a reply with a different first term or count
        /// returns null.
        /// </summary>
        public static string[] RequestSplicerOnNormalMode(string[] parameters)
        {
            string commandText = "=INF";
            foreach (string parameter in parameters)
                commandText += "|" + parameter;
            string returnStr = SendTextAndReceiveText(commandText, USB_DEFAULT_TIMEOUT);
            if (returnStr == null || returnStr == "") return null;
            string[] returnTerms = returnStr.Split('|');
            if (!returnTerms[0].Equals("=INF")) return null;
            if (!returnTerms.Length.Equals(parameters.Length + 1)) return null;
            ArrayList values = new ArrayList();
            for (int i = 0; i < parameters.Length; i++)
                values.Add(returnTerms[i + 1].Replace(parameters[i] + "=", ""));
            return (string[])values.ToArray(typeof(string));
        }

        // 排他処理Begin
        public static bool StartTransfer()
        {
            // Returns true (busy) when a key is already held; otherwise it takes the key and
            // returns false. EndTransfer clears the key whoever took it.
            if (keyObject_ != null)
                return true;
            keyObject_ = new object();
            return false;
        }

        public static bool EndTransfer()
        {
            keyObject_ = null;
            return false;
        }

        public static bool CheckTransfer()
        {
            return keyObject_ != null;
        }

        public static void Uninitialize()
        {
            // Reports a detach to the handler for the current mode before the driver is released,
            // so handlers run while the server still exists.
            if (isAttached == true)
            {
                if (isUpgradeMode == true)
                    AttachUsbOnPcugMode(false);
                else
                    AttachUsbOnNormalMode(false);
            }
            lock (UsbLock)
            {
                UsbServer_.UninitDriver();
            }
        }


        public static void ClearBuffer()
        {
            lock (UsbLock)
            {
                UsbServer_.Clear();
            }
        }

        public static bool SendBinary(byte[] binary, int timeout)
        {
            int ret;
            lock (UsbLock)
            {
                ret = UsbServer_.SendBinary(ref binary, binary.Length, timeout);
            }
            // The server returns 0 on success; any other value becomes true, the error result.
            return !ret.Equals(0);
        }


        public static bool ReceiveFixedBinary(out byte[] binary, int length, int timeout = USB_DEFAULT_TIMEOUT)
        {
            lock (UsbLock)
            {
                binary = UsbServer_.Read(length,timeout);
            }
            // A null read and a short read both count as errors, so a true result says nothing
            // about how many bytes arrived.
            return binary == null ? true : !binary.Length.Equals(length);
        }

        public static bool SendPcugCommand(byte command, int sector = 0, int timeout = USB_DEFAULT_TIMEOUT)
        {
            byte[] binary;

            // Each command is COMMAND_LENGTH zeroed bytes, with the command at index 1 and the
            // sector's low byte at index 3 (300 becomes 44). Only the model-name and version
            // queries also set index 7 to 0x10, the value CheckUpgradeMode expects back.
            if (command == FsmPCUGConst.COMMAND_FOR_MODELNAME || command == FsmPCUGConst.COMMAND_FOR_VERSION)
            {
                binary = new byte[FsmPCUGConst.COMMAND_LENGTH];
                binary[1] = command;
                binary[3] = (byte)sector;
                binary[7] = 0x10;
                return SendBinary(binary, timeout);
            }
            else
            {
                binary = new byte[FsmPCUGConst.COMMAND_LENGTH];
                binary[1] = command;
                binary[3] = (byte)sector;
                return SendBinary(binary, timeout);
            }
        }

        static void ResetPipe()
        {
            Thread.Sleep(100);
        }

        public static byte[] SendTextAndFixedBinary(string command, int length, int timeout)
        {
            byte[] binary = new byte[length];
            lock (UsbLock)
            {
                UsbServer_.SendText(command, timeout);
                binary = UsbServer_.Read(length,timeout);
            }
            // The result of SendText is not checked; only a reply of exactly length bytes is
            // returned, and anything else gives null.
            return binary==null||!binary.Length.Equals(length) ? null : binary;
        }

        public static bool SendTextAndSendBinary(string command, byte[] binary, int timeout)
        {
            int flg;
            lock (UsbLock)
            {
                if (UsbServer_.SendText(command, timeout) != 0)
                    return true;
                flg = UsbServer_.SendBinary(ref binary, binary.Length, timeout);
            }
            return !flg.Equals(0) ? true : false;
        }

        public static bool SendTextAndBinaryAndReceiveResponse(string command, byte[] binary, int timeout = USB_DEFAULT_TIMEOUT)
        {
            lock (UsbLock)
            {
                UsbServer_.SendText(command, timeout);
                byte[] response = UsbServer_.ReceiveBinary(timeout);
                // The binary payload is sent only after a one-byte reply other than 0x15; any
                // other reply length, or that byte, returns true without sending it.
                if (response.Length != 1)
                    return true;
                if (response[0] == 0x15)
                    return true;
                int ret = UsbServer_.SendBinary(ref binary, binary.Length, timeout);
                if (!ret.Equals(0))
                    return true;
            }
            return false;
        }

        /// <summary>
        /// USBにテキストコマンドを送信し、レスポンスコード([ACK], [NAK])をチェックします。
        /// </summary>
        /// <param name="text">テキストコマンド</param>
        /// <param name="timeout">デフォルト値は1000</param>
        /// <returns>エラーが発生した場合には、trueが返ります。</returns>
        public static bool SendTextAndReceiveResponse(string text, int timeout = USB_DEFAULT_TIMEOUT)
        {
            string response;
            lock (UsbLock)
            {
                UsbServer_.SendText(text, timeout);
                // Waits 100 ms between command and reply. Only an exact match with the server's
                // ACK string counts as success, so NAK or any other text returns true.
                Thread.Sleep(100);
                response = UsbServer_.ReceiveText(timeout);
            }
            return response.Equals(UsbServer_.ACK) ? false : true;
        }

        /// <summary>
        /// USBにテキストコマンドを送信し、その戻り値をテキストで返します。
        /// </summary>
        /// <param name="text"></param>
        /// <param name="timeout"></param>
        /// <returns></returns>
        public static string SendTextAndReceiveText(string text, int timeout = USB_DEFAULT_TIMEOUT, int receivewait=0)
        {
            string response;
            lock (UsbLock)
            {
                // The send always uses the default timeout, and timeout applies to the receive
                // only; receivewait is slept while the lock is held. A failed send or a NAK gives
                // null, and an ACK becomes the literal [ACK].
                if (UsbServer_.SendText(text, USB_DEFAULT_TIMEOUT) != 0)
                    return null;
                Thread.Sleep(receivewait);
                response = UsbServer_.ReceiveText(timeout);
            }
            if (response.Equals(ResponseCodes.NAK))
                return null;
            else if (response.Equals(ResponseCodes.ACK))
                response = "[ACK]";
            return response;
        }

        /// <summary>
        /// USBにテキストコマンドを送信し、その戻り値をバイナリ配列で返します。
        /// </summary>
        /// <param name="text"></param>
        /// <param name="timeout"></param>
        /// <returns></returns>
        public static byte[] SendTextAndReceiveFlexibleBinary(string text, int timeout)
        {
            byte[] response;
            lock (UsbLock)
            {
                if (UsbServer_.SendText(text, USB_DEFAULT_TIMEOUT) != 0)
                    return null;
                response = UsbServer_.ReceiveBinary(timeout);
            }
            return response == null || response.Length == 0 ? null : response;
        }

        /// <summary>
        /// USBにテキストコマンドを送信し、その戻り値をバイナリ配列で返します。
        /// 事前にUsbThreadによるタスク実行処理が必要なコマンドに対して使用してください。
        /// </summary>
        /// <param name="text"></param>
        /// <param name="timeout"></param>
        /// <returns></returns>
        public static byte[] SendCommandAndReceiveFlexibleBinary(string command, int timeout)
        {
            byte[] response;
            lock (UsbLock)
            {
                response = UsbServer_.CommandAndReceiveBinary(command, timeout);
            }
            // A null reply, an empty one and one starting with byte 0x15 all give null, so callers
            // cannot tell them apart.
            return response == null || response.Length == 0 || response[0] == 0x15 ? null : response;
        }

        public static bool SendCommandAndSendBinary(string command, byte[] binary, int timeout)
        {
            bool isError;
            lock (UsbLock)
            {
                isError = UsbServer_.CommandAndSendBinary(command, ref binary, binary.Length, timeout);
            }
            return isError;
        }
        #endregion

    }
}
