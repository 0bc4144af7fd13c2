/*
 * Holds the USB identity, command bytes, flash address map and program-file filter for the device,
 * and maps a sector number to its address range. GetSectorInformation computes a layout of 63
 * sectors of 64 KiB followed by eight sectors of 8 KiB, so sector boundaries come from arithmetic
 * rather than from a table. The address constants count from zero, and ADDRESS_OFFSET is kept as a
 * separate value.
 */
using System;



namespace DATACONNECTION
{
    static class FsmPCUGConst
    {
        //■ USB Device
        public const Int16 USB_VENDER_ID = 0x1243;              //!< USBベンダーID
        public const Int16 USB_PRODUCT_ID = 0xA;                //!< USBプロダクトID

        //■ Pcug 
        // パソコン側コマンド
        public const byte COMMAND_UPGRADE_MODE = 0;             //!< アップグレードモードコマンド
        public const byte COMMAND_RESTART = 128;                //!< リスタートコマンド
        public const byte COMMAND_FOR_MODELNAME = 32;           //!< モデル名アドレス読み出し
        public const byte COMMAND_FOR_VERSION = 33;             //!< バージョンアドレス読み出し
        public const byte COMMAND_FOR_FRUSH_DATA_ERROR = 81;    //!< フラッシュデータ異常コマンド
        public const int COMMAND_LENGTH = 8;                    //!< コマンド長

        //■ Address
        public const uint ADDRESS_OFFSET =          0x7000000;  //!< オフセットアドレス
        public const uint ADDRESS_ROM_START =       0;          //!< ROM先頭アドレス
        public const uint ADDRESS_ROM_SIZE =        16 * 1024 * 1024;
        /// <summary>
        /// With a 16 MiB size starting at 0, the inclusive end is 0xFFFFFF; the minus one makes
        /// each *_END value the last valid address rather than one past it.
        /// </summary>
        public const uint ADDRESS_ROM_END =         ADDRESS_ROM_START + ADDRESS_ROM_SIZE - 1;   //!< ROM終端アドレス
        public const uint ADDRESS_PROGRAM_START =   0;                                          //!< プログラム先頭アドレス
        /// <summary>
        /// 4 MiB minus one gives 0x3FFFFF, which is the same last byte that GetSectorInformation
        /// reports for sector 70.
        /// </summary>
        public const uint ADDRESS_PROGRAM_END =     4 * 1024 * 1024 - 1;                        //!< プログラム終端アドレス

        public const uint ADDRESS_OF_MODEL =   0x3AFFD0;         //!< モデル名の格納アドレス
        public const uint ADDRESS_OF_VERSION = 0x3AFFE0;         //!< バージョン情報の格納アドレス

        public const int INFORMATION_LENGTH = 16;               //!< 情報長
        public const int TEST_VERSION_POSITION = 8;             //!< テストバージョン表示位置

        public const int SECTOR_PROGRAM_START = 0;  //!< プログラムのスタートセクター
        public const int SECTOR_PROGRAM_END = 0x3A; //!< プログラムのエンドセクター
        public const int SECTOR_MESSAGE_START = 21; //!< メッセージのスタートセクター
        public const int SECTOR_MESSAGE_END = 54;   //!< メッセージのエンドセクター

        /// <summary>
        /// Returns false for a known sector and true when the number is out of range, so callers
        /// must treat true as the error. Every branch sets the size and both addresses besides the
        /// number, as an out parameter requires.
        /// </summary>
        public static bool GetSectorInformation(int sectorNumber, out Pcug.StSectorInformation sectorInfo)
        {
            sectorInfo.sectorNumber = sectorNumber;

            if (0 <= sectorNumber && sectorNumber <= 62)
            {
                sectorInfo.sectorSize = 64 * 1024;
                // Sectors 0 to 62 are 64 KiB each; for example, sector 62 spans 0x3E0000 to
                // 0x3EFFFF.
                sectorInfo.startAddress = sectorInfo.sectorSize * (uint)sectorNumber;
                sectorInfo.endAddress = sectorInfo.sectorSize * (uint)(sectorNumber + 1) - 1;

                return false;
            }
            else if (63 <= sectorNumber && sectorNumber <= 70)
            {
                sectorInfo.sectorSize = 8 * 1024;
                // Sectors 63 to 70 are 8 KiB each, counted from 0x3F0000 just after sector 62:
                // sector 63 spans 0x3F0000 to 0x3F1FFF, and sector 70 spans 0x3FE000 to 0x3FFFFF.
                sectorInfo.startAddress = sectorInfo.sectorSize * (uint)(sectorNumber - 63) + 0x3F0000;
                sectorInfo.endAddress = sectorInfo.sectorSize * (uint)(sectorNumber - 63 + 1) - 1 + 0x3F0000;

                return false;
            }
            else
            {
                sectorInfo.sectorSize = 0;
                sectorInfo.startAddress = 0;
                sectorInfo.endAddress = 0;

                return true;
            }
        }

        public const string ROM_FILE_EXTENTION = ".mot";        //!< プログラムファイルの拡張子
        public const string ROM_FILE_FILTER = "mot Files (*.mot;*.MOT)|*.mot;*.MOT";   //!< プログラムファイルのフィルター
    }
}
