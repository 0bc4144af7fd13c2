/*
 * Drives a firmware upgrade over USB. It asks the device for its model, its version and a file-id
 * reply, then streams a ROM image held in static buffers to the device flash in 4 KiB chunks,
 * reading each chunk back to compare it. Every flash command travels as an 8-byte big-endian
 * Header (command, param, size) built by Send and parsed by Receive, and CommandWrite and
 * CommandRead check that the reply echoes the request. Before DoUpgrade runs, WriteROMData must be
 * allocated through EnableROMBuffer and filled, WriteROMDataLength must be set, and the
 * startData/offsetAdd region tables must be prepared. Public bool methods return true on failure,
 * and some failure paths also leave a text in errorMessage.
 */
using System;
using System.Linq;
using DATACONNECTION;

namespace DATACONNECTION
{
    // PCUG通信
    class Pcug
    {
        // 送受信タイムアウト
        public enum Timeout
        {
            /// <summary>
            /// Send and Receive cast these to int for the FsmUSBComm calls; the Write and Read
            /// pairs are the limits CommandWrite and CommandRead use for each chunk.
            /// </summary>
            DefaultSend = 500,
            DefaultReceive = 1000,
            WriteSend = 20 * 1000,
            WriteReceive = 10 * 1000,
            ReadSend = 10 * 1000,
            ReadReceive = 20 * 1000,
        };

        // Header の Command 用パラメータ列挙型
        public enum Command
        {
            /// <summary>
            /// Codes are 16-bit in Header, but GetInformation and RequestRestart narrow Model,
            /// Version and Reboot to a byte for SendPcugCommand; all three fit in one byte.
            /// </summary>
            Upgrade = 0x0010,
            Model = 0x0020,
            Version = 0x0021,
            SBLVersion = 0x0022,
            FlashWriteNand = 0x0040,
            FlashReadNand = 0x0041,
            FlashWriteNor = 0x0042,
            FlashReadNor = 0x0043,
            Reboot = 0x0080,
        };

        // セクタ情報構造体
        public struct StSectorInformation
        {
            public int sectorNumber;
            public uint startAddress;
            public uint endAddress;
            public uint sectorSize;
        }

        // ROM情報構造体
        public struct StROMInformation
        {
            public string modelName;
            public string version;
            public string checksum8bit;
            public string checksum32bit;

            // 構造体の要素をクリア
            public void Clear()
            {
                modelName = "";
                version = "";
                checksum8bit = "";
                checksum32bit = "";
            }
        }

        // USB通信データヘッダ
        public class Header
        {
            // ヘッダのバイト数
            private const int length = 8;
            /// <summary>
            /// Wire layout from ToByteArray: bytes 0-1 hold command, bytes 2-5 hold param and bytes
            /// 6-7 hold size, each most significant byte first.
            /// </summary>
            private UInt16 command;
            private UInt32 param;
            private UInt16 size;

            // ヘッダのサイズ
            public int Length
            {
                get { return length; }
            }

            public Command Command
            {
                get { return (Command)command; }
            }

            public uint Param
            {
                get { return param; }
            }

            public UInt16 Size
            {
                get { return size; }
            }

            // コンストラクタ
            public Header()
            {
                command = 0;
                param = 0;
                size = 0;
            }

            /// <summary>
            /// size is the payload length that follows the header; callers pass count cast to
            /// UInt16, so one chunk must stay at or below 65535 bytes.
            /// </summary>
            public Header(Command request, uint param, UInt16 size)
            {
                this.command = (UInt16)request;
                this.param = param;
                this.size = size;
            }

            public byte[] ToByteArray()
            {
                // Example: FlashWriteNand (0x0040) at param 0x00080000 with size 0x1000 gives 00
                // 40 00 08 00 00 10 00.
                byte[] data = new byte[] {
                    (byte)(command >> 8),
                    (byte)(command),
                    (byte)(param >> 24),
                    (byte)(param >> 16),
                    (byte)(param >> 8),
                    (byte)(param),
                    (byte)(size >> 8),
                    (byte)(size),
                };
                return data;
            }

            public Header ToHeader(byte[] data)
            {
                // Shorter input leaves the previous field values untouched; the same instance is
                // returned either way, so Receive can parse into the header it was given.
                if (data.Length >= length)
                {
                    //ヘッダ情報をセットする
                    command = (UInt16)(data[0] << 8 | data[1]);
                    param = (UInt32)(data[2] << 24 | data[3] << 16 | data[4] << 8 | data[5]);
                    size = (UInt16)(data[6] << 8 | data[7]);
                }
                return this;
            }
        }

