namespace DATACONNECTION_70
{
    /// <summary>
    /// Constants definition
    /// </summary>
    internal static class FsmConst
    {
        public const int MAX_SPLICE_MODE_COUNT  = 100;      // 100Page
        public const int MAX_HEAT_MODE_COUNT    = 30;       // 30Page
        public const int MAX_MEMORY_COUNT       = 2000;     // 2000chu
        public const int MAX_IMAGE_COUNT        = 100;      // 100Woen

        /// <summary>
        /// This series uses 2048-byte blocks here, so 6144 bytes make 3 blocks, unlike the 31
        /// series.
        /// </summary>
        public const int DATA_SIZE_SECRET           = 6144; // 6KByte = 3 (Block)
        public const int DATA_SIZE_FLUID            = 176;  // 176Byte
        public const int DATA_SIZE_ARC_CALIBRATION  = 84;   // 84Byte
        public const int DATA_SIZE_IPA              = 4100; // 4100Byte
        /// <summary>
        /// That is 129 values of 4 bytes each: 129 * 4 = 516.
        /// </summary>
        public const int DATA_SIZE_FIBER_DATA       = 516;  // 516Byte = 4 (Long) * 129
        public const int ARC_CAL_COUNT              = 301;  // 301 (Count)
        public const int IPA_COUNT                  = 100;  // 100 (Count)
        /// <summary>
        /// The stored count is one higher than this value, because one extra entry holds the
        /// one-shot flag.
        /// </summary>
        public const int FIBER_DATA_COUNT           = 300;  // 300 (Count) + 1 (Count OneShot Flag Count)
    }
}
