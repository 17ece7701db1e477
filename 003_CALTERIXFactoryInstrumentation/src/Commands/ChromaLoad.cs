/*
 * Holds the mnemonic words that the Chroma load drivers join with SCPI pieces into command lines,
 * such as CHAN, MODE and LOAD.
 */
namespace CALTERIX.Factory.Instrumentation.Commands
{
    public static class ChromaLoad
    {
        // Chroma Commands

        // Voltage 
        public static string CHROMA_RANGE = "RANG";
        /// <summary>
        /// Serves two roles: it is the low voltage range argument, and with a digit appended it
        /// names the levels L1 and L2 in current settings.
        /// </summary>
        public static string CHROMA_LOW_OR_LEVEL = "L";
        public static string CHROMA_HIGH = "H";
        public static string CHROMA_LOAD = "LOAD";
        // Channel
        public static string CHROMA_CHANNEL = "CHAN";
        // Mode
        public static string CHROMA_MODE = "MODE";
        // Constant Current
        public static string CHROMA_CCL = "CCL";
        public static string CHROMA_CCM = "CCM";
        public static string CHROMA_CCH = "CCH";
        // Rise
        public static string CHROMA_RISE = "RISE";
        // Fall
        public static string CHROMA_FALL = "FALL";
        // Latch
        public static string CHROMA_LATCH = "LATC";
    }
}