        // 定数定義
        private const int DATA_TRANSFER_TIMEOUT = 5000;

        // データ転送用配列
        public static byte[] WriteROMData;
        /// <summary>
        /// Number of valid image bytes; DoUpgrade transfers this many, not the full buffer length.
        /// </summary>
        public static int WriteROMDataLength;

        /// <summary>
        /// Parallel tables: when DoUpgrade's chunk index equals startData[i], writing moves to
        /// flash address offsetAdd[i] and the per-region offsets restart at zero; only the first
        /// match is used.
        /// </summary>
        public static int[] startData = new int[8];
        public static UInt32[] offsetAdd = new UInt32[8];

        /// <summary>
        /// Read position into WriteROMData for ReadROMData; DoUpgrade resets it to zero before each
        /// run.
        /// </summary>
        int counter;

        // BLEMod Verison.
        public static string BLEModuleVersion;

        // delegate方
        public DelChangeStatus ChangeStatus;
        public DelStartProgress StartProgress;
        public DelReportProgress ReportProgress;
        public DelEndProgress EndProgress;

        // ROM情報
        public StROMInformation newMotFirmware;
        public StROMInformation currentFirmware;

        // エラーメッセージ
        string errorMessage_;

        // Property
        public bool isDataReady
        {
            // Ready means only that the buffer exists; neither its contents nor WriteROMDataLength
            // is checked here.
            get { return !ReferenceEquals(WriteROMData, null); }
        }

        public string errorMessage
        {
            get { return errorMessage_; }
        }

        private string errorInformation
        {
            // Always yields an empty string, so the restart error text ends right after the colon.
            get { return ""; }
        }


        StSectorInformation currentSector_;
        private StSectorInformation currentSector
        {
            get { return currentSector_; }
        }

        byte[] sectorBuffer_;
        private byte[] sectorBuffer
        {
            get { return sectorBuffer_; }
        }

        public string newFirmwareVersion
        {
            get { return newMotFirmware.version; }
        }

        // Methods
        // ROM Dataバッファのクリア
        public void EnableROMBuffer(bool enable)
        {
            // ROM 格納バッファをクリア
            if (enable)
            {
                // Every byte of the ADDRESS_ROM_SIZE buffer starts as 0xFF. Disabling drops the
                // buffer and also clears the image details held in newMotFirmware.
                WriteROMData = new byte[FsmPCUGConst.ADDRESS_ROM_SIZE];
                for (uint i = 0; i < FsmPCUGConst.ADDRESS_ROM_SIZE; i++)
                {
                    WriteROMData[i] = 0xff;
                }
            }
            else
            {
                WriteROMData = null;
                newMotFirmware.Clear();
            }
        }

        // アップグレードモードかどうかの判定
        public bool CheckUpgradeMode()
        {
            // The reply is a fixed 8 bytes; byte 6 carries the status, and any value but zero is
            // reported as a state error.
            byte[] response;

            // リクエストコマンド送信
            if (FsmUSBComm.SendPcugCommand(FsmPCUGConst.COMMAND_UPGRADE_MODE, 0, 1000))
            {
                // A true return from an FsmUSBComm send or receive call is treated as failure
                // here, as it is everywhere in this class.
                errorMessage_ = "Upgrade Mode Error ( send ).";
                return true;
            }

            // データ受信
            if (FsmUSBComm.ReceiveFixedBinary(out response, 8, 1000))
            {
                errorMessage_ = "Upgrade Mode Error ( receive ).";
                return true;
            }

            // ステータス
            if (!response[6].Equals((byte)0x00))
            {
                errorMessage_ = "State Error.";
                return true;
            }

            return false;

        }

