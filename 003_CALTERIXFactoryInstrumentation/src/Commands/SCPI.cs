/*
 * Collects SCPI keywords and separators that the load drivers concatenate into command lines. For
 * example, CONFIGURE, COLON, VOLTAGE, COLON and RANG join into CONF:VOLT:RANG.
 */
namespace CALTERIX.Factory.Instrumentation.Commands
{
    public static class SCPI
    {
        // NI Commands
        public static string WRITE = "ibwrt";


        // SCPI Commands
        public static string CONFIGURE = "CONF";
        public static string VOLTAGE = "VOLT";
        public static string OUTP = "OUTP";
        public static string MEASURE = "MEAS";
        public static string READ = "ibrd";
        public static string STAT = "STAT";

        /// <summary>
        /// These are spelled as words here, whereas the ARPS class sends 1 and 0.
        /// </summary>
        public static string ON = "ON";
        public static string OFF = "OFF";

        public static string COLON = ":";

        public static string CURR = "CURR";

        public static string QUESTION = "?";

        public static string SYST = "SYST";
        public static string ERR = "ERR";
        public static string RST = "*RST";

        public static string OUTPSTAT = "OUTP:STAT";

        public static string DC = "DC";

    

        /// <summary>
        /// Nested, so its keyword is reached as SCPI.ChromaPowerSupply.SOUR.
        /// </summary>
        public static class ChromaPowerSupply
        {
            public static string SOUR = "SOUR";
        }


    }
}
