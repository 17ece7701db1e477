// Stands in for the factory-script host's scripting layer (CALTERIX.Factory.Core.ScriptingSupport.*,
// .Data, .ResultDataTypes): it finds the task methods of a task library, shows them with their
// parameters and defaults, turns "Name=value" text into parameter values (the [DefaultValue] or
// optional value where none is given, the current device for a PMBusDevice parameter, the task's
// custom editor for a custom type) and runs a task or a script (one task a line, cleanup tasks last).
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using CALTERIX.Factory.Core.Data;
using CALTERIX.Factory.Core.ResultDataTypes;
using CALTERIX.Factory.Core.ScriptingSupport.TaskLibraries;
using CALTERIX.Factory.Core.TaskAttributes;
using CALTERIX.PMBus;
using CALTERIX.PMBus.ImportExport;

namespace CALTERIX.Factory.Core.ScriptingSupport.TaskLibraries
{
    public class TaskInfo
    {
        public MethodInfo Method;
        public TaskAttribute Attribute;
        public string Name { get { return Method.Name; } }
        public string Class_Name { get { return Method.DeclaringType.Name; } }
        public bool Is_Obsolete { get { return Method.GetCustomAttribute<ObsoleteAttribute>() != null; } }
        public IEnumerable<string> Old_Names { get { return Method.GetCustomAttributes<TaskRenamedFromAttribute>().Select(r => r.Old_Name); } }

        public string Describe()
        {
            var parts = Method.GetParameters().Select(p =>
            {
                string text = p.ParameterType.Name + " " + p.Name;
                object value;
                if (ParameterValues.Try_Default(p, out value)) text += " = " + (value ?? "null");
                var visibility = p.GetCustomAttribute<ConditionalParameterVisibilityAttribute>();
                if (visibility != null) text += " (" + visibility.Description + ")";
                return text;
            });
            return Class_Name + "." + Name + " [" + (Attribute != null ? Attribute.Type.ToString() : "untyped") + (Is_Obsolete ? ", obsolete" : "") + "] ("
                   + string.Join(", ", parts) + ")";
        }
    }

    public static class TaskCatalogue
    {
        /// <summary>Public static methods returning RunStatus; error-level obsolete ones are left out.</summary>
        public static List<TaskInfo> Find_Tasks(params Assembly[] libraries)
        {
            return libraries.SelectMany(a => a.GetTypes())
                .SelectMany(t => t.GetMethods(BindingFlags.Public | BindingFlags.Static | BindingFlags.DeclaredOnly))
                .Where(m => m.ReturnType == typeof(RunStatus) && !(m.GetCustomAttribute<ObsoleteAttribute>()?.IsError ?? false))
                .Select(m => new TaskInfo { Method = m, Attribute = m.GetCustomAttribute<TaskAttribute>() })
                .OrderBy(t => t.Class_Name).ThenBy(t => t.Name).ToList();
        }

        /// <summary>By name, Class.Name or an old name; the current overload before an obsolete one.</summary>
        public static TaskInfo Find(List<TaskInfo> tasks, string name)
        {
            var matches = tasks.Where(t => t.Name == name || t.Class_Name + "." + t.Name == name || t.Old_Names.Contains(name)).OrderBy(t => t.Is_Obsolete).ToList();
            if (matches.Count == 0) throw new ArgumentException("No task is named " + name);
            return matches[0];
        }
    }
}

namespace CALTERIX.Factory.Core.Data
{
    public static class ParameterValues
    {
        public static bool Try_Default(ParameterInfo p, out object value)
        {
            var attribute = p.GetCustomAttribute<DefaultValueAttribute>();
            if (attribute != null) { value = Convert_To(attribute.Value, p.ParameterType); return true; }
            if (p.HasDefaultValue) { value = p.DefaultValue; return true; }
            value = null;
            return false;
        }

        private static object Convert_To(object value, Type type)
        {
            if (value == null || type.IsInstanceOfType(value)) return value;
            Type target = Nullable.GetUnderlyingType(type) ?? type;
            return target.IsEnum ? Enum.ToObject(target, value) : Convert.ChangeType(value, target, CultureInfo.InvariantCulture);
        }

        /// <summary>Text to a parameter's type: numbers in invariant culture or 0x hex, enum names, true/false, a project file's path.</summary>
        public static object Parse(ParameterInfo p, string text)
        {
            var custom = p.GetCustomAttribute<CustomTaskPropertyTypeAttribute>();
            if (custom != null) return ((TaskPropertyEditor)Activator.CreateInstance(custom.Editor_Type)).Parse_Text(text);
            Type type = Nullable.GetUnderlyingType(p.ParameterType) ?? p.ParameterType;
            if (text == "null") return null;
            if (type == typeof(string)) return text;
            if (type == typeof(ProjectData)) return ProjectData.Restore(text);
            if (type.IsEnum) return Enum.Parse(type, text, true);
            if (type == typeof(bool)) return bool.Parse(text);
            if (text.StartsWith("0x", StringComparison.OrdinalIgnoreCase) && type != typeof(double))
                return Convert.ChangeType(ulong.Parse(text.Substring(2), NumberStyles.HexNumber), type);
            return Convert.ChangeType(text, type, CultureInfo.InvariantCulture);
        }