        // アップグレードモードのみ。モデル名とバージョンを取得する
        public bool GetModelAndVersion()
        {
            // usb接続確認
            if (!FsmUSBComm.isAttached) return true;

            // モデル名
            byte[] modelnameByte = GetInformation((byte)Command.Model);
            // A null from GetInformation means its send or receive failed; its errorMessage stays
            // set and true is returned.
            if (modelnameByte == null) return true;

            currentFirmware.modelName = ByteToModelName(modelnameByte);

            // バージョン
            byte[] versionByte = GetInformation((byte)Command.Version);
            if (versionByte == null) return true;
            
            currentFirmware.version = ByteToVersion(versionByte);
            // A version reading exactly XX.XXX is stored as "0" and reported to VersionManager,
            // and the file-id query below is skipped.
            if (currentFirmware.version.CompareTo("XX.XXX") == 0)
            {
                currentFirmware.version = "0";
                // Update情報に現在のバージョンを設定
                VersionManager.SetCurrentFirmwareVersion("0");
                return false;
            }
            // mot file 判定
            byte[] fileidByte = GetInformation(0x51);
            if (fileidByte[0] != '0')
            {
                currentFirmware.version = "0";
                // Update情報に現在のバージョンを設定
                VersionManager.SetCurrentFirmwareVersion("0");
            }
            
            return false;

        }

        public byte[] GetInformation(byte command)
        {
            // Result buffer of INFORMATION_LENGTH bytes, zero-filled on allocation; callers read
            // it as NUL-terminated text.
            byte[] dataByte = new byte[FsmPCUGConst.INFORMATION_LENGTH];
            
            if (FsmUSBComm.SendPcugCommand(command, 0, 1000))
            {
                errorMessage_ = "Information Error ( Send ).";
                return null;
            }

            // データ受信
            byte[] response;
            // The reply is read as 24 bytes; the 0x51 case below decides from the reply bytes
            // before this error flag is consulted.
            bool error = FsmUSBComm.ReceiveFixedBinary(out response, 8 * 3, 1000);

            // For 0x51, bytes 0, 1 and 2 must be 0, the command and 0. Example: a reply starting
            // 00 51 00 gives '0', and any other first three bytes give '1'. Byte 1 is set to zero
            // so the result reads as a one-character string.
            if (command == 0x51) // for mot file 判定
            {
                // 0x51 の正常な返信は sid(0xf1)+cmd+0x00
                if (response[0] == 0 && response[1] == command && response[2] == 0)
                {
                    dataByte[0] = (byte)'0'; // New
                }
                else
                {
                    dataByte[0] = (byte)'1'; //old
                }
                dataByte[1] = 0x00;
                return dataByte;
            }

            if (error)
            {
                errorMessage_ = "Information Error ( Receive ).";
                return null;
            }

            // Text starts at reply offset 8, after an 8-byte header. Copying stops right after the
            // first zero byte, which is copied too, and the remaining bytes stay zero from
            // allocation.
            for (int i = 0; i < FsmPCUGConst.INFORMATION_LENGTH; i++)
            {
                dataByte[i] = response[i + 8];
                if (dataByte[i] == 0x00) break;
            }
            return dataByte;
        }

