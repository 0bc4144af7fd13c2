using System;

namespace DATACONNECTION_70
{
    /// <summary>
    /// This class shares its name with the one in DATACONNECTION; the namespace decides which one a
    /// file sees.
    /// </summary>
    static class FsmUpdateInformation
    {
        public const String MODEL_CODE          = "FSM100MP";
        public const String UTILITY_CODE        = "FSMDCH";
        public const String EXECUTE_NAME        = "DataConnectionForFsm100.exe";
        /// <summary>
        /// XML_URL lies under REMOTE_DIRECTORY, so if one of them changes the other must be kept in
        /// step.
        /// </summary>
        public const String XML_URL             = "http://www.elnozo.example/dev/splicers/fortest/UpdateInformation.xml";
        public const String REMOTE_DIRECTORY    = "http://www.elnozo.example/dev/splicers/fortest/";
        /// <summary>
        /// This is the same directory as DIRECTORY_ELNOZO in the 31 series, so both tools share
        /// one location.
        /// </summary>
        public const String ELNOZO_DIRECTORY  = @"C:\Elnozo\31Series\DataConnection\";
        public const String PRGRAM_FILES_NAME   = @"C:\Program Files\Elnozo\DataConnectionForFSM100\";
        public const String INFROMATION_TEXT    = "FSMDCHupg.txt";
    }
}