        /// <summary>The call's arguments: given values, then defaults; a PMBusDevice is the current device.</summary>
        public static object[] Arguments(MethodInfo method, IDictionary<string, string> given)
        {
            var unknown = given.Keys.Except(method.GetParameters().Select(p => p.Name), StringComparer.OrdinalIgnoreCase).ToList();
            if (unknown.Count > 0) throw new ArgumentException(method.Name + " has no parameter " + string.Join(", ", unknown));
            return method.GetParameters().Select(p =>
            {
                string key = given.Keys.FirstOrDefault(k => string.Equals(k, p.Name, StringComparison.OrdinalIgnoreCase));
                if (key != null) return Parse(p, given[key]);
                object value;
                if (Try_Default(p, out value)) return value;
                if (p.ParameterType == typeof(PMBusDevice)) return Plugin.Device;
                throw new ArgumentException(method.Name + " needs a value for " + p.Name + " (" + p.ParameterType.Name + ")");
            }).ToArray();
        }
    }
}

namespace CALTERIX.Factory.Core.ResultDataTypes
{
    public class TaskResult
    {
        public string Task;
        public RunStatus Status;
        public override string ToString() { return Task + ": " + Status; }
    }
}

namespace CALTERIX.Factory.Core.ScriptingSupport.FactoryScript
{
    public class FactoryScript
    {
        public readonly List<TaskInfo> Tasks;

        public FactoryScript(params Assembly[] task_libraries) { Tasks = TaskCatalogue.Find_Tasks(task_libraries); }

        /// <summary>Runs a task; a script error fails it, a cancel aborts it, and a bad argument too fails it.</summary>
        public RunStatus Run(string task_name, IDictionary<string, string> arguments)
        {
            TaskInfo task = TaskCatalogue.Find(Tasks, task_name);
            try
            {
                return (RunStatus)task.Method.Invoke(null, ParameterValues.Arguments(task.Method, arguments)) ?? new RunStatus();
            }
            catch (TargetInvocationException e) { return Failure(e.InnerException); }
            catch (Exception e) when (e is ArgumentException || e is FormatException || e is OverflowException) { return Failure(e); }
        }

        private static RunStatus Failure(Exception e)
        {
            Plugin.LogError(e.GetType().Name + ": " + e.Message);
            return new RunStatus(e is FactoryScriptCancelledException ? RunStatus.Result.Aborted : RunStatus.Result.Fail, e.Message);
        }

        /// <summary>"Task Name=value Name=\"a value\"" into the name and its arguments.</summary>
        public static KeyValuePair<string, Dictionary<string, string>> Parse_Line(string line)
        {
            var words = Regex.Matches(line, "(\\S+?=\"[^\"]*\"|\"[^\"]*\"|\\S+)").Cast<Match>().Select(m => m.Value).ToList();
            var arguments = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (string word in words.Skip(1))
            {
                int eq = word.IndexOf('=');
                if (eq <= 0) throw new FormatException("Expected Name=value, got " + word);
                arguments[word.Substring(0, eq)] = word.Substring(eq + 1).Trim('"');
            }
            return new KeyValuePair<string, Dictionary<string, string>>(words[0], arguments);
        }

        /// <summary>Runs the lines in order until one does not pass or is skipped; cleanup tasks run at the end whatever happened.</summary>
        public List<TaskResult> Run_Script(IEnumerable<string> lines)
        {
            var results = new List<TaskResult>();
            var steps = lines.Select(l => l.Trim()).Where(l => l.Length > 0 && !l.StartsWith("#")).Select(Parse_Line).ToList();
            Func<KeyValuePair<string, Dictionary<string, string>>, bool> is_cleanup =
                s => TaskCatalogue.Find(Tasks, s.Key).Attribute?.Type == TaskAttribute.TaskType.Task_cleanup;
            foreach (var step in steps.Where(s => !is_cleanup(s)))
            {
                var status = Run(step.Key, step.Value);
                results.Add(new TaskResult { Task = step.Key, Status = status });
                if (status.End_Result == RunStatus.Result.Fail || status.End_Result == RunStatus.Result.Aborted) break;
            }
            foreach (var step in steps.Where(is_cleanup))
                results.Add(new TaskResult { Task = step.Key, Status = Run(step.Key, step.Value) });
            return results;
        }
    }
}