         // ファームウェアアップグレード
         public bool DoUpgrade()
         {
             // Both chunk buffers are 4 KiB, so a full chunk fits the UInt16 size field of Header.
             byte[] WriteData = new byte[0x00001000]; // 転送データ：書込みサイズ

             byte[] afterData = new byte[0x00001000];
             bool oldfw = false;
             int bbchk = 0;
             int blockCount = 0; // 書込み領域内の転送済みバイト数
             int startcount = 0; // 総転送回数
             // Flash address used until a startData entry redirects it: 1024 * 512 = 0x80000.
             UInt32 writePosition = 1024 * 512;

             // USBが接続されていない時
             if (!FsmUSBComm.isAttached)
             {
                 errorMessage_ = "USB Connection Not Ready.";
                 return true;
             }

             // ROMデータが有効でない時
             if (!isDataReady)
             {
                 errorMessage_ = "ROM Data Not Ready.";
                 return true;
             }

             // Start Progress Bar.( 書込みにかかる処理時間は、58%)
             StartProgress(0, 58, null);

             //ROMデータCounterを0に戻しておく
             counter = 0;
             
             // writeCnt counts image bytes accepted so far; cnt counts bad blocks met in the
             // current region; badblockChk is set by CommandWrite and CommandRead.
             int writeCnt = 0;
             int readLen = 0;
             int badblockChk = 0;
             int cnt = 0;

             // 転送サイズ 
             while (writeCnt < WriteROMDataLength)
             {
                 // 読み出しデータ用バッファをクリア
                 System.Array.Clear(afterData, 0, afterData.Length);

                 // 指定値で用意した配列WriteDataに転送データを設定
                 readLen = ReadROMData(WriteData);

                 // 書込み進行状況：全工程のうち58%分
                 ReportProgress((writeCnt + readLen) * 100 / WriteROMDataLength * 58 / 100);

                 // Before the chunk is sent, startcount is the zero-based chunk index. A match in
                 // startData moves writing to that region's base address and restarts both the
                 // bad-block count and the in-region offset.
                 for (int i = 0; i < 8; i++)
                 {
                     if (startData[i] != startcount) continue;
                     writePosition = offsetAdd[i];
                     cnt = 0;
                     blockCount = 0;
                     break;
                 }
                 // Progress for this chunk used integer math on the total after it: 4096 of 8192
                 // bytes gives 4096*100/8192 = 50, then 50*58/100 = 29.
                 startcount++;
                 // ブートローダーへの転送をするプログラム
                 for (int i = 0; i < 5; i++)
                 {
                     // 1回目のWriteBootローダーへのコマンド処理 
                     UInt32 writePos = (UInt32)(writePosition + blockCount);

                     // Up to five attempts per chunk. A failed exchange waits 2 seconds before
                     // retrying, and a failure on the fifth attempt ends the upgrade.
                     if (!CommandWrite(writePos, WriteData, readLen, ref badblockChk))
                     {
                         System.Threading.Thread.Sleep(2000);
                         if (i >= 4) return true; // メモリ書き込み失敗 
                     }
                     else if (badblockChk == 1) // 不良ブロック 
                     {
                         cnt++;
                         // The streak count is only reset when a new region starts, so bad blocks
                         // are counted across chunks within one region. A bad block on the last
                         // attempt leaves the chunk unwritten, which also ends the write.
                         if (cnt > 5 || i >= 4) return true; // 不良ブロックを5回連続で見つけたら処理終了
                         // Skips a whole 0x20000-byte block. blockCount is kept, so the retry
                         // lands at the same offset inside the next block.
                         writePosition += 0x20000; // ブロックサイズ（1024 * 128 ほどで固定) 
                     }
                     else
                     {
                         // Reads back the same address and length into afterData.
                         if (!CommandRead(writePos, afterData, readLen, ref badblockChk, ref oldfw))
                         {
                             // A reply command of 0xFFFF sets oldfw; the chunk is then accepted
                             // without comparison and the retry loop ends.
                             if (oldfw) break;
                             return true; // メモリ読み込み失敗 
                         }
                         // verify compares all 4096 bytes. WriteData is zero-padded past readLen
                         // by ReadROMData, and afterData was cleared before the read, so a short
                         // final chunk can still match. A mismatch ends the upgrade with no retry.
                         if (verify(afterData, WriteData)) // verify検査結果 
                         {
                             break;
                         }
                         else
                         {
                             return true;
                         }
                     }
                 }
                 // Reached only after a chunk is accepted; blockCount becomes the offset of the
                 // next chunk inside the current region.
                 writeCnt = writeCnt + readLen; // 1回データ送信で送った総転送バイト数
                 blockCount = blockCount + readLen;
             }

             // Progress is forced to the full 58 because integer rounding can stop short of it.
             // The header-only write to address 0 that follows has its result ignored, and success
             // is reported regardless.
             ReportProgress(58);
             
             // write command RESET
             CommandWrite(0x00000000, null, 0, ref bbchk);


             // 正常終了 
             ChangeStatus("", null);
             EndProgress();
             // false means success, matching the other public methods.
             return false;
         }

         /// <summary>
         /// Arrays of different length never match; otherwise every byte must be equal.
         /// </summary>
         private bool verify(byte[] d1, byte[] d2)
         {
             // データサイズチェック
             if (d1.Length != d2.Length) return false;

             // データ比較
             for (int i = 0; i < d1.Length; i++)
             {
                 if (d1[i] != d2[i])
                     return false;
             }
             return true;
         }

