// Stands in for the factory host SDK's Plugin facade (CALTERIX.Factory.Core.Plugin): its
// instrumentation log. Plugin is partial so each concern of the host keeps its own file.
using System.IO;

namespace CALTERIX.Factory.Core
{
    public static partial class Plugin
    {
        /// <summary>Where the instrumentation log goes; the console unless a caller sets another writer.</summary>
        public static TextWriter Instrumentation_Log = System.Console.Out;

        public static void Log_Instrumentation(string message)
        {
            Instrumentation_Log.WriteLine("[instrumentation] " + message);
        }
    }
}
