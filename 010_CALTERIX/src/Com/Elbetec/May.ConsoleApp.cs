/*
 * Gathers facts about the running program once, in a static constructor: its directory, its file
 * name without extension, its command-line arguments, and whether a console is attached. The write
 * helpers send each line to the console and, while Write_Console_To_Debug_Simulataneously is true,
 * to the Trace listeners as well. CWarn writes prefixed warnings to standard error, and the CDie
 * overloads build on it to warn, optionally pause, and exit with code 1.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics;
using System.IO;
using System.Reflection;

namespace Com.Elbetec {
    /// <summary>
    /// Helpers for console applications. We assume it's a console application if the
    /// width of the console window can be read; if it can't, we assume it's a GUI-based application.
    /// </summary>
    public class ConsoleApp {

        /// <summary>
        /// Set only by the static constructor and exposed read-only through Is_Console_App.
        /// </summary>
        private static bool _Is_Console_App;
        /// <summary>
        /// While true, every Write, WriteLine, WriteErrorLine and CWarn call also copies its text
        /// to Trace before writing to the console.
        /// </summary>
        public static bool Write_Console_To_Debug_Simulataneously = true;

        // Strings
        public static string Basename;
        public static string Program_Directory;
        /// <summary>
        /// Holds the command-line arguments without the program name, so "tool.exe a b" gives ["a",
        /// "b"] and Arguments_As_String gives "a b".
        /// </summary>
        public readonly static string[] Arguments;

        /// <summary>
        /// Returns the arguments joined by single spaces.
        /// </summary>
        public static string Arguments_As_String {
            get {
                return String.Join(" ", Arguments);
            }
        }

        // Static initialization
        static ConsoleApp() {

            //--- NOTE --- get the Program_Directory and Basename and Arguments
            try {

                //--- NOTE --- don't just use ApplicationPath, which is based on the System.Windows.Forms.Application.StartupPath but does an
                //--- NOTE --- AppendSeparator of "/" on at the end of it
                var asm = Assembly.GetEntryAssembly();
                // If the entry assembly can't be read, the catch leaves Program_Directory and
                // Basename null, which later shows up as a null prefix in CWarn.
                string path = asm.Location;
                Program_Directory = Path.GetDirectoryName(path);
                Basename = Path.GetFileNameWithoutExtension(path);

            }
            catch (Exception) { }

            //--- NOTE --- copy the command line arguments, skipping the program name
            Arguments = new string[Environment.GetCommandLineArgs().Length - 1];
            // Element 0 of GetCommandLineArgs is the program itself, so the copy starts at index 1
            // and takes one element fewer than the full array.
            Array.Copy(Environment.GetCommandLineArgs(), 1, Arguments, 0, Environment.GetCommandLineArgs().Length - 1);

            //--- NOTE --- whether we're really a console application or not
            try {

                // Only the read matters; it throws when there's no console window, and the catch
                // then records a GUI application.
                int q = Console.WindowWidth;
                _Is_Console_App = true;

            }
            catch (Exception) {

                //--- NOTE --- we're running from a GUI-based application, so we'll just say it's not a console app
                _Is_Console_App = false;

            }

        }

        public static bool Is_Console_App {
            get {
                return _Is_Console_App;
            }
        }

        public static void Log() {

            var log = new Logger();

            log.Info("Program Launch Info:");

            log.Info("   Program_Directory={}", Program_Directory);
            log.Info("   Basename={}", Basename);
            // Joined with " | " rather than spaces so that an argument that contains spaces can
            // still be told apart in the log.
            log.Info("   Arguments={}", String.Join(" | ", Arguments));

        }

        public static void Chdir_To_Program_Dir() {
            Environment.CurrentDirectory = Program_Directory;
        }

        public static void CWarn() {
            CWarn("");
        }
        /// <summary>
        /// obj must not be null, since its ToString is called before any output happens; the same
        /// holds for the other object overloads.
        /// </summary>
        public static void CWarn(object obj) {
            CWarn(obj.ToString());
        }
        /// <summary>
        /// Standard error gets Basename and ": " ahead of the line, so Basename "tool" and line
        /// "bad" print "tool: bad", and the explicit Flush makes the warning appear before any
        /// later output. The Trace copy carries no prefix.
        /// </summary>
        public static void CWarn(string line) {
            if (Write_Console_To_Debug_Simulataneously) {
                Trace.WriteLine(line);
            }
            System.IO.TextWriter tw = Console.Error;
            tw.WriteLine(Basename + ": " + line);
            tw.Flush();
        }
        public static void CWarn(string Format_String, params object[] Args) {
            CWarn(StringUtils.Format(Format_String, Args));
        }
        public static void CWarn(System.IFormatProvider Provider, string Format_String, params object[] Args) {
            CWarn(StringUtils.Format(Provider, Format_String, Args));
        }

        /// <summary>
        /// Ends the process with exit code 1 after the warning, so nothing after a CDie call runs;
        /// it pauses first only when Return_To_Continue's check passes.
        /// </summary>
        public static void CDie(string msg) {
            CWarn(msg);

            Return_To_Continue();

            Environment.Exit(1);
        }
        public static void CDie(string Format_String, params object[] Args) {
            CDie(StringUtils.Format(Format_String, Args));
        }
        public static void CDie(System.IFormatProvider Provider, string Format_String, params object[] Args) {
            CDie(StringUtils.Format(Provider, Format_String, Args));
        }
        /// <summary>
        /// Writes the formatted message, a usage hint and a final message, all as prefixed
        /// warnings, then exits with code 1.
        /// </summary>
        public static void CDie_Bad_Usage(string Format_String, params object[] Args) {
            CWarn(Format_String, Args);
            CWarn("pass --help for usage information");
            CDie("exiting due to error");
        }

        public static void WriteLine() {
            WriteLine("");
        }
        public static void WriteLine(object obj) {
            WriteLine(obj.ToString());
        }
        public static void WriteLine(string line) {
            if (Write_Console_To_Debug_Simulataneously)
                Trace.WriteLine(line);
            Console.WriteLine(line);
        }
        public static void WriteLine(string Format_String, params object[] Args) {
            WriteLine(StringUtils.Format(Format_String, Args));
        }
        public static void WriteLine(System.IFormatProvider Provider, string Format_String, params object[] Args) {
            WriteLine(StringUtils.Format(Provider, Format_String, Args));
        }
        public static void Write(object obj) {
            Write(obj.ToString());
        }
        public static void Write(string line) {
            if (Write_Console_To_Debug_Simulataneously)
                Trace.Write(line);
            Console.Write(line);
        }
        public static void Write(string Format_String, params object[] Args) {
            Write(StringUtils.Format(Format_String, Args));
        }
        public static void Write(System.IFormatProvider Provider, string Format_String, params object[] Args) {
            Write(StringUtils.Format(Provider, Format_String, Args));
        }
        public static void WriteErrorLine() {
            WriteErrorLine("");
        }
        public static void WriteErrorLine(object obj) {
            WriteErrorLine(obj.ToString());
        }
        /// <summary>
        /// Unlike CWarn, this adds no Basename prefix and does no explicit flush.
        /// </summary>
        public static void WriteErrorLine(string line) {
            if (Write_Console_To_Debug_Simulataneously)
                Trace.WriteLine(line);
            Console.Error.WriteLine(line);
        }
        public static void WriteErrorLine(string Format_String, params object[] Args) {
            WriteErrorLine(StringUtils.Format(Format_String, Args));
        }
        public static void WriteErrorLine(System.IFormatProvider Provider, string Format_String, params object[] Args) {
            WriteErrorLine(StringUtils.Format(Provider, Format_String, Args));
        }

        /// <summary>
        /// Waits for Enter only when MiscUtils.Running_Under_IDE returns true; otherwise it returns
        /// at once.
        /// </summary>
        public static void Return_To_Continue() {
            if (MiscUtils.Running_Under_IDE()) {
                Console.Error.WriteLine("Press return to exit ...");
                Console.ReadLine();
            }
        }

        /// <summary>
        /// Prints the header and MiscUtils.Concat_Stack_Traces(ex) to standard error, without the
        /// Trace copy the other helpers make.
        /// </summary>
        public static void Dump_Stack_Trace(Exception ex) {
            Console.Error.WriteLine("Stack Trace:");
            Console.Error.WriteLine(MiscUtils.Concat_Stack_Traces(ex));
        }
    }
}