         // ROMデータの読み込み
         private int ReadROMData(byte[] writeData)
         {
             // Fills writeData from counter onward and returns how many image bytes were taken;
             // bytes past that count are zero. Example with WriteROMDataLength 10000 and a 4096
             // buffer: the reads return 4096, then 4096, then, since 8192 + 4096 > 10000, 10000 %
             // 4096 = 1808. The remainder form works because every earlier read took a full
             // buffer.
             int length = writeData.Length;
             int readLen;

             for (int i = 0; i < length; i++)
             {
                 writeData[i] = 0x00;
             }

             // データシーケンスを行う残りのデータ数をチェック
             if ((counter + length) <= WriteROMDataLength)
             // データサイズ書き込みがそれ以上あるかどうか
             {
                 readLen = length;
             }
             else
             {
                 readLen = WriteROMDataLength % length;
             }

             // 指定分のデータを取得する
             for (int i = 0; i < readLen; i++)
             {
                 writeData[i] = WriteROMData[(counter + i)];
             }

             // カウンタの更新
             counter = counter + readLen;

             // 読み込んだデータ数を返します。
             return readLen;
         }

         /// <summary>
         /// Sends the header plus count data bytes and waits for a header-only reply. Returns false
         /// on a short send, a short reply, or a reply whose command, address or size differs. A
         /// size of 0 where count was expected signals a bad block, returned as true with
         /// badblockChk = 1. With count 0, a zero size matches and is not a bad block.
         /// </summary>
         public bool CommandWrite(UInt32 offset, byte[] data, int count, ref int badblockChk)
         {
             badblockChk = 0;
             // Header作成
             Command command = Command.FlashWriteNand;
             Header cmdWriteHeader = new Header(command, offset, (UInt16)count);

             // 送信
             int sendLen = 0;
             {
                 sendLen = Send(cmdWriteHeader, data, count, Timeout.WriteSend);
                 if (sendLen != (cmdWriteHeader.Length + count)) return false;
             }

             // 応答受信
             Header rspWriteHeader = new Header();
             int recvLen = 0;
             {
                 recvLen = Receive(rspWriteHeader, null, 0, Timeout.WriteReceive);
                 if (recvLen != rspWriteHeader.Length) return false;

                 // 応答内容確認
                 if (rspWriteHeader.Command != command) return false;
                 if (rspWriteHeader.Param != offset) return false;
                 if (rspWriteHeader.Size != count)
                 {
                     if (rspWriteHeader.Size == 0) // 不良ブロック
                     {
                         badblockChk = 1;
                         
                     }
                     else
                     {
                         return false;
                     }
                 }
             }
             return true;
         }

         /// <summary>
         /// Runs the same echo checks as CommandWrite, but the reply also carries count data bytes
         /// into data. oldROM is set when the reply command is 0xFFFF, whether the length check or
         /// the command check failed.
         /// </summary>
         public bool CommandRead(UInt32 offset, byte[] data, int count, ref int badblockChk, ref bool oldROM)
         {
             badblockChk = 0;
             oldROM = false;
             // Readコマンドヘッダ
             Command command = Command.FlashReadNand;
             Header cmdReadFlashHeader = new Header(command, offset, (UInt16)count);

             // Readコマンドヘッダ送信
             {
                 int sendLen = Send(cmdReadFlashHeader, null, 0, Timeout.ReadSend);
                 if (sendLen != cmdReadFlashHeader.Length) return false;
             }

             // Flash from NAND 応答データ受信
             {
                 Header rspReadFlashHeader = new Header();
                 int recvLen = Receive(rspReadFlashHeader, data, count, Timeout.ReadReceive);
                 if (recvLen != (rspReadFlashHeader.Length + count))
                 {
                     if (rspReadFlashHeader.Command == (Command)0xFFFF) oldROM = true;
                     return false;
                 }

                 // 応答内容確認
                 if (rspReadFlashHeader.Command != command)
                 {
                     if (rspReadFlashHeader.Command == (Command)0xFFFF) oldROM = true;
                     return false;
                 }
                 if (rspReadFlashHeader.Param != offset) return false;
                 // A zero size is reported as a bad block with true returned; data is then left
                 // untouched, because Receive copies nothing when the parsed size is 0.
                 if (rspReadFlashHeader.Size != count)
                 {
                     if (rspReadFlashHeader.Size == 0) // 不良ブロック
                     {
                         badblockChk = 1;
                     }
                     else
                     {
                         return false;
                     }
                 }
             }
             return true;
         }

