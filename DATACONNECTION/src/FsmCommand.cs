/*
 * Collects the fixed command and parameter strings sent to the device, and builds a three-entry
 * command set for each process: the bare ID, then its '%' and '#' prefixed forms, except for
 * memory, which uses a data command and an empty third slot.
 */
namespace DATACONNECTION
{
    /// <summary>
    /// stfsmコマンドに関する情報を持つ構造体
    /// </summary>
    struct FsmCommand
    {
        // コマンド・パラメータ
        public const string GET_INFORMATION = "=INF";          //!< データ取得コマンド
        public const string PARAMETER_MODEL_NAME = "MODELNAME";    //!< モデル名パラメータ
        public const string PARAMETER_SERIAL_NUMBER = "SERNUM";    //!< シリアル番号パラメータ
        public const string PARAMETER_FIRMWARE_VERSION = "FIRMVER";    //!< ファームウェアバージョンパラメータ
        public const string PARAMETER_LOCALE = "LICENSEDAREA"; //!< ロケールパラメータ

        public const string ENTER_UPGRADE_MODE = "?UPG"; //!< アップグレードモード

        // 処理コール用ID
        public const string ID_SPLICE = "SPL"; //!< 融着機処理
        public const string ID_HEAT = "HEAT";  //!< 加熱器処理
        public const string ID_UTILITY = "UTY";//!< ユーティリティ処理
        public const string ID_MEMORY = "MEM"; //!< データメモリ処理

        // 処理コマンド
        public const string MEMORY_COUNT = "=MEM|COUNT";	// !MEMORYに蓄積されている件数取得
        public const string UNLOCK = "!BPSLC";	//!< ロック解除コマンド

        /// <summary>
        /// Each getter builds a new array on every call, so a caller may change its copy without
        /// affecting later callers; the three slots line up by position across all four sets.
        /// </summary>
        static public string[] COMMANDS_SPLICE
        {
            get
            {
                return new string[]
                {
                    FsmCommand.ID_SPLICE,
                    "%" + FsmCommand.ID_SPLICE,
                    "#" + FsmCommand.ID_SPLICE,
                };
            }
        }

        static public string[] COMMANDS_HEAT
        {
            get
            {
                return new string[]
                {
                    FsmCommand.ID_HEAT,
                    "%" + FsmCommand.ID_HEAT,
                    "#" + FsmCommand.ID_HEAT,
                };
            }
        }

        static public string[] COMMANDS_UTILITY
        {
            get
            {
                return new string[]
                {
                    FsmCommand.ID_UTILITY,
                    "%" + FsmCommand.ID_UTILITY,
                    "#" + FsmCommand.ID_UTILITY,
                };
            }
        }

        static public string[] COMMANDS_MEMORY
        {
            get
            {
                // The third slot is null rather than a prefixed ID, so code that indexes these
                // sets must check for null before using the memory entry.
                return new string[]
                {
                    FsmCommand.ID_MEMORY,
                    "=MEM|DATA",
                    null,
                };
            }
        }

    }
}
