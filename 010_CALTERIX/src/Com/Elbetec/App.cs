using System.IO;

namespace Com.Elbetec
{
    public class App
    {
        public static string TopPath() //assumes we're in the bin subdir
        {
            return Path.GetFullPath($"{ConsoleApp.Program_Directory}/..");
        }
        public static string CombinePath(string Relative_Pathname)//assumes we're in the bin subdir
        {
            // An absolute Relative_Pathname replaces the top path entirely, as Path.Combine does
            // with any rooted second argument.
            return Path.Combine(TopPath(), Relative_Pathname);
        }
    }
}
