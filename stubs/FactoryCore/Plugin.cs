// Stands in for the factory host SDK's Plugin facade (CALTERIX.Factory.Core.Plugin) as a console
// host: the log (to Output and a log file in the run directory), dialogs and value prompts answered
// from Input (an empty line takes the default, end of input cancels; a line such as "load 1 2.5"
// before the answer is the operator's hands on the simulated bench), the current PMBus device and
// instruments, the unit's serial number, the run directory and test-file names, and math helpers.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using CALTERIX.Factory.Core.EventLog;
using CALTERIX.PMBus;

namespace CALTERIX.Factory.Core
{
    public static partial class Plugin
    {
        public class GetResultBase
        {
            public bool Ok, Cancelled, Retry, No, Ignore;
        }

        public class GetDoubleResult : GetResultBase
        {
            public double Value;
        }

        public class GetStringResult : GetResultBase
        {
            public string Value;
        }

        public static TextReader Input = Console.In;
        public static TextWriter Output = Console.Out;
        public static readonly List<LogEntry> Log_Entries = new List<LogEntry>();

        public static PMBusDevice Device { get; set; }
        public static IFactoryInstrumentation Instruments { get; set; } = new FactoryInstrumentation();
        public static string Serial_Number { get; set; }
        public static string Run_Directory { get; set; } = Directory.GetCurrentDirectory();
        public static string Test_File_Name { get; set; } = "Test_Results.html";
        public static string Test_File_Location { get { return Path.Combine(Run_Directory, Test_File_Name); } }
        public static List<string> Test_Cases_Failed { get; } = new List<string>();

        public static void Log(string message) { Log(message, FactoryLogger.LoggerSeverity.Info, FactoryLogger.LoggerType.File, null); }
        public static void Log(string message, string logger_name) { Log(message, FactoryLogger.LoggerSeverity.Info, FactoryLogger.LoggerType.File, logger_name); }
        public static void Log(string message, FactoryLogger.LoggerSeverity severity) { Log(message, severity, FactoryLogger.LoggerType.File, null); }
        public static void Log(string message, FactoryLogger.LoggerSeverity severity, FactoryLogger.LoggerType type) { Log(message, severity, type, null); }

        public static void Log(string message, FactoryLogger.LoggerSeverity severity, FactoryLogger.LoggerType type, string logger_name)
        {
            var entry = new LogEntry(DateTime.Now, logger_name, severity, message);
            Log_Entries.Add(entry);
            Output.WriteLine(entry);
            if (type == FactoryLogger.LoggerType.File && Run_Directory != null)
                File.AppendAllText(Path.Combine(Run_Directory, "factory.log"), entry + Environment.NewLine);
        }

        public static void LogError(string message) { Log(message, FactoryLogger.LoggerSeverity.Error); }
        public static void Log_Summary(string message) { Log(message, "Summary"); }

        public static string Timestamp_For_Filename() { return DateTime.Now.ToString("yyyyMMdd_HHmmss"); }

        /// <summary>After a download or reset the device may answer anew: take it again from the bus.</summary>
        public static void Recreate_Device_If_Necessary()
        {
            if (Device == null) return;
            Device = SimulatedBus.Devices.FirstOrDefault(d => d.Address == Device.Address) ?? Device;
            Device.Clear_Parameters();
        }

        public static void Verify_Device_Supports_Commands(CommandID[] ids)
        {
            var missing = ids.Where(id => !Device.Commands.Has_Command(id)).ToList();
            if (missing.Count > 0)
                throw new FactoryScriptErrorException(Device + " does not support " + string.Join(", ", missing));
        }

        /// <summary>Reads the answer; lines before it that are the operator's actions on the bench are done first.</summary>
        private static string Ask(string prompt)
        {
            string line;
            do
            {
                Output.Write(prompt + " > ");
                line = Input.ReadLine();
                Output.WriteLine(line ?? "(end of input)");
            }
            while (Instrumentation.Simulation.SimulatedBench.Operator_Action(line));
            return line;
        }

        private static string Plain(string text)
        {
            string text_only = Regex.Replace(text ?? "", "<style.*?</style>", "", RegexOptions.Singleline | RegexOptions.IgnoreCase);
            return Regex.Replace(Regex.Replace(text_only, "<br>|</tr>", "\n", RegexOptions.IgnoreCase), "<[^>]+>", " ");
        }

        public static GetResultBase Message(string title, string message, PluginTypes.MessageBoxType type)
        {
            return Message(title, message, null, type, PluginTypes.MessageBoxIconType.Information);
        }

        public static GetResultBase Message(string title, string message, PluginTypes.MessageBoxType type, PluginTypes.MessageBoxIconType icon)
        {
            return Message(title, message, null, type, icon);
        }

