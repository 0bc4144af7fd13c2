namespace DATACONNECTION
{
    /// <summary>
    /// 31Series constants definition
    /// </summary>
    internal static class FsmConst
    {
        /// <summary>
        /// These counts bound the page and entry indices used for device data.
        /// </summary>
        public const int MAX_SPLICE_MODE_COUNT = 100;   // 100Page
        public const int MAX_HEAT_MODE_COUNT = 30;      // 30Page
        public const int MAX_MEMORY_COUNT = 2000;       // 2000chu
        public const int MAX_IMAGE_COUNT = 100;         // 100Woen

        /// <summary>
        /// The block comments imply 1024-byte blocks, so each of these sizes is a whole number of
        /// blocks.
        /// </summary>
        public const int DATA_SIZE_SECRET = 4096;       // 4KByte = 4 (Block)
        public const int DATA_SIZE_FLUID = 2048;        // 2KByte = 2 (Block)
        public const int DATA_SIZE_LENS_COMP = 10240;   // 10KBytw = 10 (Block)
    }
}
