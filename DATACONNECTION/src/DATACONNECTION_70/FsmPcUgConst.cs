/*
 * Holds the SS-70 upgrade settings: USB IDs, command bytes, the flash address map and the ROM file
 * filter. GetSectorInformation maps a sector number to its address range. The ranges it returns
 * line up with the program and information addresses defined here.
 */
using System;
using static DATACONNECTION.Pcug;

namespace DATACONNECTION_70
{
    static class FsmPCUGConst
    {
        //==================================================

        public const String SERIES_NAME         = "SS-70";
        public const Int16 USB_VENDER_ID        = 0x1243;
        public const Int16 USB_PRODUCT_ID       = 0x0006;

        //==================================================

        public const Byte COMMAND_UPGRADE_MODE      = 0x00;
        public const Byte COMMAND_ERASE             = 0x22;
        public const Byte COMMAND_WRITE             = 0x20;
        public const Byte COMMAND_READ              = 0x21;
        public const Byte COMMAND_RESTART           = 0xff;
        public const Byte COMMAND_FOR_MODELNAME     = 0x23;
        public const Byte COMMAND_FOR_VERSION       = 0x24;

        public const Int32 COMMAND_LENGTH           = 8;

        //==================================================

        public const UInt32 ADDRESS_OFFSET              = 0x000000;
        public const UInt32 ADDRESS_ROM_START           = 0x000000;
        public const UInt32 ADDRESS_ROM_SIZE            = 0x800000;
        public const UInt32 ADDRESS_ROM_END             = 0x7FFFFF;
        public const UInt32 ADDRESS_PROGRAM_START       = 0x010000;
        public const UInt32 ADDRESS_PROGRAM_END         = 0x7FFFFF;
		/// <summary>
		/// With INFORMATION_LENGTH of 0x10, the model field spans 0x7FE000–0x7FE00F and the version
		/// field starts right after it at 0x7FE010. Both lie in sector 134.
		/// </summary>
		public const UInt32 ADDRESS_OF_MODEL            = 0x7FE000 + ADDRESS_OFFSET;
		public const UInt32 ADDRESS_OF_VERSION          = 0x7FE010 + ADDRESS_OFFSET;

        public const Int32  INFORMATION_LENGTH          = 0x10;

		public const Int32  TEST_VERSION_POSITION       = 0x08;

        //==================================================

        public const Int32  SECTOR_PROGRAM_START        = 1;
        /// <summary>
        /// Sector 1 starts at 0x010000 and sector 134 ends at 0x7FFFFF, which matches
        /// ADDRESS_PROGRAM_START and ADDRESS_PROGRAM_END.
        /// </summary>
        public const Int32  SECTOR_PROGRAM_END          = 134;

        //==================================================

        public const String ROM_FILE_EXTENTION          = ".run";
        public const string ROM_FILE_FILTER             = "run Files (*.run;*.RUN)|*.run;*.RUN";

        //==================================================

        /// <summary>
        /// Gets the information of specified sector number.
        /// </summary>
        /// <param name="sectorNumber">Sector number.</param>
        /// <param name="sectorInfo">The information of the specified sector.</param>
        /// <returns>
        /// true  : Failed to get sector information.
        /// false : Success to get sector information.
        /// </returns>
        public static bool GetSectorInformation(Int32 sectorNumber, out StSectorInformation sectorInfo)
        {
            // This is set before the range checks, so the out struct is fully assigned on every
            // path, including failure.
            sectorInfo.sectorNumber = sectorNumber;
            if ((0 <= sectorNumber) && (sectorNumber <= 126))
            {
                // Sectors 0–126 are 64 KiB each. For example, sector 1 gives 0x10000–0x1FFFF, and
                // sector 126 ends at 0x7EFFFF.
                sectorInfo.sectorSize   = 0x10000;
                sectorInfo.startAddress = sectorInfo.sectorSize * (UInt32)sectorNumber;
                sectorInfo.endAddress   = sectorInfo.sectorSize * (UInt32)(sectorNumber + 1) - 1;
                return false;
            }
            else if ((127 <= sectorNumber) && (sectorNumber <= 134))
            {
                // Sectors 127–134 are 8 KiB each and continue at 0x7F0000, right after sector 126.
                // For example, sector 134 gives offset 7 × 0x2000, so 0x7FE000–0x7FFFFF.
                sectorInfo.sectorSize   = 0x2000;
                sectorInfo.startAddress = sectorInfo.sectorSize * (UInt32)(sectorNumber - 127) + 0x7F0000;
                sectorInfo.endAddress   = sectorInfo.sectorSize * (UInt32)((sectorNumber - 127) + 1) - 1 + 0x7F0000;
                return false;
            }
            else
            {
                // Any out-of-range number, including negatives, zeroes the size and addresses and
                // returns true.
                sectorInfo.sectorSize   = 0;
                sectorInfo.startAddress = 0;
                sectorInfo.endAddress   = 0;
                return true;
            }
        }
    }
}