        /// <summary>
        /// Shows the message and reads the button: OK/Enter, C(ancel), A(bort), R(etry), I(gnore),
        /// Y(es), N(o); end of input cancels. Abort answers No.
        /// </summary>
        public static GetResultBase Message(string title, string message, string image_location, PluginTypes.MessageBoxType type, PluginTypes.MessageBoxIconType icon)
        {
            Output.WriteLine("== " + title + " [" + icon + "] ==");
            Output.WriteLine(Plain(message) + (string.IsNullOrEmpty(image_location) ? "" : "\n(image: " + image_location + ")"));
            string buttons = type == PluginTypes.MessageBoxType.OK ? "OK" : type == PluginTypes.MessageBoxType.AbortRetryIgnore ? "Abort/Retry/Ignore"
                           : type == PluginTypes.MessageBoxType.OkNoYesAbort ? "OK/No/Yes/Abort" : "OK/Cancel";
            while (true)
            {
                string answer = Ask(buttons);
                var result = new GetResultBase();
                if (answer == null) { result.Cancelled = true; return result; }
                switch (answer.Trim().ToUpperInvariant())
                {
                    case "": case "O": case "OK": case "Y": case "YES":
                        if (type == PluginTypes.MessageBoxType.AbortRetryIgnore) break;
                        result.Ok = true; return result;
                    case "C": case "CANCEL":
                        if (type == PluginTypes.MessageBoxType.OK) break;
                        result.Cancelled = true; return result;
                    case "A": case "ABORT": case "N": case "NO":
                        result.No = true; return result;
                    case "R": case "RETRY": result.Retry = true; return result;
                    case "I": case "IGNORE": result.Ignore = true; return result;
                }
            }
        }

        public static GetDoubleResult Get_Double(string message, string title, string unit)
        {
            return Get_Double(message, title, unit, null, null, null);
        }

        /// <summary>Asks for a number (invariant culture) within the limits; Enter takes the default.</summary>
        public static GetDoubleResult Get_Double(string message, string title, string unit, double? minimum, double? maximum, double? default_value)
        {
            Output.WriteLine("== " + title + " ==");
            Output.WriteLine(Plain(message));
            while (true)
            {
                string answer = Ask("value in " + (unit == "" ? "units" : unit) + (default_value.HasValue ? " [" + default_value + "]" : ""));
                if (answer == null) return new GetDoubleResult { Cancelled = true };
                double value;
                if (answer.Trim() == "" && default_value.HasValue) value = default_value.Value;
                else if (!double.TryParse(answer, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out value)) continue;
                if ((minimum.HasValue && value < minimum) || (maximum.HasValue && value > maximum)) continue;
                return new GetDoubleResult { Ok = true, Value = value };
            }
        }

        /// <summary>Asks for text, of exactly the given length when one is given.</summary>
        public static GetStringResult Get_String(string message, string title, int? length)
        {
            Output.WriteLine("== " + title + " ==");
            Output.WriteLine(Plain(message));
            while (true)
            {
                string answer = Ask(length.HasValue ? length + " characters" : "text");
                if (answer == null) return new GetStringResult { Cancelled = true };
                if (!length.HasValue || answer.Length == length) return new GetStringResult { Ok = true, Value = answer };
            }
        }

        public static class Math
        {
            /// <summary>The mean; with drop_extremes the highest and lowest samples are left out first.</summary>
            public static double Average(bool drop_extremes, params double[] values)
            {
                var list = values.OrderBy(v => v).ToList();
                if (drop_extremes && list.Count >= 3) list = list.Skip(1).Take(list.Count - 2).ToList();
                return list.Average();
            }

            public static double Min(params double[] values) { return values.Min(); }
            public static double Max(params double[] values) { return values.Max(); }
        }
    }

    public static class FactoryLogger
    {
        public enum LoggerSeverity { None, Info, Warning, Error }
        public enum LoggerType { File, Screen }
    }

    /// <summary>The dialog kinds of Plugin.Message; the host has taken several spellings of OK/Cancel over its versions.</summary>
    public static class PluginTypes
    {
        public enum MessageBoxType { OK, OKCancel, OK_Cancel = OKCancel, OkCancel = OKCancel, AbortRetryIgnore, OkNoYesAbort }
        public enum MessageBoxIconType { Asterisk, Error, Information, Question, Warning }
    }
}

namespace CALTERIX.Factory.Core.EventLog
{
    public class LogEntry
    {
        public readonly DateTime Time;
        public readonly string Logger;
        public readonly FactoryLogger.LoggerSeverity Severity;
        public readonly string Message;

        public LogEntry(DateTime time, string logger, FactoryLogger.LoggerSeverity severity, string message)
        {
            Time = time; Logger = logger; Severity = severity; Message = message;
        }

        public override string ToString()
        {
            return (Logger != null ? "[" + Logger + "] " : "") + (Severity >= FactoryLogger.LoggerSeverity.Warning ? Severity + ": " : "") + Message;
        }
    }
}
