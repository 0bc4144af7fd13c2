/*
 * Holds process-wide settings in static fields: the culture, the user type, an upgrade flag and
 * the working folder, which starts as FileIO.PATH.
 */
using System.Globalization;

namespace DATACONNECTION
{
    static class CurrentConfig
    {
        // -- Current Culture
        public static CultureInfo currentCulture;
        public enum EnUserType : int
        {
            USER_NORMAL,
            USER_AGENT
        }
        public static EnUserType userType_;
        public static bool isDoingUpgrade = false;
        // -- Working folder (ini, parameter definitions, error logs)
        public static string workDir_ = FileIO.PATH;
    }
}
