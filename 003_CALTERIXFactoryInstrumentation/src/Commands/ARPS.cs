/*
 * Holds the command strings for the ARPS supply. Queries end with a question mark, and ON and OFF
 * are sent as the digits 1 and 0.
 */
namespace CALTERIX.Factory.Instrumentation.Commands
{
    public static class ARPS
    {
        // ARPS Commands
        public static string ARPS_IOUT_MEASURE = "IOUT?";
        public static string ARPS_VOUT_MEASURE = "VOUT?";
        public static string ARPS_ISET = "ISET";
        public static string ARPS_VSET = "VSET";
        public static string ARPS_ERR_CHECK = "ERR?";
        public static string OUT = "OUT";

        public static string ON = "1";
        public static string OFF = "0";
    }
}