         // データ送信（ヘッダ＋バイナリ）
         public int Send(Header header, byte[] payload, int count, Timeout tim = Timeout.DefaultSend)
         {
             // バイナリデータ分配
             byte[] data = new byte[header.Length + count];
             // The header comes first, then count payload bytes. A null payload leaves the tail as
             // zeros, and every caller shown passes count 0 with null.
             System.Array.Copy(header.ToByteArray(), data, header.Length);
             if (ReferenceEquals(payload, null)) // ヘッダのみ送信
             {
             }
             else
             {
                 System.Array.Copy(payload, 0, data, header.Length, count);
             }

             // 送信
             if (FsmUSBComm.SendBinary(data, (int)tim))
             {
                 // Returns 0 on failure and the full frame length on success; callers compare the
                 // result with header length plus count.
                 return 0;
             }
             return data.Length;
         }

         // データ受信（ヘッダ＋バイナリ）
         public int Receive(Header header, byte[] payload, int count, Timeout tim = Timeout.DefaultReceive)
         {
             // 受け取り分含めたバイナリ作成
             byte[] data = new byte[header.Length + count];
             int recvNum;

             // The out argument replaces the buffer allocated above, so recvNum is the length of
             // the array returned through out.
             if (!FsmUSBComm.ReceiveFixedBinary(out data, data.Length, (int)tim))
             {
                 recvNum = data.Length;
             }
             else
             {
                 recvNum = 0;
             }
             if (recvNum > 0)
             {
                 header.ToHeader(data);
                 // The payload copy needs a non-zero size in the parsed header and a payload
                 // array; count bytes are copied, not Size bytes.
                 if ((header.Size > 0) && !ReferenceEquals(payload, null))
                 {
                     System.Array.Copy(data, header.Length, payload, 0, count);
                 }
             }
             return recvNum;
         }

         // 再起動要求
         public bool RequestRestart()
         {
             // Only the send is checked; no reply is read.
             if (FsmUSBComm.SendPcugCommand((byte)Command.Reboot, 0, 1000))
             {
                 errorMessage_ = "Restart Error : " + errorInformation;
                 return true;
             }

            return false;
            }

         // checksum算出
         private string CalculateChecksum8bit(byte[] ROMData)
         {
             // Adds every byte of the first 0x400000 (4 MiB). The sum cannot overflow: at most 255
             // * 0x400000 = 0x3FC00000. It is formatted as eight uppercase hex digits.
             UInt32 cs = 0;

             for (UInt32 i = 0; i <= 0x003FFFFF; i++)
             {
                 cs += ROMData[i];
             }
             return cs.ToString("X8");
         }

         private string CalculateChecksum32bit(byte[] ROMdata)
         {
             // Reads the same 4 MiB as 1,048,576 big-endian words, the last one starting at
             // 0x3FFFFC. Example: bytes 12 34 56 78 add 0x12345678. This sum can exceed 32 bits
             // and then wraps, unless overflow checking is enabled.
             UInt32 cs32bits = 0;

             for (UInt32 i = 0; i <= 0x003FFFFC; i += 4)
             {
                 cs32bits += (UInt32)((ROMdata[i + 0]) << 24);
                 cs32bits += (UInt32)((ROMdata[i + 1]) << 16);
                 cs32bits += (UInt32)((ROMdata[i + 2]) << 8);
                 cs32bits += (UInt32)(ROMdata[i + 3]);
             }
             return cs32bits.ToString("X8");
         }


            /// <summary>
            /// Keeps every non-NUL byte across all INFORMATION_LENGTH positions, so text after a
            /// NUL is joined on: bytes 'A', 0, 'B' give "AB". The array must hold position +
            /// INFORMATION_LENGTH bytes.
            /// </summary>
            private string ByteToModelName(byte[] byteArray, uint position = 0)
            {
                string modelName = "";

                for (int i = 0; i < FsmPCUGConst.INFORMATION_LENGTH; i++)
                {
                    char c = (char)(byteArray[i + position]);

                    if (!c.Equals('\0'))
                    {
                        modelName += c.ToString();
                    }
                }
                return modelName;
            }

            /// <summary>
            /// Stops at the first NUL: bytes 'A', 0, 'B' give "A". The array must hold position +
            /// INFORMATION_LENGTH bytes.
            /// </summary>
            public string ByteToVersion(byte[] byteArray, uint position = 0)
            {
                string version = "";
                bool flg = false;

                for (int i = 0; i < FsmPCUGConst.INFORMATION_LENGTH; i++)
                {
                    char c = (char)(byteArray[i + position]);

                    if (c.Equals('\0'))
                    {
                        flg = true;
                    }

                    if (!flg)
                    {
                        version += c.ToString();
                    }
                }
                return version;
            }
    }
}
